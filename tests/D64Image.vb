Imports System.IO

''' <summary>
''' Writes small .d64 images for the tests: 174848 bytes, the directory from track 18 sector 1
''' (going on in sector 4 after eight entries), each file chained across sectors with a short
''' last sector. The sectors are taken three tracks apart, so a chain of 34 sectors crosses
''' every track but 18.
''' </summary>
Module D64Image

    Function Offset(ByVal track As Integer, ByVal sector As Integer) As Integer
        For t = 1 To track - 1
            Offset += 256 * If(t <= 17, 21, If(t <= 24, 19, If(t <= 30, 18, 17)))
        Next
        Offset += 256 * sector
    End Function

    ''' <summary>Content of a file: n bytes that differ from file to file by the seed.</summary>
    Function Content(ByVal n As Integer, ByVal seed As Integer) As Byte()
        Dim data(n - 1) As Byte
        For i = 0 To n - 1
            data(i) = CByte((i * 7 + seed) Mod 256)
        Next
        Return data
    End Function

    ''' <summary>A type byte of 0 writes an empty directory slot.</summary>
    Sub WriteImage(ByVal path As String, ParamArray files() As (Name As String, Type As Byte, Data As Byte()))
        Dim img(174847) As Byte
        Dim slot = 0
        For i = 0 To files.Length - 1
            Dim entry = Offset(18, 1 + 3 * (i \ 8)) + 32 * (i Mod 8)
            If i Mod 8 = 0 Then
                Dim lastSector = (i \ 8) = (files.Length - 1) \ 8
                img(entry) = CByte(If(lastSector, 0, 18))
                img(entry + 1) = CByte(If(lastSector, 255, 4 + 3 * (i \ 8)))
            End If
            If files(i).Type = 0 Then Continue For
            img(entry + 2) = files(i).Type
            For n = 0 To 15
                img(entry + 5 + n) = If(n < files(i).Name.Length, CByte(AscW(files(i).Name(n))), CByte(&HA0))
            Next
            Dim link = entry + 3
            For pos = 0 To files(i).Data.Length - 1 Step 254
                Dim track = 1 + (slot * 3) Mod 34
                If track >= 18 Then track += 1
                Dim sector = 1 + slot \ 34
                slot += 1
                img(link) = CByte(track)
                img(link + 1) = CByte(sector)
                link = Offset(track, sector)
                Dim count = Math.Min(254, files(i).Data.Length - pos)
                Array.Copy(files(i).Data, pos, img, link + 2, count)
                img(link + 1) = CByte(count + 1)
            Next
        Next
        File.WriteAllBytes(path, img)
    End Sub

End Module
