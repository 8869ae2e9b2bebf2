' On load, restores saved folder paths, file name, title and checkbox states from a settings file
' next to the executable, and adds a tooltip to oneM2iperD64. Two buttons fill the folder text
' boxes through one shared folder dialog, and Button1 passes every current field value to oneDir.
Option Strict On
Option Explicit On

Partial Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If the settings file is missing, the controls keep their designer defaults.
        If (IO.File.Exists(Application.StartupPath & "\" & iniFile)) Then
            sett = LoadSettings(Application.StartupPath & "\" & iniFile)

            d64Pfad.Text = sett.d64Pfad
            m2iPfad.Text = sett.m2iPfad
            m2iFilename.Text = sett.m2iDateiname
            m2iTitel.Text = sett.m2iTitel
            oneM2iperD64.Checked = sett.oneM2iperD64
            fileAttrHidden.Checked = sett.fileAttrHidden
            s2i.Checked = sett.isS2i
        End If
        ToolTip1.SetToolTip(oneM2iperD64, "für jedes D64 wird ein eigenes m2i file erzeugt." & Microsoft.VisualBasic.ChrW(13) & "m2i Dateiname + Titel werden aus dem Dateinamen erzeugt.")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Values are read at click time, so edits made after loading are used.
        oneDir(d64Pfad.Text, m2iPfad.Text, m2iFilename.Text, m2iTitel.Text, fileAttrHidden.Checked, oneM2iperD64.Checked, Me.s2i.Checked)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Cancelling leaves the path text unchanged.
        If folderDlg1.ShowDialog = DialogResult.OK Then
            d64Pfad.Text = folderDlg1.SelectedPath
        End If
    End Sub


    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If folderDlg1.ShowDialog = DialogResult.OK Then
            m2iPfad.Text = folderDlg1.SelectedPath
        End If
    End Sub

End Class
