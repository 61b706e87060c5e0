' Acts as FastFind's start form and sends each menu and icon action to FindFastExplorer. The
' category menu items call Show with a fixed lowercase keyword and the current text of Laufwerke.
' The plain Explorer item and a double-click on FindFastIcon call Show with no arguments. The
' process ends in two ways: the Exit item quits at once, and ToolStripButton1 quits after a Yes/No
' prompt. Both dispose FindFastIcon before calling End.
Namespace FastFind
Public Class startFrm

    ''' <summary>
    ''' This call passes no category or Laufwerke value, so it behaves the same as a double-click on
    ''' FindFastIcon below.
    ''' </summary>
    Private Sub ExplorerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExplorerToolStripMenuItem.Click
        FindFastExplorer.Show()
    End Sub

    Private Sub FindFastIcon_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FindFastIcon.MouseDoubleClick
        FindFastExplorer.Show()
    End Sub

    ''' <summary>
    ''' Laufwerke.Text is read when the item is clicked, not when the form loads. A change made in
    ''' Laufwerke after the form is shown therefore applies to the next category opened. The same
    ''' pattern holds for every category item down to Notizen.
    ''' </summary>
    Private Sub BilderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BilderToolStripMenuItem.Click
        FindFastExplorer.Show("bilder", Laufwerke.Text)
    End Sub

    Private Sub AudiosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AudiosToolStripMenuItem.Click
        FindFastExplorer.Show("audios", Laufwerke.Text)
    End Sub

    Private Sub VideosToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VideosToolStripMenuItem.Click
        FindFastExplorer.Show("videos", Laufwerke.Text)
    End Sub

    Private Sub DokumenteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DokumenteToolStripMenuItem.Click
        FindFastExplorer.Show("dokumente", Laufwerke.Text)
    End Sub

    Private Sub ArchiveToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ArchiveToolStripMenuItem.Click
        FindFastExplorer.Show("archive", Laufwerke.Text)
    End Sub

    Private Sub ProgrammeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgrammeToolStripMenuItem.Click
        FindFastExplorer.Show("programme", Laufwerke.Text)

    End Sub

    Private Sub MedienToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MedienToolStripMenuItem.Click
        FindFastExplorer.Show("medien", Laufwerke.Text)
    End Sub

    Private Sub EmailsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmailsToolStripMenuItem.Click
        FindFastExplorer.Show("emails", Laufwerke.Text)
    End Sub

    Private Sub NotizenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotizenToolStripMenuItem.Click
        FindFastExplorer.Show("notizen", Laufwerke.Text)
    End Sub

    Private Sub startFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Quits without asking for confirmation, unlike ToolStripButton1. It uses the same step order:
    ''' dispose the icon, then End.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        FindFastIcon.Dispose()
        End
    End Sub

    Private Sub FileSystemWatcher1_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher1.Changed

    End Sub

    Private Sub ToolStripButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton1.Click

        ' End stops the process at once, so no FormClosing events, Dispose calls or Finally blocks
        ' run, and any open explorer window goes with it; the tray icon is disposed by hand first.
        ' Only a Yes answer quits.
        If MsgBox("Findfast beenden ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            FindFastIcon.Dispose()
            End

        End If

    End Sub
End Class
End Namespace
