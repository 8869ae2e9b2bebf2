' Converts a directory of D64 disk images into numbered plain files plus an M2I index listing each
' file's type, number and 16-character C64 name. It runs either from Form1 or from command-line
' switches. Main hands the switches to oneDir, which checks the paths, opens the shared M2I
' writer, writes its header and then calls LoadD64 once per image. LoadD64 walks the image's
' directory and sector chains, writes each file's data to a file named by the running fileCount
' and appends its line to the open M2I writer. Module fields carry the writers, counters and seen
' names between these calls, and loadDefaults must run before any image is read because TrackSekt
' turns track numbers into byte offsets.
Imports System.Xml.Serialization
Imports System.IO
    Module d642m2i
        ''' <summary>
        ''' Byte offset of the first sector of each track, indexed by track number 1 to 40, with
        ''' slot 0 unused; a track/sector pair becomes an offset as TrackSekt(track) + 256 * sector.
        ''' </summary>
        Public TrackSekt(40) As Integer
        ''' <summary>
        ''' Running count of extracted files across all images of one oneDir run; it is reset there,
        ''' incremented in LoadD64 and used as each output file's name, so numbering continues from
        ''' one image to the next.
        ''' </summary>
        Public fileCount As Integer
        ''' <summary>
        ''' C64 names extracted so far in the run; the last slot is always an empty placeholder that
        ''' LoadD64 fills before growing the array, so n names occupy n + 1 slots.
        ''' </summary>
        Public hFiles(0) As String
        ''' <summary>
        ''' Set by LoadD64 when an image fails, telling oneDir to leave its loop and skip the
        ''' summary; oneDir clears it at the start and end of each run.
        ''' </summary>
        Public hErr As Boolean = False
        Public iniFile As String = "d642m2i.ini"
        ''' <summary>
        ''' Last used paths and options; oneDir fills it before each run and, in GUI mode only,
        ''' writes it to iniFile in the startup folder.
        ''' </summary>
        Public sett As New PathSettings
        ''' <summary>
        ''' Shared M2I writer: oneDir creates it and writes the header line, and LoadD64 appends one
        ''' line per file, so it must be open before LoadD64 runs.
        ''' </summary>
        Public fsM2I As IO.FileStream
        Public swM2I As IO.BinaryWriter
        ''' <summary>
        ''' Opened lazily by LoadD64 at the first duplicate name; hDoppelt counts the duplicate
        ''' lines, and while it is 0 these streams have not been opened in this run.
        ''' </summary>
        Public fsDoppelt As IO.FileStream
        Public swDoppelt As IO.BinaryWriter
        Public hDoppelt As Integer
        ''' <summary>
        ''' True when command-line arguments were given; writeStatusBar then shows only errors, in a
        ''' message box, and oneDir does not save settings.
        ''' </summary>
        Public flagBatch As Boolean
        ''' <summary>
        ''' Assigned only in GUI mode; writeStatusBar reads it only when flagBatch is False.
        ''' </summary>
        Public d64Form As Form1

        ''' <summary>
        ''' With no arguments this runs Form1; otherwise it parses switches and calls oneDir
        ''' directly. -s, -d, -f and -t take the following argument as their value, while -h, -e and
        ''' -s2i take effect at once. Any other token starting with '-', or a bare value with no
        ''' pending switch, shows the usage text instead of converting.
        ''' </summary>
        <STAThread()> _
        Sub Main(ByVal CmdArgs() As String)
            Dim pSource As String = ""
            Dim pDest As String = ""
            Dim pFile As String = ""
            Dim pTitle As String = ""
            Dim pHidden As Boolean
            Dim pOneM2iperD64 As Boolean
            Dim pS2i As Boolean
            Dim CmdParamErr As Boolean
            Dim c As Integer
            Dim CmdParam_Anf As String

            If CmdArgs.Length = 0 Then
                flagBatch = False
                loadDefaults()
                d64Form = New Form1
                System.Windows.Forms.Application.Run(d64Form)
            Else
                flagBatch = True
                loadDefaults()
                CmdParamErr = False
                CmdParam_Anf = ""
                pHidden = False
                pOneM2iperD64 = False
                pS2i = False
                ' CmdParam_Anf holds the switch seen on the previous argument: a value is stored
                ' first, then the current argument is checked as a possible new switch. For
                ' example, '-s C:\d64 -e' sets pSource from the second argument, clears the
                ' pending switch, then sets pOneM2iperD64 from the third.
                For c = 0 To CmdArgs.Length - 1
                    If CmdParam_Anf = "-s" Then
                        pSource = CmdArgs(c)
                    ElseIf CmdParam_Anf = "-d" Then
                        pDest = CmdArgs(c)
                    ElseIf CmdParam_Anf = "-f" Then
                        pFile = CmdArgs(c)
                    ElseIf CmdParam_Anf = "-t" Then
                        pTitle = CmdArgs(c)
                    End If
                    If Mid(CmdArgs(c), 1, 1) = "-" Then
                        CmdParam_Anf = CmdArgs(c)
                        If CmdParam_Anf = "-s" Or _
                                CmdParam_Anf = "-d" Or _
                                CmdParam_Anf = "-f" Or _
                                CmdParam_Anf = "-t" Or _
                                CmdParam_Anf = "-e" Or _
                                CmdParam_Anf = "-h" Or _
                                CmdParam_Anf = "-s2i" Then
                            'Parameter ok
                        Else
                            CmdParamErr = True
                            Exit For
                        End If
                    Else
                        ' A plain argument is only valid straight after a value-taking switch;
                        ' clearing the pending switch afterwards makes a second bare argument an
                        ' error.
                        If CmdParam_Anf = "" Then
                            CmdParamErr = True
                            Exit For
                        End If
                        CmdParam_Anf = ""
                    End If
                    ' Flag-only switches are cleared at once so the next argument is not taken as
                    ' their value.
                    If CmdParam_Anf = "-h" Then
                        pHidden = True
                        CmdParam_Anf = ""
                    End If
                    If CmdParam_Anf = "-e" Then
                        pOneM2iperD64 = True
                        CmdParam_Anf = ""
                    End If
                    If CmdParam_Anf = "-s2i" Then
                        pS2i = True
                        CmdParam_Anf = ""
                    End If
                Next
                ' A value-taking switch given as the last argument is not caught here; its value
                ' stays empty and oneDir reports the missing path or name.
                If CmdParamErr Then
                    MsgBox("Parameter:" & Chr(13) & _
                     "   " & "-s <Pfad>....Sourcedir mit d64 Dateien" & Chr(13) & _
                     "   " & "-d <Pfad>....Destination" & Chr(13) & _
                     "   " & "-f <Name>...filename der m2i-Datei" & Chr(13) & _
                     "   " & "-t <Titel>.....Titel in der m2i-Datei" & Chr(13) & _
                     "   " & "-h .............Hidden Attribut setzen" & Chr(13) & _
                     "   " & "-e..............für jedes d64 ein eigenes m2i erzeugen" & Chr(13) & _
                     "                        (-f u. -t werden ignoriert)" & Chr(13) & _
                     "   " & "-s2i............S2i-Kompatibilität (0xA0 als Filler bei Dateinamen)")
                Else
                    oneDir(pSource, pDest, pFile, pTitle, pHidden, pOneM2iperD64, pS2i)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Consecutive offsets differ by 5376 for tracks 1–17 (21 sectors of 256 bytes), 4864 for
        ''' 18–24 (19 sectors), 4608 for 25–30 (18 sectors) and 4352 for 31–40 (17 sectors);
        ''' TrackSekt(36) = 174848 is therefore where track 35 ends.
        ''' </summary>
        Sub loadDefaults()
            TrackSekt(1) = 0
            TrackSekt(2) = 5376
            TrackSekt(3) = 10752
            TrackSekt(4) = 16128
            TrackSekt(5) = 21504
            TrackSekt(6) = 26880
            TrackSekt(7) = 32256
            TrackSekt(8) = 37632
            TrackSekt(9) = 43008
            TrackSekt(10) = 48384
            TrackSekt(11) = 53760
            TrackSekt(12) = 59136
            TrackSekt(13) = 64512
            TrackSekt(14) = 69888
            TrackSekt(15) = 75264
            TrackSekt(16) = 80640
            TrackSekt(17) = 86016
            TrackSekt(18) = 91392
            TrackSekt(19) = 96256
            TrackSekt(20) = 101120
            TrackSekt(21) = 105984
            TrackSekt(22) = 110848
            TrackSekt(23) = 115712
            TrackSekt(24) = 120576
            TrackSekt(25) = 125440
            TrackSekt(26) = 130048
            TrackSekt(27) = 134656
            TrackSekt(28) = 139264
            TrackSekt(29) = 143872
            TrackSekt(30) = 148480
            TrackSekt(31) = 153088
            TrackSekt(32) = 157440
            TrackSekt(33) = 161792
            TrackSekt(34) = 166144
            TrackSekt(35) = 170496
            TrackSekt(36) = 174848
            TrackSekt(37) = 179200
            TrackSekt(38) = 183552
            TrackSekt(39) = 187904
            TrackSekt(40) = 192256

        End Sub

        ''' <summary>
        ''' Serializes the settings as XML, creating fileName or overwriting it.
        ''' </summary>
        Public Sub SaveSettings(ByVal settings As PathSettings, ByVal fileName As String)
            Dim s As Stream
            Dim ser As New XmlSerializer(GetType(PathSettings))
            s = File.Open(fileName, FileMode.Create, FileAccess.Write)
            ser.Serialize(s, settings)
            s.Close()
        End Sub

        ''' <summary>
        ''' Reads settings written by SaveSettings; the Finally closes the file whether or not
        ''' deserialization throws, and any exception still reaches the caller.
        ''' </summary>
        Public Function LoadSettings(ByVal fileName As String) As PathSettings
            Dim s As Stream
            Dim ser As New XmlSerializer(GetType(PathSettings))
            s = File.Open(fileName, FileMode.Open, FileAccess.Read)
            Try
                LoadSettings = CType(ser.Deserialize(s), PathSettings)
            Finally
                s.Close()
            End Try
        End Function
        ''' <summary>
        ''' Runs one conversion: it checks the inputs, records them in sett, then feeds each *.d64
        ''' in pD64Pfad to LoadD64. With pOneM2iperD64 False, all images share one M2I file named
        ''' pM2iFileName with title pM2iTitel; with True, each image gets its own M2I named after
        ''' it, and file name and title are not required.
        ''' </summary>
        Sub oneDir(ByVal pD64Pfad As String, ByVal pM2iPfad As String, ByVal pM2iFileName As String, ByVal pM2iTitel As String, ByVal pFileAttrHidden As Boolean, ByVal pOneM2iperD64 As Boolean, ByVal pS2i As Boolean)
            Dim d64FileName As String
            Dim d64Count As Integer
            Dim msgStr1 As String = ""
            Dim hFile As String
            Dim hFileD As String
            Dim i As Integer

            Try
                ' Resets per-run state so a second run from the form counts from 1 again and
                ' starts a new duplicate list.
                hErr = False
                fileCount = 0
                hDoppelt = 0
                writeStatusBar("", "")

                If pD64Pfad = "" Then
                    writeStatusBar("F", "Pfad für d64 Dateien auswählen")
                    Exit Sub
                End If
                If pM2iPfad = "" Then
                    writeStatusBar("F", "Pfad für m2i Dateien auswählen")
                    Exit Sub
                End If
                If pM2iFileName = "" And pOneM2iperD64 = False Then
                    writeStatusBar("F", "Dateiname für m2i-File eingeben")
                    Exit Sub
                End If
                If pM2iTitel = "" And pOneM2iperD64 = False Then
                    writeStatusBar("F", "Titel für m2i-File eingeben")
                    Exit Sub
                End If
                If Not Directory.Exists(pD64Pfad) Then
                    writeStatusBar("F", "Verzeichnis für d64 Dateien existiert nicht")
                    Exit Sub
                End If
                If Not Directory.Exists(pM2iPfad) Then
                    writeStatusBar("F", "Verzeichnis für m2i Dateien existiert nicht")
                    Exit Sub
                End If

                ' Emptying the name list limits duplicate detection to the current run.
                ReDim hFiles(0)
                sett.d64Pfad = pD64Pfad
                sett.m2iPfad = pM2iPfad
                sett.m2iDateiname = pM2iFileName
                sett.m2iTitel = pM2iTitel
                sett.fileAttrHidden = pFileAttrHidden
                sett.oneM2iperD64 = pOneM2iperD64
                sett.isS2i = pS2i

                If flagBatch = False Then
                    SaveSettings(sett, System.Windows.Forms.Application.StartupPath & "\" & iniFile)
                End If

                ' Adds .m2i unless the name already ends with it in any letter case: 'games'
                ' becomes 'games.m2i' and 'GAMES.M2I' is kept. In one-per-image mode this path is
                ' replaced for each image.
                If UCase(Microsoft.VisualBasic.Right(pM2iFileName, 4)) <> ".M2I" Then
                    hFile = pM2iPfad & "\" & pM2iFileName & ".m2i"
                Else
                    hFile = pM2iPfad & "\" & pM2iFileName
                End If

                ' doppelt.txt is only created again when a duplicate turns up, so an old one is
                ' removed first.
                If IO.File.Exists(pM2iPfad & "\doppelt.txt") Then
                    Kill(pM2iPfad & "\doppelt.txt")
                End If

                ' Dir with a pattern starts the enumeration; each later Dir() returns the next
                ' match, or an empty string once none are left.
                d64FileName = Dir(pD64Pfad & "\*.d64")
                Do While d64FileName <> ""
                    writeStatusBar("M", "Datei=" & d64FileName)
                    d64Count = d64Count + 1

                    ' The shared M2I file is created only when the first image is found, so a
                    ' directory without images leaves any existing M2I file untouched.
                    If pOneM2iperD64 = False Then
                        ' 1 m2i-Datei = n d64-Dateien
                        If d64Count = 1 Then
                            If IO.File.Exists(hFile) Then
                                Kill(hFile)
                            End If
                            fsM2I = New FileStream(hFile, FileMode.Create, FileAccess.ReadWrite)
                            swM2I = New BinaryWriter(fsM2I)
                            ' The header is exactly 16 bytes of title, with longer titles cut and
                            ' shorter ones padded with 0xA0 in S2i mode or spaces otherwise, then
                            ' CR LF; title 'GAMES' gives 5 letters plus 11 pad bytes.
                            For i = 1 To 16
                                If i <= Len(pM2iTitel) Then
                                    swM2I.Write(CByte(Asc(Mid(pM2iTitel, i, 1))))
                                ElseIf pS2i Then
                                    swM2I.Write(CByte(&HA0))
                                Else
                                    swM2I.Write(CByte(&H20))
                                End If
                            Next
                            swM2I.Write(CByte(&HD))
                            swM2I.Write(CByte(&HA))
                        End If
                    Else
                        ' 1 m2i-Datei = 1 d64-Datei
                        hFile = pM2iPfad & "\" & Replace(LCase(d64FileName), ".d64", ".m2i")
                        ' The output name is the lower-cased image name with .d64 changed to .m2i,
                        ' and the title is the upper-cased name without .D64, cut to 16
                        ' characters: 'mydisk.d64' gives 'mydisk.m2i' with title 'MYDISK'.
                        hFileD = Replace(UCase(d64FileName), ".D64", "")
                        If Len(hFileD) > 16 Then
                            hFileD = Mid(hFileD, 1, 16)
                        End If
                        If IO.File.Exists(hFile) Then
                            Kill(hFile)
                        End If
                        fsM2I = New FileStream(hFile, FileMode.Create, FileAccess.ReadWrite)
                        swM2I = New BinaryWriter(fsM2I)
                        For i = 1 To 16
                            If i <= Len(hFileD) Then
                                swM2I.Write(CByte(Asc(Mid(hFileD, i, 1))))
                            ElseIf pS2i Then
                                swM2I.Write(CByte(&HA0))
                            Else
                                swM2I.Write(CByte(&H20))
                            End If
                        Next
                        swM2I.Write(CByte(&HD))
                        swM2I.Write(CByte(&HA))

                    End If
                    ' LoadD64 appends to whichever M2I writer is open, so the header must already
                    ' be written at this point.
                    LoadD64(pD64Pfad & "\" & d64FileName, pM2iPfad, pFileAttrHidden, pOneM2iperD64, pS2i)
                    ' After a failed image the loop stops with the writers still open; the closing
                    ' Try blocks at the end of this sub close them.
                    If hErr Then Exit Do
                    d64FileName = Dir()
                    If pOneM2iperD64 Then
                        'schliessen, wenn 1 m2i-Datei = 1 d64-Datei
                        swM2I.Close()
                        fsM2I.Close()
                    End If
                Loop

                If hErr Then
                    Exit Try
                End If

                ' The summary reports images read and files written; for example, 3 images holding
                ' 40 files give 'Aus 3 d64-Files wurden 40 Files erzeugt.'
                If d64Count > 0 Then

                    If pOneM2iperD64 = False Then
                        'bei 1 m2i-Datei = n d64-Dateien erst am Schluss beenden
                        swM2I.Close()
                        fsM2I.Close()
                    End If

                    If d64Count = 1 Then
                        msgStr1 = "Aus einem d64-File "
                    Else
                        msgStr1 = "Aus " & d64Count & " d64-Files "
                    End If
                    If fileCount = 1 Then
                        msgStr1 = msgStr1 & "wurde ein File erzeugt."
                    Else
                        msgStr1 = msgStr1 & "wurden " & fileCount & " Files erzeugt."
                    End If
                End If

                ' doppelt.txt is closed here only if it was opened, which hDoppelt > 0 indicates.
                If hDoppelt > 0 Then
                    msgStr1 = msgStr1 & " doppelt.txt kontrollieren!"
                    swDoppelt.Close()
                    fsDoppelt.Close()
                End If
                writeStatusBar("M", msgStr1)
            Catch ex As System.Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler1")

            End Try

            ' Each close has its own Try, so a writer that is Nothing or already closed does not
            ' stop the others from closing; this also covers writers left open by Exit Do or an
            ' exception.
            hErr = False
            Try
                swDoppelt.Close()
            Catch ex As System.Exception
            End Try
            Try
                fsDoppelt.Close()
            Catch ex As System.Exception
            End Try

            Try
                swM2I.Close()
            Catch ex As System.Exception
            End Try
            Try
                fsM2I.Close()
            Catch ex As System.Exception
            End Try

        End Sub
        ''' <summary>
        ''' In GUI mode every message replaces the status bar text; in batch mode only 'F' messages
        ''' appear, in a message box, and 'M' messages are dropped.
        ''' </summary>
        Public Sub writeStatusBar(ByVal info As String, ByVal text As String)
            If flagBatch = False Then
                d64Form.StatusBar1.Text = text
            Else
                If info = "F" Then
                    MsgBox(text)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Reads the whole image into memory and walks its directory chain from track 18 sector 1,
        ''' extracting each used entry. With pS2i the file type and 0xA0 name padding are kept;
        ''' without it every file is typed P and padding becomes spaces. Any exception, including
        ''' those from MarkSektor or an out-of-range track, shows a message, sets hErr and closes
        ''' the output file being written.
        ''' </summary>
        Private Sub LoadD64(ByVal fileName As String, ByVal outDir As String, ByVal pHidden As Boolean, ByVal pOneM2iperD64 As Boolean, ByVal pS2i As Boolean)
            Dim data() As Byte
            Dim adr As Integer
            Dim dirEntry As Integer
            Dim i As Integer
            Dim artChar As String
            Dim artType As Integer
            Dim fileSP As IO.FileStream = Nothing
            Dim msgStr As String
            Dim namLoop As Integer
            Dim namArr(16) As Byte
            Dim C64Name As String
            Dim Track As Integer
            Dim Sektor As Integer
            Dim hSektAdr As Integer
            Dim hSekt As Integer
            Dim hCount As Integer
            Dim swFileSP As IO.BinaryWriter = Nothing
            Dim fsD64 As IO.FileStream
            Dim brD64 As IO.BinaryReader
            Dim dirUsed() As Boolean
            Dim sektUsed() As Boolean

            Try
                fsD64 = New FileStream(fileName, FileMode.Open, FileAccess.Read)
                brD64 = New BinaryReader(fsD64)
                data = brD64.ReadBytes(CInt(fsD64.Length))
                brD64.Close()
                fsD64.Close()

                ' TrackSekt(18) + 256 = 91392 + 256 = 91648, the offset of track 18 sector 1;
                ' hSekt carries the next directory sector's offset between passes.
                adr = TrackSekt(18) + &H100
                hSekt = adr
                ' One flag per 256-byte sector, data.Length \ 256 + 1 slots, so a directory chain
                ' that loops back or points outside the image throws through MarkSektor instead of
                ' running forever.
                dirUsed = New Boolean(data.Length \ &H100) {}
                Do
                    adr = hSekt
                    MarkSektor(dirUsed, adr, fileName)
                    dirEntry = 0
                    ' The test reduces to dirEntry * 32 < 253, so dirEntry runs from 0 to 7: eight
                    ' 32-byte entries per sector, each with its type byte at offset 2.
                    Do While (adr + 2 + (dirEntry * &H20)) < (adr + &HFF)
                        ' A type byte of 0 marks an unused slot, which is skipped.
                        If data(adr + 2 + (dirEntry * &H20)) > 0 Then

                            ' Only the low three bits choose the type letter; for example, 0x82
                            ' gives 2, 'P'.
                            artType = data(adr + 2 + (dirEntry * &H20)) And 7
                            If Not pS2i Then
                                artType = 2
                            End If
                            If artType = &H0 Then
                                artChar = "D"   ' gelöschte Datei
                            ElseIf artType = &H1 Then
                                artChar = "S"
                            ElseIf artType = &H2 Then
                                artChar = "P"
                            ElseIf artType = &H3 Then
                                artChar = "U"
                            ElseIf artType = &H4 Then
                                artChar = "P"
                            Else
                                artChar = "P"
                            End If

                            C64Name = ""
                            namLoop = 0
                            ' The name is the 16 bytes at entry offset 5; namArr keeps the bytes
                            ' for the M2I line and doppelt.txt, and C64Name holds the same text as
                            ' a string for duplicate comparison.
                            Do
                                If data(adr + (dirEntry * &H20) + 5 + namLoop) = &HA0 Then
                                    If pS2i Then
                                        namArr(namLoop) = &HA0
                                        C64Name = C64Name & Chr(&HA0)
                                    Else
                                        namArr(namLoop) = &H20
                                        C64Name = C64Name & " "
                                    End If
                                Else
                                    namArr(namLoop) = data(adr + (dirEntry * &H20) + 5 + namLoop)
                                    C64Name = C64Name & Chr(data(adr + (dirEntry * &H20) + 5 + namLoop))

                                End If
                                namLoop = namLoop + 1
                            Loop Until namLoop > 15

                            ' Each file is written to a file named only by its number in outDir,
                            ' so the seventh file of the run becomes outDir\7; a leftover file of
                            ' that name is set to Normal first so a hidden one can be deleted.
                            fileCount = fileCount + 1
                            If IO.File.Exists(outDir & "\" & fileCount) Then
                                System.IO.File.SetAttributes(outDir & "\" & fileCount, IO.FileAttributes.Normal)
                                Kill(outDir & "\" & fileCount)
                            End If
                            fileSP = New FileStream(outDir & "\" & fileCount, FileMode.Create, FileAccess.Write)
                            swFileSP = New BinaryWriter(fileSP)
                            ' The start track and sector come from entry offsets 3 and 4.
                            Track = data(adr + (dirEntry * &H20) + 3)
                            Sektor = data(adr + (dirEntry * &H20) + 4)
                            ' Each file gets a fresh visited-sector array, so its chain is checked
                            ' independently of other files and of the directory.
                            sektUsed = New Boolean(data.Length \ &H100) {}
                            ' Each sector begins with the next track and sector, and data starts
                            ' at byte 2. A non-zero track means a full sector, bytes 2–255 or 254
                            ' bytes. Track 0 marks the last sector, whose second byte is the index
                            ' of its last data byte: 0x40 writes bytes 2–64, 63 bytes.
                            Do
                                hSektAdr = TrackSekt(Track) + &H100 * Sektor
                                MarkSektor(sektUsed, hSektAdr, fileName)
                                Track = data(hSektAdr)
                                Sektor = data(hSektAdr + 1)
                                If Track = 0 Then
                                    hCount = data(hSektAdr + 1)
                                Else
                                    hCount = 255
                                End If
                                For i = 2 To hCount
                                    swFileSP.Write(data(hSektAdr + i))
                                Next
                            Loop Until Track <= 0
                            swFileSP.Close()
                            fileSP.Close()
                            If pHidden Then System.IO.File.SetAttributes(outDir & "\" & fileCount, IO.FileAttributes.Hidden)

                            ' Duplicates are only logged when all images share one M2I file; the
                            ' name is compared with every earlier name of the run and one line is
                            ' written per match, so a name seen twice before yields two lines.
                            If pOneM2iperD64 = False Then
                                For i = 0 To hFiles.Length - 1
                                    If hFiles(i) = C64Name Then
                                        If hDoppelt = 0 Then
                                            fsDoppelt = New FileStream(outDir & "\doppelt.txt", FileMode.Create, FileAccess.ReadWrite)
                                            swDoppelt = New BinaryWriter(fsDoppelt)
                                            msgStr = "Liste der doppelten C64-Filenamen"
                                            For namLoop = 1 To Len(msgStr)
                                                swDoppelt.Write(CByte(Asc(Mid(msgStr, namLoop, 1))))
                                            Next
                                            swDoppelt.Write(CByte(&HD))
                                            swDoppelt.Write(CByte(&HA))
                                        End If
                                        hDoppelt = hDoppelt + 1
                                        For namLoop = 0 To 15
                                            swDoppelt.Write(namArr(namLoop))
                                        Next
                                        swDoppelt.Write(CByte(&HD))
                                        swDoppelt.Write(CByte(&HA))
                                    End If
                                Next
                            End If
                            ' Stores the name in the empty last slot, then grows the array by one
                            ' so a new empty slot stays at the end.
                            hFiles(hFiles.Length - 1) = C64Name
                            ReDim Preserve hFiles(hFiles.Length)

                            ' The prefix is the type letter, a colon, the number padded to 12
                            ' columns and a colon; file 7 of type P gives 'P:7', 11 spaces and
                            ' ':'. The first 15 characters, then the 16 name bytes and CR LF, form
                            ' the line.
                            msgStr = artChar & ":" & CStr(fileCount) & Mid("            ", 1, 12 - Len(CStr(fileCount))) & ":"
                            For namLoop = 1 To 15
                                swM2I.Write(CByte(Asc(Mid(msgStr, namLoop, 1))))
                            Next

                            For namLoop = 0 To 15
                                swM2I.Write(namArr(namLoop))
                            Next

                            swM2I.Write(CByte(&HD))
                            swM2I.Write(CByte(&HA))

                        End If
                        dirEntry = dirEntry + 1
                    Loop
                    ' The directory sector's own first two bytes link to the next directory
                    ' sector, and track 0 ends the chain; a track above 40 raises an index error
                    ' handled below.
                    If data(adr) > 0 Then
                        hSekt = TrackSekt(data(adr)) + &H100 * data(adr + 1)
                    End If
                Loop Until data(adr) <= 0

            Catch ex As System.Exception
                ' hErr makes oneDir stop after this image; the Try blocks close the current output
                ' file if one was open.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler2")
                hErr = True
                Try
                    swFileSP.Close()
                Catch ex1 As System.Exception
                End Try
                Try
                    fileSP.Close()
                Catch ex1 As System.Exception
                End Try
            End Try

        End Sub

        ''' <summary>
        ''' Marks the sector at offset as visited, using slot offset \ 256 (91648 gives slot 358). A
        ''' negative offset, a slot past the array or a second visit throws InvalidDataException,
        ''' which LoadD64's handler reports. Because arrays are reference types, marks persist in
        ''' the caller's array even though it is passed ByVal.
        ''' </summary>
        Private Sub MarkSektor(ByVal used() As Boolean, ByVal offset As Integer, ByVal fileName As String)
            Dim idx As Integer = offset \ &H100
            If offset < 0 OrElse idx >= used.Length OrElse used(idx) Then
                Throw New InvalidDataException("Ungültige Sektorverkettung in " & fileName)
            End If
            used(idx) = True
        End Sub

    End Module
