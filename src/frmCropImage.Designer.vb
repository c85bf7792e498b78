<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCropImage
    Inherits frmRTLBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCropImage))
        Me.picOriginal = New System.Windows.Forms.PictureBox()
        Me.picPreview = New System.Windows.Forms.PictureBox()
        Me.resizingTrackBar = New System.Windows.Forms.TrackBar()
        Me.lblOriginal = New System.Windows.Forms.Label()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsbtnOpen = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnClear = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnSave = New System.Windows.Forms.ToolStripButton()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.btnAccept = New System.Windows.Forms.Button()
        Me.pnlOriginal = New System.Windows.Forms.Panel()
        Me.lblCropRect = New System.Windows.Forms.Label()
        Me.pnlPreview = New System.Windows.Forms.Panel()
        Me.lblPreview = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        CType(Me.picOriginal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.resizingTrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.pnlOriginal.SuspendLayout()
        Me.pnlPreview.SuspendLayout()
        Me.SuspendLayout()
        '
        'picOriginal
        '
        Me.picOriginal.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me.picOriginal, "picOriginal")
        Me.picOriginal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picOriginal.Cursor = System.Windows.Forms.Cursors.Cross
        Me.picOriginal.Name = "picOriginal"
        Me.picOriginal.TabStop = False
        '
        'picPreview
        '
        resources.ApplyResources(Me.picPreview, "picPreview")
        Me.picPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPreview.Name = "picPreview"
        Me.picPreview.TabStop = False
        '
        'resizingTrackBar
        '
        resources.ApplyResources(Me.resizingTrackBar, "resizingTrackBar")
        Me.resizingTrackBar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.resizingTrackBar.LargeChange = 1
        Me.resizingTrackBar.Name = "resizingTrackBar"
        Me.resizingTrackBar.SmallChange = 0
        Me.resizingTrackBar.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'lblOriginal
        '
        Me.lblOriginal.BackColor = System.Drawing.SystemColors.ControlDark
        resources.ApplyResources(Me.lblOriginal, "lblOriginal")
        Me.lblOriginal.Name = "lblOriginal"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnOpen, Me.tsbtnClear, Me.tsbtnSave})
        resources.ApplyResources(Me.ToolStrip1, "ToolStrip1")
        Me.ToolStrip1.Name = "ToolStrip1"
        '
        'tsbtnOpen
        '
        resources.ApplyResources(Me.tsbtnOpen, "tsbtnOpen")
        Me.tsbtnOpen.Name = "tsbtnOpen"
        '
        'tsbtnClear
        '
        resources.ApplyResources(Me.tsbtnClear, "tsbtnClear")
        Me.tsbtnClear.Name = "tsbtnClear"
        '
        'tsbtnSave
        '
        resources.ApplyResources(Me.tsbtnSave, "tsbtnSave")
        Me.tsbtnSave.Name = "tsbtnSave"
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnAccept)
        Me.SplitContainer1.Panel1.Controls.Add(Me.pnlOriginal)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblCropRect)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblOriginal)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.pnlPreview)
        Me.SplitContainer1.Panel2.Controls.Add(Me.resizingTrackBar)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblPreview)
        '
        'btnAccept
        '
        resources.ApplyResources(Me.btnAccept, "btnAccept")
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.UseVisualStyleBackColor = True
        '
        'pnlOriginal
        '
        resources.ApplyResources(Me.pnlOriginal, "pnlOriginal")
        Me.pnlOriginal.BackColor = System.Drawing.SystemColors.ControlDark
        Me.pnlOriginal.Controls.Add(Me.picOriginal)
        Me.pnlOriginal.Name = "pnlOriginal"
        '
        'lblCropRect
        '
        Me.lblCropRect.BackColor = System.Drawing.SystemColors.ControlDark
        resources.ApplyResources(Me.lblCropRect, "lblCropRect")
        Me.lblCropRect.Name = "lblCropRect"
        '
        'pnlPreview
        '
        resources.ApplyResources(Me.pnlPreview, "pnlPreview")
        Me.pnlPreview.BackColor = System.Drawing.SystemColors.ControlLight
        Me.pnlPreview.Controls.Add(Me.picPreview)
        Me.pnlPreview.Name = "pnlPreview"
        '
        'lblPreview
        '
        Me.lblPreview.BackColor = System.Drawing.SystemColors.ControlLight
        resources.ApplyResources(Me.lblPreview, "lblPreview")
        Me.lblPreview.Name = "lblPreview"
        '
        'StatusStrip1
        '
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'frmCropImage
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "frmCropImage"
        CType(Me.picOriginal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.resizingTrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.pnlOriginal.ResumeLayout(False)
        Me.pnlOriginal.PerformLayout()
        Me.pnlPreview.ResumeLayout(False)
        Me.pnlPreview.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblOriginal As System.Windows.Forms.Label
    Friend WithEvents resizingTrackBar As System.Windows.Forms.TrackBar
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox
    Friend WithEvents picOriginal As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbtnOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnClear As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlOriginal As System.Windows.Forms.Panel
    Friend WithEvents pnlPreview As System.Windows.Forms.Panel
    Friend WithEvents lblPreview As System.Windows.Forms.Label
    Friend WithEvents lblCropRect As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents btnAccept As System.Windows.Forms.Button
End Class
