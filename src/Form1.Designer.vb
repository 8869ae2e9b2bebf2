Option Strict On
Option Explicit On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form-Designer generierter Code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserControl überschreibt den Löschvorgang zum Bereinigen der Komponentenliste.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button1 = New System.Windows.Forms.Button
        Me.StatusBar1 = New System.Windows.Forms.StatusBar
        Me.d64Pfad = New System.Windows.Forms.TextBox
        Me.m2iPfad = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.m2iFilename = New System.Windows.Forms.TextBox
        Me.m2iTitel = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.fileAttrHidden = New System.Windows.Forms.CheckBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.oneM2iperD64 = New System.Windows.Forms.CheckBox
        Me.folderDlg1 = New System.Windows.Forms.FolderBrowserDialog
        Me.s2i = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(240, 152)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "D64 -> m2i"
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 191)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Size = New System.Drawing.Size(352, 22)
        Me.StatusBar1.TabIndex = 1
        '
        'd64Pfad
        '
        Me.d64Pfad.Location = New System.Drawing.Point(32, 40)
        Me.d64Pfad.Name = "d64Pfad"
        Me.d64Pfad.Size = New System.Drawing.Size(264, 20)
        Me.d64Pfad.TabIndex = 2
        '
        'm2iPfad
        '
        Me.m2iPfad.Location = New System.Drawing.Point(32, 80)
        Me.m2iPfad.Name = "m2iPfad"
        Me.m2iPfad.Size = New System.Drawing.Size(264, 20)
        Me.m2iPfad.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(136, 16)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Pfad mit d64 Dateien"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(32, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(264, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Pfad für m2i Dateien"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(296, 40)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(22, 20)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "..."
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(296, 80)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(22, 20)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "..."
        '
        'm2iFilename
        '
        Me.m2iFilename.Location = New System.Drawing.Point(32, 120)
        Me.m2iFilename.Name = "m2iFilename"
        Me.m2iFilename.Size = New System.Drawing.Size(100, 20)
        Me.m2iFilename.TabIndex = 8
        '
        'm2iTitel
        '
        Me.m2iTitel.Location = New System.Drawing.Point(192, 120)
        Me.m2iTitel.MaxLength = 16
        Me.m2iTitel.Name = "m2iTitel"
        Me.m2iTitel.Size = New System.Drawing.Size(100, 20)
        Me.m2iTitel.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(32, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "m2i-Dateiname"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(192, 104)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 16)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "m2i-Titel"
        '
        'fileAttrHidden
        '
        Me.fileAttrHidden.Location = New System.Drawing.Point(32, 152)
        Me.fileAttrHidden.Name = "fileAttrHidden"
        Me.fileAttrHidden.Size = New System.Drawing.Size(88, 24)
        Me.fileAttrHidden.TabIndex = 12
        Me.fileAttrHidden.Text = "Attr. Hidden"
        Me.ToolTip1.SetToolTip(Me.fileAttrHidden, "Datei-Attribut 'Versteckt' wird bei den erzeugten Dateien gesetzt")
        '
        'oneM2iperD64
        '
        Me.oneM2iperD64.Location = New System.Drawing.Point(128, 152)
        Me.oneM2iperD64.Name = "oneM2iperD64"
        Me.oneM2iperD64.Size = New System.Drawing.Size(112, 24)
        Me.oneM2iperD64.TabIndex = 13
        Me.oneM2iperD64.Text = "eine m2i pro d64"
        Me.ToolTip1.SetToolTip(Me.oneM2iperD64, "für jedes D64 wird ein eigenes m2i file erzeugt. m2i Dateiname + Titel werden aus" & _
                " dem Dateinamen erzeugt.")
        '
        's2i
        '
        Me.s2i.AutoSize = True
        Me.s2i.Location = New System.Drawing.Point(32, 182)
        Me.s2i.Name = "s2i"
        Me.s2i.Size = New System.Drawing.Size(41, 17)
        Me.s2i.TabIndex = 14
        Me.s2i.Text = "S2i"
        Me.ToolTip1.SetToolTip(Me.s2i, "s2i Dateiformat erzeugen." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Filenamen werden mit hex(A0) aufgefüllt." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(wie auf einer original Diskette)")
        Me.s2i.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(352, 213)
        Me.Controls.Add(Me.s2i)
        Me.Controls.Add(Me.oneM2iperD64)
        Me.Controls.Add(Me.fileAttrHidden)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.m2iTitel)
        Me.Controls.Add(Me.m2iFilename)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.m2iPfad)
        Me.Controls.Add(Me.d64Pfad)
        Me.Controls.Add(Me.StatusBar1)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "d64 to m2i converter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region


    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents d64Pfad As System.Windows.Forms.TextBox
    Friend WithEvents m2iPfad As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents m2iFilename As System.Windows.Forms.TextBox
    Friend WithEvents m2iTitel As System.Windows.Forms.TextBox
    Friend WithEvents fileAttrHidden As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents folderDlg1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents s2i As System.Windows.Forms.CheckBox
    Friend WithEvents oneM2iperD64 As System.Windows.Forms.CheckBox

End Class
