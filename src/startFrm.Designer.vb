Namespace FastFind
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class startFrm
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(startFrm))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.IconContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.BilderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AudiosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VideosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DokumenteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmailsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotizenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArchiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProgrammeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MedienToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Laufwerke = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExplorerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.FindFastIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.IconContextMenuStrip.SuspendLayout()
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(190, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(210, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Bitte warten, analysiere Festplattendaten ..."
        '
        'IconContextMenuStrip
        '
        Me.IconContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem, Me.ToolStripSeparator3, Me.BilderToolStripMenuItem, Me.AudiosToolStripMenuItem, Me.VideosToolStripMenuItem, Me.DokumenteToolStripMenuItem, Me.EmailsToolStripMenuItem, Me.NotizenToolStripMenuItem, Me.ArchiveToolStripMenuItem, Me.ProgrammeToolStripMenuItem, Me.MedienToolStripMenuItem, Me.Laufwerke, Me.ToolStripSeparator2, Me.ExplorerToolStripMenuItem})
        Me.IconContextMenuStrip.Name = "IconContextMenuStrip"
        Me.IconContextMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.IconContextMenuStrip.ShowImageMargin = False
        Me.IconContextMenuStrip.Size = New System.Drawing.Size(157, 283)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ExitToolStripMenuItem.Text = "Beenden"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(153, 6)
        '
        'BilderToolStripMenuItem
        '
        Me.BilderToolStripMenuItem.Name = "BilderToolStripMenuItem"
        Me.BilderToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.BilderToolStripMenuItem.Text = "Bilder"
        '
        'AudiosToolStripMenuItem
        '
        Me.AudiosToolStripMenuItem.Name = "AudiosToolStripMenuItem"
        Me.AudiosToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.AudiosToolStripMenuItem.Text = "Audios"
        '
        'VideosToolStripMenuItem
        '
        Me.VideosToolStripMenuItem.Name = "VideosToolStripMenuItem"
        Me.VideosToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.VideosToolStripMenuItem.Text = "Videos"
        '
        'DokumenteToolStripMenuItem
        '
        Me.DokumenteToolStripMenuItem.Name = "DokumenteToolStripMenuItem"
        Me.DokumenteToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.DokumenteToolStripMenuItem.Text = "Dokumente"
        '
        'EmailsToolStripMenuItem
        '
        Me.EmailsToolStripMenuItem.Name = "EmailsToolStripMenuItem"
        Me.EmailsToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.EmailsToolStripMenuItem.Text = "Emails"
        '
        'NotizenToolStripMenuItem
        '
        Me.NotizenToolStripMenuItem.Name = "NotizenToolStripMenuItem"
        Me.NotizenToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.NotizenToolStripMenuItem.Text = "Notizen"
        '
        'ArchiveToolStripMenuItem
        '
        Me.ArchiveToolStripMenuItem.Name = "ArchiveToolStripMenuItem"
        Me.ArchiveToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ArchiveToolStripMenuItem.Text = "Archive"
        '
        'ProgrammeToolStripMenuItem
        '
        Me.ProgrammeToolStripMenuItem.Name = "ProgrammeToolStripMenuItem"
        Me.ProgrammeToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ProgrammeToolStripMenuItem.Text = "Programme"
        '
        'MedienToolStripMenuItem
        '
        Me.MedienToolStripMenuItem.Name = "MedienToolStripMenuItem"
        Me.MedienToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.MedienToolStripMenuItem.Text = "Alle Medien"
        '
        'Laufwerke
        '
        Me.Laufwerke.Name = "Laufwerke"
        Me.Laufwerke.Size = New System.Drawing.Size(121, 21)
        Me.Laufwerke.Text = "C:\"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(153, 6)
        '
        'ExplorerToolStripMenuItem
        '
        Me.ExplorerToolStripMenuItem.Name = "ExplorerToolStripMenuItem"
        Me.ExplorerToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ExplorerToolStripMenuItem.Text = "Find Fast Explorer"
        '
        'FileSystemWatcher1
        '
        Me.FileSystemWatcher1.EnableRaisingEvents = True
        Me.FileSystemWatcher1.SynchronizingObject = Me
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.ToolStripButton1})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(596, 23)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.AutoSize = False
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(540, 13)
        Me.ToolStripLabel1.Text = "FindFast 1.0"
        Me.ToolStripLabel1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripButton1.AutoSize = False
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 20)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        Me.ToolStripButton1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'FindFastIcon
        '
        Me.FindFastIcon.ContextMenuStrip = Me.IconContextMenuStrip
        Me.FindFastIcon.Icon = CType(resources.GetObject("FindFastIcon.Icon"), System.Drawing.Icon)
        Me.FindFastIcon.Text = "FindFast"
        Me.FindFastIcon.Visible = True
        '
        'startFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(596, 59)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "startFrm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Datenbrowser"
        Me.IconContextMenuStrip.ResumeLayout(False)
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents IconContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExplorerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BilderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AudiosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VideosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DokumenteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ArchiveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProgrammeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MedienToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents EmailsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotizenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Laufwerke As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents FindFastIcon As System.Windows.Forms.NotifyIcon
End Class
End Namespace
