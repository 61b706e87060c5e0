Namespace FastFind
''' <summary>
''' Main form: the drives and their folders on the left, on the right the files of the chosen
''' folder or what a category search from the start window found.
''' </summary>
Public Class FindFastExplorer

    ''' <summary>
    ''' File endings of each category key that startFrm passes, each between spaces.
    ''' </summary>
    Private Shared Function Endungen(ByVal kategorie As String) As String
        Select Case kategorie
            Case "bilder" : Return " .jpg .jpeg .png .gif .bmp .tif .tiff .ico "
            Case "audios" : Return " .mp3 .wav .wma .ogg .flac .m4a .aac .mid "
            Case "videos" : Return " .avi .mpg .mpeg .mp4 .mkv .wmv .mov .flv "
            Case "dokumente" : Return " .doc .docx .xls .xlsx .ppt .pptx .pdf .odt .ods .odp .txt .rtf "
            Case "emails" : Return " .eml .msg .pst .mbx .dbx "
            Case "notizen" : Return " .txt .rtf .nfo "
            Case "archive" : Return " .zip .rar .7z .tar .gz .cab "
            Case "programme" : Return " .exe .msi .bat .cmd .com "
            Case "medien" : Return (Endungen("bilder") & Endungen("audios") & Endungen("videos")).Replace("  ", " ")
        End Select
        Return ""
    End Function

    Private Sub FindFastExplorer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each laufwerk As IO.DriveInfo In IO.DriveInfo.GetDrives()
            Knoten(TreeView1.Nodes, laufwerk.Name, laufwerk.Name)
        Next
        ' The start window carries the tray icon and its menu while the program runs.
        startFrm.Show()
    End Sub

    ''' <summary>
    ''' Adds a folder node with an empty child, so it can be expanded before its folders are read.
    ''' </summary>
    Private Sub Knoten(ByVal liste As TreeNodeCollection, ByVal text As String, ByVal pfad As String)
        Dim knoten As TreeNode = liste.Add(text)
        knoten.Tag = pfad
        knoten.Nodes.Add("")
    End Sub

    Private Sub TreeView1_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeExpand
        If e.Node.Nodes.Count <> 1 OrElse e.Node.Nodes(0).Tag IsNot Nothing Then Exit Sub
        e.Node.Nodes.Clear()
        Try
            Dim ordner() As String = IO.Directory.GetDirectories(CStr(e.Node.Tag))
            Array.Sort(ordner, StringComparer.CurrentCultureIgnoreCase)
            For Each unterordner As String In ordner
                Knoten(e.Node.Nodes, IO.Path.GetFileName(unterordner), unterordner)
            Next
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        Neu(View.Details)
        Try
            Dim dateien() As String = IO.Directory.GetFiles(CStr(e.Node.Tag))
            Array.Sort(dateien, StringComparer.CurrentCultureIgnoreCase)
            For Each datei As String In dateien
                Zeile(datei, False)
            Next
            Status.Text = dateien.Length & " Dateien in " & CStr(e.Node.Tag)
        Catch ex As Exception
            Status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Shows the explorer and lists the files of the category found on the drive or in the folder
    ''' laufwerk and all folders below it.
    ''' </summary>
    Public Overloads Sub Show(ByVal kategorie As String, ByVal laufwerk As String)
        Me.Show()
        Neu(If(kategorie = "bilder", View.LargeIcon, View.Details))
        If laufwerk Is Nothing OrElse laufwerk.Trim() = "" Then
            Status.Text = "Kein Laufwerk angegeben."
            Exit Sub
        End If
        If Not IO.Directory.Exists(laufwerk) Then
            Status.Text = "Laufwerk oder Ordner nicht gefunden: " & laufwerk
            Exit Sub
        End If
        warten.Show()
        ' warten hides itself as it loads, so the first Show leaves it hidden
        warten.Visible = True
        Application.DoEvents()
        Dim dateien As New List(Of String)
        Sammeln(laufwerk, Endungen(kategorie), dateien)
        ListView1.BeginUpdate()
        For Each datei As String In dateien
            Zeile(datei, kategorie = "bilder")
        Next
        ListView1.EndUpdate()
        warten.Hide()
        Status.Text = dateien.Count & " Dateien gefunden in " & laufwerk
    End Sub

    Private Sub Neu(ByVal ansicht As View)
        ListView1.Items.Clear()
        Vorschau.Images.Clear()
        ListView1.View = ansicht
    End Sub

    ''' <summary>
    ''' Collects the files whose ending is in endungen, going down into every folder but linked ones.
    ''' </summary>
    Private Sub Sammeln(ByVal ordner As String, ByVal endungen As String, ByVal dateien As List(Of String))
        Try
            For Each datei As String In IO.Directory.GetFiles(ordner)
                If endungen.Contains(" " & IO.Path.GetExtension(datei).ToLowerInvariant() & " ") Then dateien.Add(datei)
            Next
            For Each unterordner As String In IO.Directory.GetDirectories(ordner)
                If (IO.File.GetAttributes(unterordner) And IO.FileAttributes.ReparsePoint) = 0 Then Sammeln(unterordner, endungen, dateien)
            Next
        Catch ex As UnauthorizedAccessException
        Catch ex As IO.IOException
        End Try
    End Sub

    Private Sub Zeile(ByVal datei As String, ByVal mitVorschau As Boolean)
        Dim info As New IO.FileInfo(datei)
        Dim eintrag As ListViewItem = ListView1.Items.Add(info.Name)
        eintrag.SubItems.Add(info.DirectoryName)
        eintrag.SubItems.Add(Math.Ceiling(info.Length / 1024) & " KB")
        eintrag.SubItems.Add(info.LastWriteTime.ToString("g"))
        If mitVorschau Then
            Vorschau.Images.Add(New Thumbs().GetThumbnail(datei, 25))
            eintrag.ImageIndex = Vorschau.Images.Count - 1
        End If
    End Sub
End Class
End Namespace
