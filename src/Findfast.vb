' Holds shared globals, the generated settings accessor that saves settings at shutdown, and a
' word-association store that links words appearing together in file paths. neuroFinder strips the
' drive and file ending from a path, splits the rest into words and hands them to
' neuroFinderDBHandle.lerne, which links every word to every other one and rewrites neurons.txt.
' The finde methods look words up case-insensitively and merge their linked words. The store is
' loaded once, by the handle's constructor; if the folder cannot be created, loading is skipped,
' so lookups fall into their catch blocks and return empty lists.
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing


Namespace FastFind

Module FindFastVars

    Public treeViews() As TreeView

    Public listViews() As ListView

    Public windowsShutdown As Boolean = False '<- use this after shutdown message

End Module
End Namespace


Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Wrapped by ApplicationSettingsBase.Synchronized, so the one shared instance can be used
        ''' from several threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            ' Saves only when the application's SaveMySettingsOnExit setting is on; the handler is
            ' attached by the Default getter below.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                ' Double-checked locking: the outer test avoids taking the lock on every read, and
                ' the inner test stops two threads from both adding the Shutdown handler.
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace FastFind
Module NeuroFinder

    Public Class neuroFinderDBHandle

        'DB Rep
        Private neurons As Dictionary(Of String, ListView)

        ' The file in the DB folder that holds the neurons
        Private datei As String

        ''' <summary>
        ''' The dictionary ignores case, so "foto" finds a neuron stored as "Foto". An unknown word
        ''' gives an empty list. If loading was skipped, neurons is Nothing, ContainsKey throws, and
        ''' the catch returns an empty list.
        ''' </summary>
        Function finde(ByVal wort As String) As List(Of String)
            Dim wörter As New List(Of String)
            Try
                If neurons.ContainsKey(wort) Then
                    For Each verknüpft As ListViewItem In neurons(wort).Items
                        wörter.Add(verknüpft.Text)
                    Next
                End If
                Return wörter
            Catch ex As Exception

                Return New List(Of String)
            End Try
        End Function

        Function finde(ByVal wörter As List(Of String)) As List(Of String)
            Dim einzelwörter As New List(Of String)
            Try
                For Each wort As String In wörter
                    For Each verknüpft As String In finde(wort)
                        ' Drops duplicates regardless of case and keeps the first spelling seen.
                        ' For words {a, b} with a linked to {x, Y} and b linked to {y, z}, the
                        ' result is {x, Y, z}.
                        If Not einzelwörter.Contains(verknüpft, StringComparer.OrdinalIgnoreCase) Then einzelwörter.Add(verknüpft)
                    Next
                Next
                Return einzelwörter
            Catch ex As Exception

                Return New List(Of String)
            End Try
        End Function

        Sub lerne(ByVal wort As String)
            ' A single word links to nothing, but it still gets an empty neuron if it is new, and
            ' the file is still rewritten.
            lerne(New List(Of String)(New String() {wort}))
        End Sub

        ''' <summary>
        ''' Links each word with all the others, then writes every neuron to the folder, one line a
        ''' word followed by its linked words, tab-separated.
        ''' </summary>
        Sub lerne(ByVal wörter As List(Of String))
            For Each wort As String In wörter
                If Not neurons.ContainsKey(wort) Then neurons.Add(wort, New ListView)
                For Each anderes As String In wörter
                    ' Skips the word itself and any link already present, so repeated learning
                    ' adds no duplicates. For {Urlaub, Foto, Strand}, Urlaub gains Foto and
                    ' Strand, and likewise for the other two.
                    If Not String.Equals(anderes, wort, StringComparison.OrdinalIgnoreCase) AndAlso _
                       Not neurons(wort).Items.ContainsKey(anderes) Then neurons(wort).Items.Add(anderes, anderes, -1)
                Next
            Next
            ' Every call rewrites the whole file from memory. Each line is the neuron's word
            ' followed by its links, all tab-separated.
            Dim zeilen As New List(Of String)
            For Each neuron As KeyValuePair(Of String, ListView) In neurons
                Dim zeile As String = neuron.Key
                For Each verknüpft As ListViewItem In neuron.Value.Items
                    zeile &= vbTab & verknüpft.Text
                Next
                zeilen.Add(zeile)
            Next
            IO.File.WriteAllLines(datei, zeilen.ToArray())
        End Sub

        Private Sub initDB(ByVal dbOrdner)
            datei = IO.Path.Combine(dbOrdner, "neurons.txt")
            ' Created before the file check, so a missing file gives an empty store rather than
            ' Nothing.
            neurons = New Dictionary(Of String, ListView)(StringComparer.OrdinalIgnoreCase)
            If Not IO.File.Exists(datei) Then Exit Sub
            For Each zeile As String In IO.File.ReadAllLines(datei)
                ' The first field is the word and the rest are its links. Because the indexer
                ' assigns, a later line for the same word replaces the earlier one regardless of
                ' case.
                Dim teile() As String = zeile.Split(vbTab)
                neurons(teile(0)) = New ListView
                For i As Integer = 1 To teile.Length - 1
                    ' Key and text are both the word, as in lerne, so the ContainsKey test there
                    ' still finds links after a reload.
                    neurons(teile(0)).Items.Add(teile(i), teile(i), -1)
                Next
            Next
        End Sub

        Public Sub New(ByVal dbOrdner As String)
            If Not IO.Directory.Exists(dbOrdner) Then
                Try
                    IO.Directory.CreateDirectory(dbOrdner)
                Catch ex As Exception
                    MsgBox("Application Runtime Malfunction : Neurofinder DB cannot be found or created !" & vbCr & _
                           "Please reinstall " & Application.ProductName & _
                           " " & Application.ProductVersion & _
                           " after backuping your personal data and application configuration." & vbCr & _
                           "If you get this Errormessage again contact your Support at " & _
                           Application.CompanyName & vbCr & _
                           vbCr & "CrashHandler://NeurofinderModule.neuroFinderDBHandle.initDB('" & dbOrdner & " ').failed", MsgBoxStyle.Critical, _
                           "Neurofinder Module initDB failed")
                    ' Yes ends the whole process. No returns before initDB, leaving neurons and
                    ' datei unset, so lerne throws and finde returns empty lists.
                    If MsgBox("Should Neurofinder terminate " & Application.ProductName & "? If you choose No, " & Application.ProductName & " will be unstable but you can try to save your unsaved data.", MsgBoxStyle.YesNo, "Neurofinder Module CrashHandler") = MsgBoxResult.Yes Then
                        End
                    Else
                        Exit Sub
                    End If

                End Try
            End If
            initDB(dbOrdner)
        End Sub
    End Class

    Public Class neuroFinder

        Private NeuroDBHandle As neuroFinderDBHandle

        Sub learn(ByVal filePath As String)
            ' The handle is set by the constructor below; without it, learning does nothing.
            If NeuroDBHandle Is Nothing Then Exit Sub
            Try
                ' The words of the folder and file names, without the drive and the file ending
                Dim pfad As String = filePath
                ' For "C:\Bilder\Urlaub_Strand.jpg", the drive is removed, then the ending,
                ' because the last dot comes after the last separator, leaving
                ' "\Bilder\Urlaub_Strand". Splitting that gives Bilder, Urlaub and Strand. A dot
                ' in a folder name comes before the last separator, so it is kept and later splits
                ' the folder name into two words.
                If pfad.Length >= 2 AndAlso pfad(1) = ":"c Then pfad = pfad.Substring(2)
                Dim punkt As Integer = pfad.LastIndexOf("."c)
                If punkt > pfad.LastIndexOfAny(New Char() {"\"c, "/"c}) Then pfad = pfad.Substring(0, punkt)
                NeuroDBHandle.lerne(New List(Of String)(pfad.Split(New Char() {"\"c, "/"c, " "c, "_"c, "-"c, "."c}, StringSplitOptions.RemoveEmptyEntries)))
            Catch ex As Exception

            End Try
        End Sub

        Function find(ByVal word As String) As List(Of String)
            If NeuroDBHandle Is Nothing Then Return New List(Of String)
            Try
                Return NeuroDBHandle.finde(word)
            Catch ex As Exception
                Return New List(Of String)
            End Try
        End Function

        Function find(ByVal words As List(Of String)) As List(Of String)
            If NeuroDBHandle Is Nothing Then Return New List(Of String)
            Try
                Return NeuroDBHandle.finde(words)
            Catch ex As Exception
                Return New List(Of String)
            End Try
        End Function

        Public Sub New()
            MyBase.New()

            ' The folder sits beside the executable; the trailing backslash is harmless, because
            ' initDB joins the file name with Path.Combine.
            NeuroDBHandle = New neuroFinderDBHandle(Application.StartupPath & "\neuroDB\")

            If NeuroDBHandle Is Nothing Then Exit Sub
        End Sub
    End Class
End Module
End Namespace
