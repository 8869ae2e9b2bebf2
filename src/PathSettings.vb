''' <summary>
''' Paths, names and options of the last conversion started from the window. SaveSettings and
''' LoadSettings write and read it as XML in d642m2i.ini, and Form1_Load shows it again.
''' </summary>
Public Class PathSettings
    Public d64Pfad As String
    Public m2iPfad As String
    Public m2iDateiname As String
    Public m2iTitel As String
    Public fileAttrHidden As Boolean
    Public oneM2iperD64 As Boolean
    Public isS2i As Boolean
End Class
