Partial Class RsToolBar
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents flowLayoutPanel As System.Windows.Forms.FlowLayoutPanel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RsToolBar))
        Me.flowLayoutPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.toolStripScan = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_ACQUIRE = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_IMPORT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_SEARCH = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_OCR = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_MEMO = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_PRINTSEPARATORSHEET = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.BUTTON_ACT_CREATEFOLDER = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.BUTTON_ACT_MAIL = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_PRINT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_EXPORT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_EXPORTPDF = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_EXPORTWORD = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.BUTTON_ACT_SETTINGS = New System.Windows.Forms.ToolStripButton()
        Me.toolStripCommon = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_MOVE = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_APPLYRULESA = New System.Windows.Forms.ToolStripSplitButton()
        Me.BUTTON_ACT_APPLYRULESB = New System.Windows.Forms.ToolStripMenuItem()
        Me.BUTTON_ACT_EDITRULES = New System.Windows.Forms.ToolStripMenuItem()
        Me.BUTTON_ACT_COPY = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_EDIT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_DELETE = New System.Windows.Forms.ToolStripButton()
        Me.toolStripImaging = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_ROTATE = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_DESKEW = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_INVERT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_DESPECKLE = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_SHARPEN = New System.Windows.Forms.ToolStripButton()
        Me.toolStripZoom = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_ZOOMOUT = New System.Windows.Forms.ToolStripButton()
        Me.toolStripZoomCtl = New ToolStripZoomControl()
        Me.BUTTON_ACT_ZOOMIN = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_ZOOMFIT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_ZOOMWIDTH = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSelection = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_MAILSEL = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_PRINTSEL = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_OCRSEL = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_ZOOM = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_CROP = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_COPYSEL = New System.Windows.Forms.ToolStripButton()
        Me.toolStripNavigation = New System.Windows.Forms.ToolStrip()
        Me.BUTTON_ACT_FIRST = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_PREVIOUS = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_NEXT = New System.Windows.Forms.ToolStripButton()
        Me.BUTTON_ACT_LAST = New System.Windows.Forms.ToolStripButton()
        Me.flowLayoutPanel.SuspendLayout()
        Me.toolStripScan.SuspendLayout()
        Me.toolStripCommon.SuspendLayout()
        Me.toolStripImaging.SuspendLayout()
        Me.toolStripZoom.SuspendLayout()
        Me.toolStripSelection.SuspendLayout()
        Me.toolStripNavigation.SuspendLayout()
        Me.SuspendLayout()
        '
        'flowLayoutPanel
        '
        Me.flowLayoutPanel.AllowDrop = True
        Me.flowLayoutPanel.AutoSize = True
        Me.flowLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.flowLayoutPanel.Controls.Add(Me.toolStripScan)
        Me.flowLayoutPanel.Controls.Add(Me.toolStripCommon)
        Me.flowLayoutPanel.Controls.Add(Me.toolStripImaging)
        Me.flowLayoutPanel.Controls.Add(Me.toolStripZoom)
        Me.flowLayoutPanel.Controls.Add(Me.toolStripSelection)
        Me.flowLayoutPanel.Controls.Add(Me.toolStripNavigation)
        Me.flowLayoutPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.flowLayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.flowLayoutPanel.Name = StringResources.DecodeString(1342543583)
        Me.flowLayoutPanel.Size = New System.Drawing.Size(1050, 25)
        Me.flowLayoutPanel.TabIndex = 13
        '
        'toolStripScan
        '
        Me.toolStripScan.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.toolStripScan.CanOverflow = False
        Me.toolStripScan.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripScan.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_ACQUIRE, Me.BUTTON_ACT_IMPORT, Me.BUTTON_ACT_SEARCH, Me.BUTTON_ACT_OCR, Me.BUTTON_ACT_MEMO, Me.BUTTON_ACT_PRINTSEPARATORSHEET, Me.toolStripSeparator1, Me.BUTTON_ACT_CREATEFOLDER, Me.toolStripSeparator2, Me.BUTTON_ACT_MAIL, Me.BUTTON_ACT_PRINT, Me.BUTTON_ACT_EXPORT, Me.BUTTON_ACT_EXPORTPDF, Me.BUTTON_ACT_EXPORTWORD, Me.toolStripSeparator3, Me.BUTTON_ACT_SETTINGS})
        Me.toolStripScan.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.toolStripScan.Location = New System.Drawing.Point(0, 0)
        Me.toolStripScan.Name = StringResources.DecodeString(1342543541)
        Me.toolStripScan.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripScan.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripScan.Size = New System.Drawing.Size(326, 25)
        Me.toolStripScan.TabIndex = 9
        '
        'BUTTON_ACT_ACQUIRE
        '
        Me.BUTTON_ACT_ACQUIRE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ACQUIRE.Image = CType(resources.GetObject(StringResources.DecodeString(1342543529)), System.Drawing.Image)
        Me.BUTTON_ACT_ACQUIRE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ACQUIRE.Name = StringResources.DecodeString(1342543496)
        Me.BUTTON_ACT_ACQUIRE.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_IMPORT
        '
        Me.BUTTON_ACT_IMPORT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_IMPORT.Image = CType(resources.GetObject(StringResources.DecodeString(1342543713)), System.Drawing.Image)
        Me.BUTTON_ACT_IMPORT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_IMPORT.Name = StringResources.DecodeString(1342543711)
        Me.BUTTON_ACT_IMPORT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_SEARCH
        '
        Me.BUTTON_ACT_SEARCH.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_SEARCH.Image = CType(resources.GetObject(StringResources.DecodeString(1342543671)), System.Drawing.Image)
        Me.BUTTON_ACT_SEARCH.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_SEARCH.Name = StringResources.DecodeString(1342543637)
        Me.BUTTON_ACT_SEARCH.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_OCR
        '
        Me.BUTTON_ACT_OCR.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_OCR.Image = CType(resources.GetObject(StringResources.DecodeString(1342543629)), System.Drawing.Image)
        Me.BUTTON_ACT_OCR.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_OCR.Name = StringResources.DecodeString(1342543848)
        Me.BUTTON_ACT_OCR.Size = New System.Drawing.Size(23, 22)
        Me.BUTTON_ACT_OCR.Text = StringResources.DecodeString(1342543848)
        '
        'BUTTON_ACT_MEMO
        '
        Me.BUTTON_ACT_MEMO.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_MEMO.Image = CType(resources.GetObject(StringResources.DecodeString(1342543837)), System.Drawing.Image)
        Me.BUTTON_ACT_MEMO.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_MEMO.Name = StringResources.DecodeString(1342543801)
        Me.BUTTON_ACT_MEMO.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_PRINTSEPARATORSHEET
        '
        Me.BUTTON_ACT_PRINTSEPARATORSHEET.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_PRINTSEPARATORSHEET.Image = CType(resources.GetObject(StringResources.DecodeString(1342543791)), System.Drawing.Image)
        Me.BUTTON_ACT_PRINTSEPARATORSHEET.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_PRINTSEPARATORSHEET.Name = StringResources.DecodeString(1342548090)
        Me.BUTTON_ACT_PRINTSEPARATORSHEET.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripSeparator1
        '
        Me.toolStripSeparator1.Name = StringResources.DecodeString(1342548063)
        Me.toolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'BUTTON_ACT_CREATEFOLDER
        '
        Me.BUTTON_ACT_CREATEFOLDER.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_CREATEFOLDER.Image = CType(resources.GetObject(StringResources.DecodeString(1342548025)), System.Drawing.Image)
        Me.BUTTON_ACT_CREATEFOLDER.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_CREATEFOLDER.Name = StringResources.DecodeString(1342547997)
        Me.BUTTON_ACT_CREATEFOLDER.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripSeparator2
        '
        Me.toolStripSeparator2.Name = StringResources.DecodeString(1342548219)
        Me.toolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'BUTTON_ACT_MAIL
        '
        Me.BUTTON_ACT_MAIL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_MAIL.Image = CType(resources.GetObject(StringResources.DecodeString(1342548181)), System.Drawing.Image)
        Me.BUTTON_ACT_MAIL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_MAIL.Name = StringResources.DecodeString(1342548145)
        Me.BUTTON_ACT_MAIL.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_PRINT
        '
        Me.BUTTON_ACT_PRINT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_PRINT.Image = CType(resources.GetObject(StringResources.DecodeString(1342548135)), System.Drawing.Image)
        Me.BUTTON_ACT_PRINT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_PRINT.Name = StringResources.DecodeString(1342548100)
        Me.BUTTON_ACT_PRINT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_EXPORT
        '
        Me.BUTTON_ACT_EXPORT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_EXPORT.Image = CType(resources.GetObject(StringResources.DecodeString(1342548347)), System.Drawing.Image)
        Me.BUTTON_ACT_EXPORT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_EXPORT.Name = StringResources.DecodeString(1342548313)
        Me.BUTTON_ACT_EXPORT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_EXPORTPDF
        '
        Me.BUTTON_ACT_EXPORTPDF.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_EXPORTPDF.Image = CType(resources.GetObject(StringResources.DecodeString(1342548273)), System.Drawing.Image)
        Me.BUTTON_ACT_EXPORTPDF.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_EXPORTPDF.Name = StringResources.DecodeString(1342548242)
        Me.BUTTON_ACT_EXPORTPDF.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_EXPORTWORD
        '
        Me.BUTTON_ACT_EXPORTWORD.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_EXPORTWORD.Image = CType(resources.GetObject(StringResources.DecodeString(1342548237)), System.Drawing.Image)
        Me.BUTTON_ACT_EXPORTWORD.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_EXPORTWORD.Name = StringResources.DecodeString(1342548463)
        Me.BUTTON_ACT_EXPORTWORD.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripSeparator3
        '
        Me.toolStripSeparator3.Name = StringResources.DecodeString(1342548427)
        Me.toolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'BUTTON_ACT_SETTINGS
        '
        Me.BUTTON_ACT_SETTINGS.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_SETTINGS.Image = CType(resources.GetObject(StringResources.DecodeString(1342548389)), System.Drawing.Image)
        Me.BUTTON_ACT_SETTINGS.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_SETTINGS.Name = StringResources.DecodeString(1342548357)
        Me.BUTTON_ACT_SETTINGS.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripCommon
        '
        Me.toolStripCommon.CanOverflow = False
        Me.toolStripCommon.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripCommon.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_MOVE, Me.BUTTON_ACT_APPLYRULESA, Me.BUTTON_ACT_COPY, Me.BUTTON_ACT_EDIT, Me.BUTTON_ACT_DELETE})
        Me.toolStripCommon.Location = New System.Drawing.Point(326, 0)
        Me.toolStripCommon.Name = StringResources.DecodeString(1342548607)
        Me.toolStripCommon.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripCommon.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripCommon.Size = New System.Drawing.Size(164, 25)
        Me.toolStripCommon.TabIndex = 9
        '
        'BUTTON_ACT_MOVE
        '
        Me.BUTTON_ACT_MOVE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_MOVE.Image = CType(resources.GetObject(StringResources.DecodeString(1342548565)), System.Drawing.Image)
        Me.BUTTON_ACT_MOVE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_MOVE.Name = StringResources.DecodeString(1342548529)
        Me.BUTTON_ACT_MOVE.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_APPLYRULESA
        '
        Me.BUTTON_ACT_APPLYRULESA.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_APPLYRULESA.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_APPLYRULESB, Me.BUTTON_ACT_EDITRULES})
        Me.BUTTON_ACT_APPLYRULESA.Image = CType(resources.GetObject(StringResources.DecodeString(1342548519)), System.Drawing.Image)
        Me.BUTTON_ACT_APPLYRULESA.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_APPLYRULESA.Name = StringResources.DecodeString(1342548490)
        Me.BUTTON_ACT_APPLYRULESA.Size = New System.Drawing.Size(32, 22)
        Me.BUTTON_ACT_APPLYRULESA.Tag = StringResources.DecodeString(1342548711)
        '
        'BUTTON_ACT_APPLYRULESB
        '
        Me.BUTTON_ACT_APPLYRULESB.Image = CType(ImageResources.ApplyRulesImage, System.Drawing.Image)
        Me.BUTTON_ACT_APPLYRULESB.Name = StringResources.DecodeString(1342548688)
        Me.BUTTON_ACT_APPLYRULESB.Size = New System.Drawing.Size(225, 22)
        Me.BUTTON_ACT_APPLYRULESB.Tag = StringResources.DecodeString(1342548685)
        Me.BUTTON_ACT_APPLYRULESB.Text = StringResources.DecodeString(1342548662)
        '
        'BUTTON_ACT_EDITRULES
        '
        Me.BUTTON_ACT_EDITRULES.Image = CType(ImageResources.EditRulesImage, System.Drawing.Image)
        Me.BUTTON_ACT_EDITRULES.Name = StringResources.DecodeString(1342548632)
        Me.BUTTON_ACT_EDITRULES.Size = New System.Drawing.Size(225, 22)
        Me.BUTTON_ACT_EDITRULES.Tag = StringResources.DecodeString(1342548851)
        Me.BUTTON_ACT_EDITRULES.Text = StringResources.DecodeString(1342548860)
        '
        'BUTTON_ACT_COPY
        '
        Me.BUTTON_ACT_COPY.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_COPY.Image = CType(resources.GetObject(StringResources.DecodeString(1342548829)), System.Drawing.Image)
        Me.BUTTON_ACT_COPY.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_COPY.Name = StringResources.DecodeString(1342548793)
        Me.BUTTON_ACT_COPY.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_EDIT
        '
        Me.BUTTON_ACT_EDIT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_EDIT.Image = CType(resources.GetObject(StringResources.DecodeString(1342548783)), System.Drawing.Image)
        Me.BUTTON_ACT_EDIT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_EDIT.Name = StringResources.DecodeString(1342548747)
        Me.BUTTON_ACT_EDIT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_DELETE
        '
        Me.BUTTON_ACT_DELETE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_DELETE.Image = CType(resources.GetObject(StringResources.DecodeString(1342548961)), System.Drawing.Image)
        Me.BUTTON_ACT_DELETE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_DELETE.Name = StringResources.DecodeString(1342548959)
        Me.BUTTON_ACT_DELETE.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripImaging
        '
        Me.toolStripImaging.CanOverflow = False
        Me.toolStripImaging.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripImaging.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_ROTATE, Me.BUTTON_ACT_DESKEW, Me.BUTTON_ACT_INVERT, Me.BUTTON_ACT_DESPECKLE, Me.BUTTON_ACT_SHARPEN})
        Me.toolStripImaging.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.toolStripImaging.Location = New System.Drawing.Point(490, 0)
        Me.toolStripImaging.Name = StringResources.DecodeString(1342548919)
        Me.toolStripImaging.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripImaging.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripImaging.Size = New System.Drawing.Size(124, 25)
        Me.toolStripImaging.TabIndex = 11
        '
        'BUTTON_ACT_ROTATE
        '
        Me.BUTTON_ACT_ROTATE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ROTATE.Image = CType(resources.GetObject(StringResources.DecodeString(1342548910)), System.Drawing.Image)
        Me.BUTTON_ACT_ROTATE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ROTATE.Name = StringResources.DecodeString(1342548876)
        Me.BUTTON_ACT_ROTATE.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_DESKEW
        '
        Me.BUTTON_ACT_DESKEW.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_DESKEW.Image = CType(resources.GetObject(StringResources.DecodeString(1342549092)), System.Drawing.Image)
        Me.BUTTON_ACT_DESKEW.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_DESKEW.Name = StringResources.DecodeString(1342549058)
        Me.BUTTON_ACT_DESKEW.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_INVERT
        '
        Me.BUTTON_ACT_INVERT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_INVERT.Image = CType(resources.GetObject(StringResources.DecodeString(1342549050)), System.Drawing.Image)
        Me.BUTTON_ACT_INVERT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_INVERT.Name = StringResources.DecodeString(1342549016)
        Me.BUTTON_ACT_INVERT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_DESPECKLE
        '
        Me.BUTTON_ACT_DESPECKLE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_DESPECKLE.Image = CType(resources.GetObject(StringResources.DecodeString(1342549232)), System.Drawing.Image)
        Me.BUTTON_ACT_DESPECKLE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_DESPECKLE.Name = StringResources.DecodeString(1342549201)
        Me.BUTTON_ACT_DESPECKLE.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_SHARPEN
        '
        Me.BUTTON_ACT_SHARPEN.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_SHARPEN.Image = CType(resources.GetObject(StringResources.DecodeString(1342549196)), System.Drawing.Image)
        Me.BUTTON_ACT_SHARPEN.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_SHARPEN.Name = StringResources.DecodeString(1342549163)
        Me.BUTTON_ACT_SHARPEN.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripZoom
        '
        Me.toolStripZoom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.toolStripZoom.CanOverflow = False
        Me.toolStripZoom.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripZoom.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_ZOOMOUT, Me.toolStripZoomCtl, Me.BUTTON_ACT_ZOOMIN, Me.BUTTON_ACT_ZOOMFIT, Me.BUTTON_ACT_ZOOMWIDTH})
        Me.toolStripZoom.Location = New System.Drawing.Point(614, 0)
        Me.toolStripZoom.Name = StringResources.DecodeString(1342549124)
        Me.toolStripZoom.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripZoom.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripZoom.Size = New System.Drawing.Size(171, 25)
        Me.toolStripZoom.TabIndex = 9
        '
        'BUTTON_ACT_ZOOMOUT
        '
        Me.BUTTON_ACT_ZOOMOUT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ZOOMOUT.Image = CType(resources.GetObject(StringResources.DecodeString(1342549368)), System.Drawing.Image)
        Me.BUTTON_ACT_ZOOMOUT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ZOOMOUT.Name = StringResources.DecodeString(1342549335)
        Me.BUTTON_ACT_ZOOMOUT.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripZoomCtl
        '
        Me.toolStripZoomCtl.BackColor = System.Drawing.Color.BurlyWood
        Me.toolStripZoomCtl.Name = StringResources.DecodeString(1342549296)
        Me.toolStripZoomCtl.Size = New System.Drawing.Size(70, 22)
        Me.toolStripZoomCtl.ZoomFactor = 0
        '
        'BUTTON_ACT_ZOOMIN
        '
        Me.BUTTON_ACT_ZOOMIN.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ZOOMIN.Image = CType(resources.GetObject(StringResources.DecodeString(1342549287)), System.Drawing.Image)
        Me.BUTTON_ACT_ZOOMIN.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ZOOMIN.Name = StringResources.DecodeString(1342549253)
        Me.BUTTON_ACT_ZOOMIN.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_ZOOMFIT
        '
        Me.BUTTON_ACT_ZOOMFIT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ZOOMFIT.Image = CType(resources.GetObject(StringResources.DecodeString(1342549501)), System.Drawing.Image)
        Me.BUTTON_ACT_ZOOMFIT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ZOOMFIT.Name = StringResources.DecodeString(1342549468)
        Me.BUTTON_ACT_ZOOMFIT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_ZOOMWIDTH
        '
        Me.BUTTON_ACT_ZOOMWIDTH.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ZOOMWIDTH.Image = CType(resources.GetObject(StringResources.DecodeString(1342549429)), System.Drawing.Image)
        Me.BUTTON_ACT_ZOOMWIDTH.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ZOOMWIDTH.Name = StringResources.DecodeString(1342549398)
        Me.BUTTON_ACT_ZOOMWIDTH.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripSelection
        '
        Me.toolStripSelection.CanOverflow = False
        Me.toolStripSelection.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripSelection.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_MAILSEL, Me.BUTTON_ACT_PRINTSEL, Me.BUTTON_ACT_OCRSEL, Me.BUTTON_ACT_ZOOM, Me.BUTTON_ACT_CROP, Me.BUTTON_ACT_COPYSEL})
        Me.toolStripSelection.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.toolStripSelection.Location = New System.Drawing.Point(785, 0)
        Me.toolStripSelection.Name = StringResources.DecodeString(1342549617)
        Me.toolStripSelection.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripSelection.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripSelection.Size = New System.Drawing.Size(147, 25)
        Me.toolStripSelection.TabIndex = 10
        '
        'BUTTON_ACT_MAILSEL
        '
        Me.BUTTON_ACT_MAILSEL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_MAILSEL.Image = CType(resources.GetObject(StringResources.DecodeString(1342549610)), System.Drawing.Image)
        Me.BUTTON_ACT_MAILSEL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_MAILSEL.Name = StringResources.DecodeString(1342549577)
        Me.BUTTON_ACT_MAILSEL.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_PRINTSEL
        '
        Me.BUTTON_ACT_PRINTSEL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_PRINTSEL.Image = CType(resources.GetObject(StringResources.DecodeString(1342549538)), System.Drawing.Image)
        Me.BUTTON_ACT_PRINTSEL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_PRINTSEL.Name = StringResources.DecodeString(1342549506)
        Me.BUTTON_ACT_PRINTSEL.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_OCRSEL
        '
        Me.BUTTON_ACT_OCRSEL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_OCRSEL.Image = CType(resources.GetObject(StringResources.DecodeString(1342549756)), System.Drawing.Image)
        Me.BUTTON_ACT_OCRSEL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_OCRSEL.Name = StringResources.DecodeString(1342549722)
        Me.BUTTON_ACT_OCRSEL.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_ZOOM
        '
        Me.BUTTON_ACT_ZOOM.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_ZOOM.Image = CType(resources.GetObject(StringResources.DecodeString(1342549682)), System.Drawing.Image)
        Me.BUTTON_ACT_ZOOM.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_ZOOM.Name = StringResources.DecodeString(1342549678)
        Me.BUTTON_ACT_ZOOM.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_CROP
        '
        Me.BUTTON_ACT_CROP.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_CROP.Image = CType(resources.GetObject(StringResources.DecodeString(1342549636)), System.Drawing.Image)
        Me.BUTTON_ACT_CROP.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_CROP.Name = StringResources.DecodeString(1342549856)
        Me.BUTTON_ACT_CROP.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_COPYSEL
        '
        Me.BUTTON_ACT_COPYSEL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_COPYSEL.Image = CType(resources.GetObject(StringResources.DecodeString(1342549846)), System.Drawing.Image)
        Me.BUTTON_ACT_COPYSEL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_COPYSEL.Name = StringResources.DecodeString(1342549813)
        Me.BUTTON_ACT_COPYSEL.Size = New System.Drawing.Size(23, 22)
        '
        'toolStripNavigation
        '
        Me.toolStripNavigation.Dock = System.Windows.Forms.DockStyle.None
        Me.flowLayoutPanel.SetFlowBreak(Me.toolStripNavigation, True)
        Me.toolStripNavigation.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BUTTON_ACT_FIRST, Me.BUTTON_ACT_PREVIOUS, Me.BUTTON_ACT_NEXT, Me.BUTTON_ACT_LAST})
        Me.toolStripNavigation.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.toolStripNavigation.Location = New System.Drawing.Point(932, 0)
        Me.toolStripNavigation.Name = StringResources.DecodeString(1342549806)
        Me.toolStripNavigation.Padding = New System.Windows.Forms.Padding(0)
        Me.toolStripNavigation.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.toolStripNavigation.Size = New System.Drawing.Size(101, 25)
        Me.toolStripNavigation.TabIndex = 9
        '
        'BUTTON_ACT_FIRST
        '
        Me.BUTTON_ACT_FIRST.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_FIRST.Image = CType(resources.GetObject(StringResources.DecodeString(1342549768)), System.Drawing.Image)
        Me.BUTTON_ACT_FIRST.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_FIRST.Name = StringResources.DecodeString(1342549989)
        Me.BUTTON_ACT_FIRST.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_PREVIOUS
        '
        Me.BUTTON_ACT_PREVIOUS.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_PREVIOUS.Image = CType(resources.GetObject(StringResources.DecodeString(1342549980)), System.Drawing.Image)
        Me.BUTTON_ACT_PREVIOUS.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_PREVIOUS.Name = StringResources.DecodeString(1342549948)
        Me.BUTTON_ACT_PREVIOUS.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_NEXT
        '
        Me.BUTTON_ACT_NEXT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_NEXT.Image = CType(resources.GetObject(StringResources.DecodeString(1342549910)), System.Drawing.Image)
        Me.BUTTON_ACT_NEXT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_NEXT.Name = StringResources.DecodeString(1342546034)
        Me.BUTTON_ACT_NEXT.Size = New System.Drawing.Size(23, 22)
        '
        'BUTTON_ACT_LAST
        '
        Me.BUTTON_ACT_LAST.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BUTTON_ACT_LAST.Image = CType(resources.GetObject(StringResources.DecodeString(1342546024)), System.Drawing.Image)
        Me.BUTTON_ACT_LAST.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BUTTON_ACT_LAST.Name = StringResources.DecodeString(1342545988)
        Me.BUTTON_ACT_LAST.Size = New System.Drawing.Size(23, 22)
        '
        'RsToolBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Controls.Add(Me.flowLayoutPanel)
        Me.Name = StringResources.DecodeString(1342545978)
        Me.Size = New System.Drawing.Size(1050, 24)
        Me.flowLayoutPanel.ResumeLayout(False)
        Me.flowLayoutPanel.PerformLayout()
        Me.toolStripScan.ResumeLayout(False)
        Me.toolStripScan.PerformLayout()
        Me.toolStripCommon.ResumeLayout(False)
        Me.toolStripCommon.PerformLayout()
        Me.toolStripImaging.ResumeLayout(False)
        Me.toolStripImaging.PerformLayout()
        Me.toolStripZoom.ResumeLayout(False)
        Me.toolStripZoom.PerformLayout()
        Me.toolStripSelection.ResumeLayout(False)
        Me.toolStripSelection.PerformLayout()
        Me.toolStripNavigation.ResumeLayout(False)
        Me.toolStripNavigation.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents toolStripScan As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_ACQUIRE As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_IMPORT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_SEARCH As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_OCR As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_MEMO As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_PRINTSEPARATORSHEET As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BUTTON_ACT_CREATEFOLDER As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BUTTON_ACT_MAIL As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_PRINT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_EXPORT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_EXPORTPDF As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_EXPORTWORD As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BUTTON_ACT_SETTINGS As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripCommon As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_MOVE As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_COPY As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_EDIT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_DELETE As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripImaging As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_ROTATE As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_DESKEW As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_INVERT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_DESPECKLE As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_SHARPEN As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripZoom As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_ZOOMOUT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_ZOOMIN As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_ZOOMFIT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_ZOOMWIDTH As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSelection As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_MAILSEL As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_PRINTSEL As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_OCRSEL As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_ZOOM As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_CROP As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_COPYSEL As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripNavigation As System.Windows.Forms.ToolStrip
    Friend WithEvents BUTTON_ACT_FIRST As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_PREVIOUS As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_NEXT As System.Windows.Forms.ToolStripButton
    Friend WithEvents BUTTON_ACT_LAST As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripZoomCtl As ToolStripZoomControl
    Friend WithEvents BUTTON_ACT_APPLYRULESA As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents BUTTON_ACT_APPLYRULESB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BUTTON_ACT_EDITRULES As System.Windows.Forms.ToolStripMenuItem

End Class
