Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports Program = d642m2i.d642m2i

' The program keeps its state in module fields, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh temporary folder pair, builds .d64 images with WriteImage, runs the
''' program and compares the index and the numbered output files byte for byte.
''' </summary>
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the random GUID gives every test its own
    ''' folders, and Dispose removes them afterwards.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "d642m2i-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly src As String = Path.Combine(root, "d64")
    Private ReadOnly dst As String = Path.Combine(root, "m2i")
    ''' <summary>
    ''' Code page 28591 maps each byte to the character with the same code, so the 0xA0 fillers read
    ''' back as ChrW(&amp;HA0).
    ''' </summary>
    Private ReadOnly latin1 As Encoding = Encoding.GetEncoding(28591)

    Public Sub New()
        Directory.CreateDirectory(src)
        Directory.CreateDirectory(dst)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' PadRight pads but never cuts, so "SAME" becomes 4 letters, 12 fillers and CRLF, 18
    ''' characters in all.
    ''' </summary>
    Private Function Padded(ByVal text As String, ByVal filler As Char) As String
        Return text.PadRight(16, filler) & vbCrLf
    End Function

    ''' <summary>
    ''' The number is left-aligned in 12 columns, so "P:1" plus 11 spaces and ":" is 15 characters.
    ''' After an 18-character title line, the first file name therefore starts at character 33.
    ''' </summary>
    Private Function IndexLine(ByVal type As Char, ByVal number As Integer, ByVal name As String, ByVal filler As Char) As String
        Return String.Format("{0}:{1,-12}:", type, number) & Padded(name, filler)
    End Function

    Private Function ReadText(ByVal name As String) As String
        Return latin1.GetString(File.ReadAllBytes(Path.Combine(dst, name)))
    End Function

    ''' <summary>
    ''' The index holds the title and one "P" line a file, numbered from 1, and each numbered
    ''' output file holds its file's bytes.
    ''' </summary>
    Private Sub AssertIndexAndFiles(ByVal index As String, ByVal title As String, ByVal files As IEnumerable(Of (String, Byte, Byte())))
        Dim expected = Padded(title, " "c)
        Dim number = 0
        For Each f In files
            number += 1
            expected &= IndexLine("P"c, number, f.Item1, " "c)
            ' Output files have no extension and are numbered by a running count over all images,
            ' not per image.
            Assert.Equal(f.Item3, File.ReadAllBytes(Path.Combine(dst, CStr(number))))
        Next
        Assert.Equal(expected, ReadText(index))
    End Sub

    <Fact>
    Public Sub SeveralImagesGoIntoOneIndexWithNumberedFiles()
        ' The sizes cover several sector cases. 600 bytes take 3 sectors (254+254+92), and 254
        ' bytes fill exactly one. A-TWO has type &H81, yet AssertIndexAndFiles still expects a "P"
        ' line when -s2i is not given.
        Dim a = {("A-ONE", CByte(&H82), Content(600, 1)), ("A-TWO", CByte(&H81), Content(70, 2))}
        ' 8400 bytes need 34 sectors (33 full ones and 18 bytes), so this chain crosses every
        ' track but 18.
        Dim b = {("B-ONE", CByte(&H82), Content(254, 3)), ("B-TWO", CByte(&H82), Content(8400, 4))}
        WriteImage(Path.Combine(src, "a.d64"), a)
        WriteImage(Path.Combine(src, "b.d64"), b)

        Program.Main({"-s", src, "-d", dst, "-f", "games", "-t", "MY GAMES"})

        ' The images are read in directory order, so the first line tells which came first.
        Dim aFirst = ReadText("games.m2i").Substring(33, 5) = "A-ONE"
        AssertIndexAndFiles("games.m2i", "MY GAMES", If(aFirst, a.Concat(b), b.Concat(a)))
        ' No name repeats, so no doppelt.txt may be written.
        Assert.False(File.Exists(Path.Combine(dst, "doppelt.txt")))
    End Sub

    <Fact>
    Public Sub EachImageGetsItsOwnIndexNamedAndTitledAfterIt()
        WriteImage(Path.Combine(src, "short.d64"), ("S-FILE", CByte(&H82), Content(10, 1)))
        WriteImage(Path.Combine(src, "a_very_long_image_name.d64"), ("L-FILE", CByte(&H82), Content(10, 2)))

        ' With -e, each image gets its own index, named and titled after the image.
        Program.Main({"-s", src, "-d", dst, "-e"})

        Dim shortIndex = ReadText("short.m2i")
        Dim longIndex = ReadText("a_very_long_image_name.m2i")
        Assert.Equal(Padded("SHORT", " "c), shortIndex.Substring(0, 18))
        ' The title is the image name in upper case, cut to 16 characters.
        Assert.Equal(Padded("A_VERY_LONG_IMAG", " "c), longIndex.Substring(0, 18))
        ' Reading from character 33 to the end leaves just one name line, so each index lists
        ' exactly one file.
        Assert.Equal(Padded("S-FILE", " "c), shortIndex.Substring(33))
        Assert.Equal(Padded("L-FILE", " "c), longIndex.Substring(33))
        ' The two indexes plus one numbered data file for each image.
        Assert.Equal(4, Directory.GetFiles(dst).Length)
    End Sub

    <Fact>
    Public Sub S2iFillsWithA0AndTakesTheTypeLetterFromTheDirectory()
        WriteImage(Path.Combine(src, "types.d64"),
                   ("SEQ", CByte(&H81), Content(5, 1)), ("PRG", CByte(&H82), Content(5, 2)),
                   ("USR", CByte(&H83), Content(5, 3)), ("DEL", CByte(&H80), Content(5, 4)),
                   ("REL", CByte(&H84), Content(5, 5)))

        Program.Main({"-s", src, "-d", dst, "-f", "types", "-t", "TYPES", "-s2i"})

        Dim a0 = ChrW(&HA0)
        ' With -s2i, the title and the names are filled with 0xA0. The letters follow the type
        ' byte (&H81 S, &H82 P, &H83 U, &H80 D), and &H84 is expected as P.
        Assert.Equal(Padded("TYPES", a0) & IndexLine("S"c, 1, "SEQ", a0) & IndexLine("P"c, 2, "PRG", a0) &
                     IndexLine("U"c, 3, "USR", a0) & IndexLine("D"c, 4, "DEL", a0) & IndexLine("P"c, 5, "REL", a0),
                     ReadText("types.m2i"))
    End Sub

    <Fact>
    Public Sub RepeatedNamesAreListedInDoppeltAndAStaleListIsRemoved()
        WriteImage(Path.Combine(src, "one.d64"), ("SAME", CByte(&H82), Content(10, 1)), ("ONLY", CByte(&H82), Content(10, 2)))
        WriteImage(Path.Combine(src, "two.d64"), ("SAME", CByte(&H82), Content(10, 3)))

        Program.Main({"-s", src, "-d", dst, "-f", "all", "-t", "ALL"})
        ' A name found in two images is listed once, after a header line. ONLY occurs once and is
        ' not listed.
        Assert.Equal("Liste der doppelten C64-Filenamen" & vbCrLf & Padded("SAME", " "c), ReadText("doppelt.txt"))

        ' Replacing the second image removes the repeat, so the second run must delete the list
        ' left by the first.
        WriteImage(Path.Combine(src, "two.d64"), ("OTHER", CByte(&H82), Content(10, 3)))
        Program.Main({"-s", src, "-d", dst, "-f", "all", "-t", "ALL"})
        Assert.False(File.Exists(Path.Combine(dst, "doppelt.txt")))
    End Sub

    <Fact>
    Public Sub WindowReportsAMissingEntryAndShowsTheSavedSettingsAtTheNextStart()
        Dim ini = Path.Combine(Application.StartupPath, "d642m2i.ini")
        ' The settings file is deleted before the test and again afterwards, so neither an earlier
        ' run nor this test leaks saved values.
        File.Delete(ini)
        WriteImage(Path.Combine(src, "win.d64"), ("WIN", CByte(&H82), Content(10, 1)))
        Program.flagBatch = False
        Program.loadDefaults()
        Program.d64Form = New Form1
        Try
            Program.d64Form.Show()
            ' The first click comes with empty fields and only sets the status text.
            Program.d64Form.Button1.PerformClick()
            Assert.Equal("Pfad für d64 Dateien auswählen", Program.d64Form.StatusBar1.Text)

            Program.d64Form.d64Pfad.Text = src
            Program.d64Form.m2iPfad.Text = dst
            Program.d64Form.m2iFilename.Text = "window"
            Program.d64Form.m2iTitel.Text = "WINDOW"
            Program.d64Form.s2i.Checked = True
            Program.d64Form.Button1.PerformClick()
            Assert.Equal("Aus einem d64-File wurde ein File erzeugt.", Program.d64Form.StatusBar1.Text)
            ' Closing the window is followed by a new Form1, which must show the values saved by
            ' the conversion.
            Program.d64Form.Close()

            Using again As New Form1
                again.Show()
                Assert.Equal({src, dst, "window", "WINDOW"}, {again.d64Pfad.Text, again.m2iPfad.Text, again.m2iFilename.Text, again.m2iTitel.Text})
                Assert.Equal({False, False, True}, {again.fileAttrHidden.Checked, again.oneM2iperD64.Checked, again.s2i.Checked})
            End Using
        Finally
            ' The Finally block runs even when an assertion fails, so later tests never find this
            ' form or settings file.
            Program.d64Form.Dispose()
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub NameGivenWithItsM2iEndingIsNotExtendedAgain()
        WriteImage(Path.Combine(src, "x.d64"), ("X", CByte(&H82), Content(10, 1)))

        Program.Main({"-s", src, "-d", dst, "-f", "named.M2I", "-t", "X"})

        ' The name is compared after sorting, so the result does not depend on GetFiles order. An
        ' "M2I" ending in capitals gets no second ".m2i".
        Assert.Equal({"1", "named.M2I"}, Directory.GetFiles(dst).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub DirectoryGoesOnInItsNextSectorAndEmptySlotsGetNoNumber()
        ' Ten entries fill the first directory sector (8) and two slots of the next one. Entry 3
        ' has type 0, so it is an empty slot.
        Dim files = Enumerable.Range(0, 10).Select(Function(i) ("F" & i, CByte(If(i = 3, 0, &H82)), Content(20, i))).ToArray()
        WriteImage(Path.Combine(src, "long.d64"), files)

        Program.Main({"-s", src, "-d", dst, "-f", "long", "-t", "LONG"})

        ' The empty slot gets no number. F4 is therefore expected as file 4, because only the nine
        ' remaining entries are counted.
        AssertIndexAndFiles("long.m2i", "LONG", files.Where(Function(x) x.Item2 <> 0))
    End Sub

End Class
