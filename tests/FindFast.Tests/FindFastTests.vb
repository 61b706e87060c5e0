Imports System.IO
Imports FastFind

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests run one at a time because they share the default warten form and files beside the test
''' host, such as leer.gif and the neuroDB store.
''' </summary>
Public Class FindFastTests

    ''' <summary>
    ''' Makes a fresh temp folder named with a GUID and writes each relative path as a file whose
    ''' text is its own path; with no arguments the folder itself is never created.
    ''' </summary>
    Private Shared Function Ordner(ByVal ParamArray dateien() As String) As String
        Dim pfad As String = Path.Combine(Path.GetTempPath(), "findfast-tests-" & Guid.NewGuid().ToString("N"))
        For Each datei As String In dateien
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(pfad, datei)))
            File.WriteAllText(Path.Combine(pfad, datei), datei)
        Next
        Return pfad
    End Function

    Private Shared Function Namen(ByVal liste As ListView) As String()
        ' Sorts ordinally so the asserts do not depend on the order in which the recursive search
        ' added the rows.
        Return liste.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub Kategorie_listet_nur_ihre_Dateien()
        ' Only .txt, .pdf and .docx are document endings here; b.PDF matches because the ending is
        ' lowercased, and LIESMICH has an empty ending, which never appears between single spaces.
        Dim pfad As String = Ordner("a.txt", "unter/b.PDF", "c.mp3", "unter/tiefer/d.docx", "e.zip", "LIESMICH")
        Using explorer As New FindFastExplorer
            explorer.Show("dokumente", pfad)
            Assert.Equal(New String() {"a.txt", "b.PDF", "d.docx"}, Namen(explorer.ListView1))
            Dim zeile As ListViewItem = explorer.ListView1.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "b.PDF")
            Assert.Equal(Path.Combine(pfad, "unter"), zeile.SubItems(1).Text)
            ' The file holds its 11-character path, and Math.Ceiling(11 / 1024) gives 1.
            Assert.Equal("1 KB", zeile.SubItems(2).Text)
            Assert.Equal(View.Details, explorer.ListView1.View)
            Assert.Equal("3 Dateien gefunden in " & pfad, explorer.Status.Text)
            Assert.False(Global.My.MyProject.Forms.warten.Visible)

            ' Show clears the list first, and the media endings combine pictures, audio and video,
            ' so only c.mp3 remains.
            explorer.Show("medien", pfad)
            Assert.Equal(New String() {"c.mp3"}, Namen(explorer.ListView1))
        End Using
    End Sub

    <Fact>
    Public Sub Falsches_Laufwerk_listet_nichts()
        Using explorer As New FindFastExplorer
            explorer.Show("dokumente", Ordner("a.txt"))
            ' The list is cleared before the folder check, so the earlier hit disappears even
            ' though the search stops.
            explorer.Show("dokumente", "Q:\nirgends")
            Assert.Empty(explorer.ListView1.Items)
            Assert.Equal("Laufwerk oder Ordner nicht gefunden: Q:\nirgends", explorer.Status.Text)
            ' A blank path is trimmed to empty and caught before the existence check.
            explorer.Show("bilder", " ")
            Assert.Equal("Kein Laufwerk angegeben.", explorer.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Ordner_im_Baum_zeigt_seine_Dateien()
        Dim pfad As String = Ordner("x/eins.txt", "x/zwei.bin", "y/drei.txt")
        Using explorer As New FindFastExplorer
            explorer.Show()
            ' Builds the node the same way the form's own node helper does, with the path in Tag
            ' and an empty child without a tag.
            Dim knoten As TreeNode = explorer.TreeView1.Nodes.Add(pfad)
            knoten.Tag = pfad
            knoten.Nodes.Add("")
            ' Expanding raises BeforeExpand, which replaces the placeholder with the subfolders
            ' sorted by name.
            knoten.Expand()
            Assert.Equal(New String() {"x", "y"}, knoten.Nodes.Cast(Of TreeNode).Select(Function(k) k.Text).ToArray())
            ' Selecting raises AfterSelect, which lists every file of x without any ending filter.
            explorer.TreeView1.SelectedNode = knoten.Nodes(0)
            Assert.Equal(New String() {"eins.txt", "zwei.bin"}, Namen(explorer.ListView1))
        End Using
    End Sub

    <Fact>
    Public Sub Vorschaubilder_in_der_Groesse_und_Platzhalter()
        Dim pfad As String = Ordner("kaputt.jpg")
        Using bild As New Bitmap(40, 20)
            bild.Save(Path.Combine(pfad, "echt.png"), Imaging.ImageFormat.Png)
            Using klein As Image = New Thumbs().GetThumbnail(bild, 8, 6)
                Assert.Equal(New Size(8, 6), klein.Size)
            End Using
        End Using
        ' Half of 40×20 gives 20×10.
        Using halb As Image = New Thumbs().GetThumbnail(Path.Combine(pfad, "echt.png"), 50)
            Assert.Equal(New Size(20, 10), halb.Size)
        End Using
        ' The placeholder lies beside the running program, which is the test host here.
        Dim leerGif As String = Path.Combine(Application.StartupPath, "leer.gif")
        ' Copies the placeholder only when it is absent and deletes only that copy afterwards.
        Dim kopiert As Boolean = Not File.Exists(leerGif)
        If kopiert Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "leer.gif"), leerGif)
        Try
            ' kaputt.jpg holds text, so the thumbnail falls back to the 1×1 GIF placeholder.
            Using platzhalter As Image = New Thumbs().GetThumbnail(Path.Combine(pfad, "kaputt.jpg"), 50)
                Assert.Equal(New Size(1, 1), platzhalter.Size)
                Assert.Equal(Imaging.ImageFormat.Gif, platzhalter.RawFormat)
            End Using
            Using explorer As New FindFastExplorer
                explorer.Show("bilder", pfad)
                Assert.Equal(View.LargeIcon, explorer.ListView1.View)
                ' Both files count as pictures, so each gets a preview image, the broken one as a
                ' placeholder.
                Assert.Equal(2, explorer.Vorschau.Images.Count)
            End Using
        Finally
            If kopiert Then File.Delete(leerGif)
        End Try
    End Sub

    <Fact>
    Public Sub NeuroFinder_merkt_sich_Woerter_im_Ordner()
        Dim db As String = Path.Combine(Ordner(), "neuroDB")
        Dim lernen As New NeuroFinder.neuroFinderDBHandle(db)
        lernen.lerne(New List(Of String) From {"Urlaub", "Strand", "foto"})
        lernen.lerne(New List(Of String) From {"Arbeit", "Bericht", "Foto"})
        lernen.lerne("allein")
        ' A second handle on the same folder shows that the learned words were stored.
        Dim neu As New NeuroFinder.neuroFinderDBHandle(db)
        ' Lookup ignores case and returns the partner words with their stored case in learning
        ' order.
        Assert.Equal(New String() {"Strand", "foto"}, neu.finde("URLAUB").ToArray())
        Assert.Equal(New String() {"Arbeit", "Foto"}, neu.finde("bericht").ToArray())
        Assert.Equal(New String() {"Urlaub", "Strand", "Arbeit", "Bericht"}, neu.finde("foto").ToArray())
        ' Results of several words are joined; Foto is expected to be dropped as a
        ' case-insensitive repeat of foto.
        Assert.Equal(New String() {"Strand", "foto", "Arbeit"}, neu.finde(New List(Of String) From {"urlaub", "bericht"}).ToArray())
        ' A word learned alone has no partners.
        Assert.Empty(neu.finde("allein"))
        Assert.Empty(neu.finde("fremd"))
    End Sub

    <Fact>
    Public Sub NeuroFinder_lernt_die_Woerter_eines_Pfades()
        ' The store lies beside the running program, which is the test host here.
        Try
            Dim finder As New NeuroFinder.neuroFinder
            finder.learn("C:\Reise 2008\Rom_Kolosseum.jpg")
            finder.learn("D:\Rezepte\Pizza-Teig.txt")
            Dim neu As New NeuroFinder.neuroFinder
            ' The path is expected to split at backslashes, underscores, hyphens and spaces,
            ' leaving out the drive and the ending.
            Assert.Equal(New String() {"Reise", "2008", "Kolosseum"}, neu.find("rom").ToArray())
            Assert.Equal(New String() {"Rezepte", "Pizza"}, neu.find("Teig").ToArray())
        Finally
            ' Removes the store the finder created beside the test host.
            Directory.Delete(Path.Combine(Application.StartupPath, "neuroDB"), True)
        End Try
    End Sub
End Class
