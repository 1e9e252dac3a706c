<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_Main
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents CHK_CreateDef_AsciiOut As System.Windows.Forms.CheckBox
	Public WithEvents CHK_CreateDef_ScaleToPlanScale As System.Windows.Forms.CheckBox
	Public WithEvents TXT_CreateDef_BlGroup As System.Windows.Forms.TextBox
	Public WithEvents CMD_CreateDefFromBlock As System.Windows.Forms.Button
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents COMB_FileUnits As System.Windows.Forms.ComboBox
	Public WithEvents TXT_ExportMarkLayerName As System.Windows.Forms.TextBox
	Public WithEvents CHK_ELVONIAProperties As System.Windows.Forms.CheckBox
	Public WithEvents CHK_Export_BlGroupToSubdir As System.Windows.Forms.CheckBox
	Public WithEvents CHK_BlScaleMode As System.Windows.Forms.CheckBox
	Public WithEvents TXT_ExportBlockGroupFilter As System.Windows.Forms.TextBox
	Public WithEvents TXT_ExportWipeoutLayerName As System.Windows.Forms.TextBox
	Public WithEvents OPT_ExportWipeOut_2 As System.Windows.Forms.RadioButton
	Public WithEvents OPT_ExportWipeOut_1 As System.Windows.Forms.RadioButton
	Public WithEvents OPT_ExportWipeOut_0 As System.Windows.Forms.RadioButton
	Public WithEvents Label10 As System.Windows.Forms.Label
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents CMD_Export As System.Windows.Forms.Button
	Public WithEvents TXT_ExportSymbolDirName As System.Windows.Forms.TextBox
	Public WithEvents CHK_BlSortEnts As System.Windows.Forms.CheckBox
	Public WithEvents CHK_ExportMarkedBlocksOnly As System.Windows.Forms.CheckBox
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label15 As System.Windows.Forms.Label
	Public WithEvents Label9 As System.Windows.Forms.Label
	Public WithEvents Picture1 As System.Windows.Forms.Panel
    Public WithEvents _StatusBar_Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents _StatusBar_Panel2 As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Public WithEvents OPT_ExportWipeOut As Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_Main))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CHK_CreateDef_AsciiOut = New System.Windows.Forms.CheckBox
        Me.CHK_CreateDef_ScaleToPlanScale = New System.Windows.Forms.CheckBox
        Me.TXT_CreateDef_BlGroup = New System.Windows.Forms.TextBox
        Me.TXT_ExportMarkLayerName = New System.Windows.Forms.TextBox
        Me.CHK_ELVONIAProperties = New System.Windows.Forms.CheckBox
        Me.CHK_Export_BlGroupToSubdir = New System.Windows.Forms.CheckBox
        Me.CHK_BlScaleMode = New System.Windows.Forms.CheckBox
        Me.CHK_BlSortEnts = New System.Windows.Forms.CheckBox
        Me.CHK_ExportMarkedBlocksOnly = New System.Windows.Forms.CheckBox
        Me.CHK_Insert_IncludeSubDirs = New System.Windows.Forms.CheckBox
        Me.TXT_Insert_ImportDir = New System.Windows.Forms.TextBox
        Me.CHK_Insert_InsertInModelspace = New System.Windows.Forms.CheckBox
        Me.CMD_Export_Start = New System.Windows.Forms.Button
        Me.CHK_FbxExport = New System.Windows.Forms.CheckBox
        Me.CMD_CreateDefFromBlock = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Picture1 = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.COMB_FileUnits = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TXT_ExportBlockGroupFilter = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.TXT_ExportWipeoutLayerName = New System.Windows.Forms.TextBox
        Me.OPT_ExportWipeOut_2 = New System.Windows.Forms.RadioButton
        Me.OPT_ExportWipeOut_1 = New System.Windows.Forms.RadioButton
        Me.OPT_ExportWipeOut_0 = New System.Windows.Forms.RadioButton
        Me.Label10 = New System.Windows.Forms.Label
        Me.CMD_Export = New System.Windows.Forms.Button
        Me.TXT_ExportSymbolDirName = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.StatusBar = New System.Windows.Forms.StatusStrip
        Me._StatusBar_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me._StatusBar_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.OPT_ExportWipeOut = New Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Label4 = New System.Windows.Forms.Label
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.Label6 = New System.Windows.Forms.Label
        Me.CMD_Insert_Start = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.Panel7 = New System.Windows.Forms.Panel
        Me.Label13 = New System.Windows.Forms.Label
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY = New System.Windows.Forms.TextBox
        Me.PROGBar = New System.Windows.Forms.ProgressBar
        Me.CHK_RunThroughFiles_ProcessStep04 = New System.Windows.Forms.CheckBox
        Me.CHK_RunThroughFiles_ProcessStep03 = New System.Windows.Forms.CheckBox
        Me.CMD_RunThroughFiles_START = New System.Windows.Forms.Button
        Me.Label12 = New System.Windows.Forms.Label
        Me.CHK_RunThroughFiles_ProcessStep02 = New System.Windows.Forms.CheckBox
        Me.CHK_RunThroughFiles_Overwrite = New System.Windows.Forms.CheckBox
        Me.Panel8 = New System.Windows.Forms.Panel
        Me.COMB_RunThroughFiles_DwgFormat = New System.Windows.Forms.ComboBox
        Me.TXT_RunThroughFiles_DestDir = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.CHK_RunThroughFiles_ProcessStep01 = New System.Windows.Forms.CheckBox
        Me.TXT_RunThroughFiles_SourceDir = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Picture1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.StatusBar.SuspendLayout()
        CType(Me.OPT_ExportWipeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.SuspendLayout()
        '
        'CHK_CreateDef_AsciiOut
        '
        Me.CHK_CreateDef_AsciiOut.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_CreateDef_AsciiOut.Checked = My.MySettings.Default.FORM_OutputToAscii
        Me.CHK_CreateDef_AsciiOut.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_CreateDef_AsciiOut.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_CreateDef_AsciiOut.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_CreateDef_AsciiOut.Location = New System.Drawing.Point(7, 64)
        Me.CHK_CreateDef_AsciiOut.Name = "CHK_CreateDef_AsciiOut"
        Me.CHK_CreateDef_AsciiOut.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_CreateDef_AsciiOut.Size = New System.Drawing.Size(133, 16)
        Me.CHK_CreateDef_AsciiOut.TabIndex = 24
        Me.CHK_CreateDef_AsciiOut.Tag = ""
        Me.CHK_CreateDef_AsciiOut.Text = "OutputToAscii"
        Me.ToolTip1.SetToolTip(Me.CHK_CreateDef_AsciiOut, "ON bedeutet dass bei Geodaesie-Punktexport der Block mitgerechnet wird")
        Me.CHK_CreateDef_AsciiOut.UseVisualStyleBackColor = False
        '
        'CHK_CreateDef_ScaleToPlanScale
        '
        Me.CHK_CreateDef_ScaleToPlanScale.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_CreateDef_ScaleToPlanScale.Checked = My.MySettings.Default.FORM_ScaleToPlanScale
        Me.CHK_CreateDef_ScaleToPlanScale.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_CreateDef_ScaleToPlanScale.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_CreateDef_ScaleToPlanScale.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_CreateDef_ScaleToPlanScale.Location = New System.Drawing.Point(7, 47)
        Me.CHK_CreateDef_ScaleToPlanScale.Name = "CHK_CreateDef_ScaleToPlanScale"
        Me.CHK_CreateDef_ScaleToPlanScale.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_CreateDef_ScaleToPlanScale.Size = New System.Drawing.Size(146, 16)
        Me.CHK_CreateDef_ScaleToPlanScale.TabIndex = 23
        Me.CHK_CreateDef_ScaleToPlanScale.Tag = ""
        Me.CHK_CreateDef_ScaleToPlanScale.Text = "ScaleToPlanScale"
        Me.ToolTip1.SetToolTip(Me.CHK_CreateDef_ScaleToPlanScale, "ON bedeutet dass Blockskalierung aus Zeichnungsmassstab errechnet wird")
        Me.CHK_CreateDef_ScaleToPlanScale.UseVisualStyleBackColor = False
        '
        'TXT_CreateDef_BlGroup
        '
        Me.TXT_CreateDef_BlGroup.AcceptsReturn = True
        Me.TXT_CreateDef_BlGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_CreateDef_BlGroup.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_CreateDef_BlGroup.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_CreateDef_BlGroup.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_CreateDef_BlGroup.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_CreateDef_BlGroup.Location = New System.Drawing.Point(143, 19)
        Me.TXT_CreateDef_BlGroup.MaxLength = 0
        Me.TXT_CreateDef_BlGroup.Name = "TXT_CreateDef_BlGroup"
        Me.TXT_CreateDef_BlGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_CreateDef_BlGroup.Size = New System.Drawing.Size(651, 20)
        Me.TXT_CreateDef_BlGroup.TabIndex = 21
        Me.TXT_CreateDef_BlGroup.Tag = ""
        Me.TXT_CreateDef_BlGroup.Text = My.MySettings.Default.FORM_BlockGroupName
        Me.ToolTip1.SetToolTip(Me.TXT_CreateDef_BlGroup, "Block-Gruppen (und damit Verzeichnisname)")
        '
        'TXT_ExportMarkLayerName
        '
        Me.TXT_ExportMarkLayerName.AcceptsReturn = True
        Me.TXT_ExportMarkLayerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ExportMarkLayerName.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_ExportMarkLayerName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ExportMarkLayerName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_ExportMarkLayerName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_ExportMarkLayerName.Location = New System.Drawing.Point(143, 60)
        Me.TXT_ExportMarkLayerName.MaxLength = 0
        Me.TXT_ExportMarkLayerName.Name = "TXT_ExportMarkLayerName"
        Me.TXT_ExportMarkLayerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_ExportMarkLayerName.Size = New System.Drawing.Size(651, 20)
        Me.TXT_ExportMarkLayerName.TabIndex = 16
        Me.TXT_ExportMarkLayerName.Tag = ""
        Me.TXT_ExportMarkLayerName.Text = My.MySettings.Default.FORM_LayernameMark
        Me.ToolTip1.SetToolTip(Me.TXT_ExportMarkLayerName, "Layername für Punkte, die markieren, welche Bloecke zu exportieren sind")
        '
        'CHK_ELVONIAProperties
        '
        Me.CHK_ELVONIAProperties.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_ELVONIAProperties.Checked = My.MySettings.Default.FORM_ExportElvoniaProps
        Me.CHK_ELVONIAProperties.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_ELVONIAProperties.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_ELVONIAProperties.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_ELVONIAProperties.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_ELVONIAProperties.Location = New System.Drawing.Point(7, 161)
        Me.CHK_ELVONIAProperties.Name = "CHK_ELVONIAProperties"
        Me.CHK_ELVONIAProperties.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_ELVONIAProperties.Size = New System.Drawing.Size(197, 15)
        Me.CHK_ELVONIAProperties.TabIndex = 15
        Me.CHK_ELVONIAProperties.Tag = ""
        Me.CHK_ELVONIAProperties.Text = "ELVONIA_Properties ausgeben"
        Me.ToolTip1.SetToolTip(Me.CHK_ELVONIAProperties, "wenn aktiviert, werden alle Blöcke in Unterverzeichnissen (aus BLGROUP) angelegt," & _
                " wenn deaktiviert, dann alle Blöcke in Exportverzeichnis")
        Me.CHK_ELVONIAProperties.UseVisualStyleBackColor = False
        '
        'CHK_Export_BlGroupToSubdir
        '
        Me.CHK_Export_BlGroupToSubdir.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_Export_BlGroupToSubdir.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_Export_BlGroupToSubdir.Checked = My.MySettings.Default.FORM_BlGroupToSubdir
        Me.CHK_Export_BlGroupToSubdir.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_Export_BlGroupToSubdir.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_Export_BlGroupToSubdir.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_Export_BlGroupToSubdir.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_Export_BlGroupToSubdir.Location = New System.Drawing.Point(7, 144)
        Me.CHK_Export_BlGroupToSubdir.Name = "CHK_Export_BlGroupToSubdir"
        Me.CHK_Export_BlGroupToSubdir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_Export_BlGroupToSubdir.Size = New System.Drawing.Size(121, 16)
        Me.CHK_Export_BlGroupToSubdir.TabIndex = 14
        Me.CHK_Export_BlGroupToSubdir.Tag = ""
        Me.CHK_Export_BlGroupToSubdir.Text = "BlGroupToSubdir"
        Me.ToolTip1.SetToolTip(Me.CHK_Export_BlGroupToSubdir, "wenn aktiviert, werden alle Blöcke in Unterverzeichnissen (aus BLGROUP) angelegt," & _
                " wenn deaktiviert, dann alle Blöcke in Exportverzeichnis")
        Me.CHK_Export_BlGroupToSubdir.UseVisualStyleBackColor = False
        '
        'CHK_BlScaleMode
        '
        Me.CHK_BlScaleMode.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_BlScaleMode.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_BlScaleMode.Checked = My.MySettings.Default.FORM_BlScaleMode
        Me.CHK_BlScaleMode.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_BlScaleMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_BlScaleMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_BlScaleMode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_BlScaleMode.Location = New System.Drawing.Point(7, 127)
        Me.CHK_BlScaleMode.Name = "CHK_BlScaleMode"
        Me.CHK_BlScaleMode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_BlScaleMode.Size = New System.Drawing.Size(113, 16)
        Me.CHK_BlScaleMode.TabIndex = 13
        Me.CHK_BlScaleMode.Tag = ""
        Me.CHK_BlScaleMode.Text = "BlScaleMode"
        Me.ToolTip1.SetToolTip(Me.CHK_BlScaleMode, "ON bedeutet ScaleValue als Multiplikator vor WBLOCK, OFF als Divisor" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "HMap-DKM = ON" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ELVONIA = ON")
        Me.CHK_BlScaleMode.UseVisualStyleBackColor = False
        '
        'CHK_BlSortEnts
        '
        Me.CHK_BlSortEnts.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_BlSortEnts.Checked = My.MySettings.Default.FORM_BlSortEnts
        Me.CHK_BlSortEnts.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_BlSortEnts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_BlSortEnts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_BlSortEnts.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_BlSortEnts.Location = New System.Drawing.Point(115, 128)
        Me.CHK_BlSortEnts.Name = "CHK_BlSortEnts"
        Me.CHK_BlSortEnts.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_BlSortEnts.Size = New System.Drawing.Size(89, 16)
        Me.CHK_BlSortEnts.TabIndex = 3
        Me.CHK_BlSortEnts.Tag = ""
        Me.CHK_BlSortEnts.Text = "BlSortEnts"
        Me.ToolTip1.SetToolTip(Me.CHK_BlSortEnts, "ON bedeutet Sortierung der Elemente in der Darstellungsreihenfolge, OFF bedeutet," & _
                " die derzeitige Anordnung wird übernommen (OFF bei Mag.Zalvitro)")
        Me.CHK_BlSortEnts.UseVisualStyleBackColor = False
        '
        'CHK_ExportMarkedBlocksOnly
        '
        Me.CHK_ExportMarkedBlocksOnly.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_ExportMarkedBlocksOnly.Checked = My.MySettings.Default.FORM_CHK_MarkedBlocksOnly
        Me.CHK_ExportMarkedBlocksOnly.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_ExportMarkedBlocksOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_ExportMarkedBlocksOnly.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_ExportMarkedBlocksOnly.Location = New System.Drawing.Point(7, 62)
        Me.CHK_ExportMarkedBlocksOnly.Name = "CHK_ExportMarkedBlocksOnly"
        Me.CHK_ExportMarkedBlocksOnly.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_ExportMarkedBlocksOnly.Size = New System.Drawing.Size(121, 16)
        Me.CHK_ExportMarkedBlocksOnly.TabIndex = 2
        Me.CHK_ExportMarkedBlocksOnly.Tag = ""
        Me.CHK_ExportMarkedBlocksOnly.Text = "MarkedBlocks only"
        Me.ToolTip1.SetToolTip(Me.CHK_ExportMarkedBlocksOnly, "ON bedeutet dass nur bloecke ausgegeben werden, die einen punkt auf dem angegeben" & _
                "em layer im Blockdefinitionsrahmen haben, OFF bedeutet alle bloecke werden ausge" & _
                "geben")
        Me.CHK_ExportMarkedBlocksOnly.UseVisualStyleBackColor = False
        '
        'CHK_Insert_IncludeSubDirs
        '
        Me.CHK_Insert_IncludeSubDirs.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_Insert_IncludeSubDirs.Checked = My.MySettings.Default.FORM_Insert_IncludeSubDirs
        Me.CHK_Insert_IncludeSubDirs.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_Insert_IncludeSubDirs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_Insert_IncludeSubDirs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_Insert_IncludeSubDirs.Location = New System.Drawing.Point(7, 47)
        Me.CHK_Insert_IncludeSubDirs.Name = "CHK_Insert_IncludeSubDirs"
        Me.CHK_Insert_IncludeSubDirs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_Insert_IncludeSubDirs.Size = New System.Drawing.Size(146, 16)
        Me.CHK_Insert_IncludeSubDirs.TabIndex = 33
        Me.CHK_Insert_IncludeSubDirs.Tag = ""
        Me.CHK_Insert_IncludeSubDirs.Text = "include subdirectories"
        Me.ToolTip1.SetToolTip(Me.CHK_Insert_IncludeSubDirs, "ON bedeutet aus Unterverzeichnissen wird importiert")
        Me.CHK_Insert_IncludeSubDirs.UseVisualStyleBackColor = False
        '
        'TXT_Insert_ImportDir
        '
        Me.TXT_Insert_ImportDir.AcceptsReturn = True
        Me.TXT_Insert_ImportDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_Insert_ImportDir.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_Insert_ImportDir.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_Insert_ImportDir.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_Insert_ImportDir.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_Insert_ImportDir.Location = New System.Drawing.Point(143, 19)
        Me.TXT_Insert_ImportDir.MaxLength = 0
        Me.TXT_Insert_ImportDir.Name = "TXT_Insert_ImportDir"
        Me.TXT_Insert_ImportDir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_Insert_ImportDir.Size = New System.Drawing.Size(651, 20)
        Me.TXT_Insert_ImportDir.TabIndex = 31
        Me.TXT_Insert_ImportDir.Tag = ""
        Me.TXT_Insert_ImportDir.Text = My.MySettings.Default.FORM_Insert_ImportDir
        Me.ToolTip1.SetToolTip(Me.TXT_Insert_ImportDir, "Verzeichnis, aus welchem importiert wird")
        '
        'CHK_Insert_InsertInModelspace
        '
        Me.CHK_Insert_InsertInModelspace.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_Insert_InsertInModelspace.Checked = My.MySettings.Default.FORM_Insert_InsertInModelspace
        Me.CHK_Insert_InsertInModelspace.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_Insert_InsertInModelspace.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_Insert_InsertInModelspace.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_Insert_InsertInModelspace.Location = New System.Drawing.Point(7, 64)
        Me.CHK_Insert_InsertInModelspace.Name = "CHK_Insert_InsertInModelspace"
        Me.CHK_Insert_InsertInModelspace.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_Insert_InsertInModelspace.Size = New System.Drawing.Size(146, 16)
        Me.CHK_Insert_InsertInModelspace.TabIndex = 34
        Me.CHK_Insert_InsertInModelspace.Tag = ""
        Me.CHK_Insert_InsertInModelspace.Text = "insert into modelspace"
        Me.ToolTip1.SetToolTip(Me.CHK_Insert_InsertInModelspace, "ON bedeutet in Modellbereich einfügen")
        Me.CHK_Insert_InsertInModelspace.UseVisualStyleBackColor = False
        '
        'CMD_Export_Start
        '
        Me.CMD_Export_Start.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Export_Start.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_Export_Start.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_Export_Start.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_Export_Start.Location = New System.Drawing.Point(567, 57)
        Me.CMD_Export_Start.Name = "CMD_Export_Start"
        Me.CMD_Export_Start.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_Export_Start.Size = New System.Drawing.Size(113, 23)
        Me.CMD_Export_Start.TabIndex = 35
        Me.CMD_Export_Start.Text = "Export"
        Me.ToolTip1.SetToolTip(Me.CMD_Export_Start, "Export block-definitions from current drawing to directory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Existing files will be overwritten.")
        Me.CMD_Export_Start.UseVisualStyleBackColor = False
        '
        'CHK_FbxExport
        '
        Me.CHK_FbxExport.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_FbxExport.Checked = My.MySettings.Default.FORM_FbxExport
        Me.CHK_FbxExport.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_FbxExport.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "FORM_FbxExport", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.CHK_FbxExport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_FbxExport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_FbxExport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_FbxExport.Location = New System.Drawing.Point(115, 144)
        Me.CHK_FbxExport.Name = "CHK_FbxExport"
        Me.CHK_FbxExport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_FbxExport.Size = New System.Drawing.Size(89, 16)
        Me.CHK_FbxExport.TabIndex = 29
        Me.CHK_FbxExport.Tag = ""
        Me.CHK_FbxExport.Text = "FBX Export"
        Me.ToolTip1.SetToolTip(Me.CHK_FbxExport, "ON bedeutet Erstellung von 3D-Objekt + FBX Export")
        Me.CHK_FbxExport.UseVisualStyleBackColor = False
        '
        'CMD_CreateDefFromBlock
        '
        Me.CMD_CreateDefFromBlock.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_CreateDefFromBlock.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_CreateDefFromBlock.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_CreateDefFromBlock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_CreateDefFromBlock.Location = New System.Drawing.Point(681, 59)
        Me.CMD_CreateDefFromBlock.Name = "CMD_CreateDefFromBlock"
        Me.CMD_CreateDefFromBlock.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_CreateDefFromBlock.Size = New System.Drawing.Size(113, 23)
        Me.CMD_CreateDefFromBlock.TabIndex = 20
        Me.CMD_CreateDefFromBlock.Text = "Create Definition"
        Me.CMD_CreateDefFromBlock.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(3, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(101, 13)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "Block-GroupName"
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Picture1.Controls.Add(Me.CHK_FbxExport)
        Me.Picture1.Controls.Add(Me.CHK_BlSortEnts)
        Me.Picture1.Controls.Add(Me.Panel1)
        Me.Picture1.Controls.Add(Me.Label3)
        Me.Picture1.Controls.Add(Me.CHK_BlScaleMode)
        Me.Picture1.Controls.Add(Me.TXT_ExportMarkLayerName)
        Me.Picture1.Controls.Add(Me.CHK_ELVONIAProperties)
        Me.Picture1.Controls.Add(Me.CHK_Export_BlGroupToSubdir)
        Me.Picture1.Controls.Add(Me.TXT_ExportBlockGroupFilter)
        Me.Picture1.Controls.Add(Me.Frame1)
        Me.Picture1.Controls.Add(Me.CMD_Export)
        Me.Picture1.Controls.Add(Me.TXT_ExportSymbolDirName)
        Me.Picture1.Controls.Add(Me.CHK_ExportMarkedBlocksOnly)
        Me.Picture1.Controls.Add(Me.Label2)
        Me.Picture1.Controls.Add(Me.Label15)
        Me.Picture1.Controls.Add(Me.Label9)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(0, 0)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(797, 180)
        Me.Picture1.TabIndex = 1
        Me.Picture1.TabStop = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.COMB_FileUnits)
        Me.Panel1.Location = New System.Drawing.Point(287, 123)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(507, 20)
        Me.Panel1.TabIndex = 28
        '
        'COMB_FileUnits
        '
        Me.COMB_FileUnits.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.COMB_FileUnits.BackColor = System.Drawing.SystemColors.Window
        Me.COMB_FileUnits.Cursor = System.Windows.Forms.Cursors.Default
        Me.COMB_FileUnits.ForeColor = System.Drawing.SystemColors.WindowText
        Me.COMB_FileUnits.Items.AddRange(New Object() {"0..keine Einheit", "2..Fuß", "4..Millimeter", "6..Meter"})
        Me.COMB_FileUnits.Location = New System.Drawing.Point(-1, -1)
        Me.COMB_FileUnits.Name = "COMB_FileUnits"
        Me.COMB_FileUnits.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.COMB_FileUnits.Size = New System.Drawing.Size(507, 21)
        Me.COMB_FileUnits.TabIndex = 25
        Me.COMB_FileUnits.Tag = ""
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(795, 16)
        Me.Label3.TabIndex = 27
        Me.Label3.Text = "Export from Prototype-DWG to Blocks as DWGs"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TXT_ExportBlockGroupFilter
        '
        Me.TXT_ExportBlockGroupFilter.AcceptsReturn = True
        Me.TXT_ExportBlockGroupFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ExportBlockGroupFilter.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_ExportBlockGroupFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ExportBlockGroupFilter.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_ExportBlockGroupFilter.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_ExportBlockGroupFilter.Location = New System.Drawing.Point(143, 39)
        Me.TXT_ExportBlockGroupFilter.MaxLength = 0
        Me.TXT_ExportBlockGroupFilter.Name = "TXT_ExportBlockGroupFilter"
        Me.TXT_ExportBlockGroupFilter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_ExportBlockGroupFilter.Size = New System.Drawing.Size(651, 20)
        Me.TXT_ExportBlockGroupFilter.TabIndex = 12
        Me.TXT_ExportBlockGroupFilter.Tag = ""
        Me.TXT_ExportBlockGroupFilter.Text = My.MySettings.Default.FORM_BlockGroupFilter
        '
        'Frame1
        '
        Me.Frame1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.TXT_ExportWipeoutLayerName)
        Me.Frame1.Controls.Add(Me.OPT_ExportWipeOut_2)
        Me.Frame1.Controls.Add(Me.OPT_ExportWipeOut_1)
        Me.Frame1.Controls.Add(Me.OPT_ExportWipeOut_0)
        Me.Frame1.Controls.Add(Me.Label10)
        Me.Frame1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(3, 83)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(791, 36)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Text = "WipeOut"
        '
        'TXT_ExportWipeoutLayerName
        '
        Me.TXT_ExportWipeoutLayerName.AcceptsReturn = True
        Me.TXT_ExportWipeoutLayerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ExportWipeoutLayerName.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_ExportWipeoutLayerName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ExportWipeoutLayerName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_ExportWipeoutLayerName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_ExportWipeoutLayerName.Location = New System.Drawing.Point(284, 12)
        Me.TXT_ExportWipeoutLayerName.MaxLength = 0
        Me.TXT_ExportWipeoutLayerName.Name = "TXT_ExportWipeoutLayerName"
        Me.TXT_ExportWipeoutLayerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_ExportWipeoutLayerName.Size = New System.Drawing.Size(507, 20)
        Me.TXT_ExportWipeoutLayerName.TabIndex = 10
        Me.TXT_ExportWipeoutLayerName.Tag = ""
        Me.TXT_ExportWipeoutLayerName.Text = My.MySettings.Default.FORM_WipeOutLayername
        '
        'OPT_ExportWipeOut_2
        '
        Me.OPT_ExportWipeOut_2.BackColor = System.Drawing.SystemColors.Control
        Me.OPT_ExportWipeOut_2.Checked = My.MySettings.Default.FORM_OPT_Wipeout_None
        Me.OPT_ExportWipeOut_2.Cursor = System.Windows.Forms.Cursors.Default
        Me.OPT_ExportWipeOut_2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_ExportWipeOut_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OPT_ExportWipeOut.SetIndex(Me.OPT_ExportWipeOut_2, CType(2, Short))
        Me.OPT_ExportWipeOut_2.Location = New System.Drawing.Point(152, 15)
        Me.OPT_ExportWipeOut_2.Name = "OPT_ExportWipeOut_2"
        Me.OPT_ExportWipeOut_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OPT_ExportWipeOut_2.Size = New System.Drawing.Size(57, 17)
        Me.OPT_ExportWipeOut_2.TabIndex = 9
        Me.OPT_ExportWipeOut_2.TabStop = True
        Me.OPT_ExportWipeOut_2.Tag = ""
        Me.OPT_ExportWipeOut_2.Text = "Keines"
        Me.OPT_ExportWipeOut_2.UseVisualStyleBackColor = False
        '
        'OPT_ExportWipeOut_1
        '
        Me.OPT_ExportWipeOut_1.BackColor = System.Drawing.SystemColors.Control
        Me.OPT_ExportWipeOut_1.Checked = My.MySettings.Default.FORM_OPT_Wipeout_Hatch
        Me.OPT_ExportWipeOut_1.Cursor = System.Windows.Forms.Cursors.Default
        Me.OPT_ExportWipeOut_1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_ExportWipeOut_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OPT_ExportWipeOut.SetIndex(Me.OPT_ExportWipeOut_1, CType(1, Short))
        Me.OPT_ExportWipeOut_1.Location = New System.Drawing.Point(84, 15)
        Me.OPT_ExportWipeOut_1.Name = "OPT_ExportWipeOut_1"
        Me.OPT_ExportWipeOut_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OPT_ExportWipeOut_1.Size = New System.Drawing.Size(62, 17)
        Me.OPT_ExportWipeOut_1.TabIndex = 8
        Me.OPT_ExportWipeOut_1.Tag = ""
        Me.OPT_ExportWipeOut_1.Text = "Hatch"
        Me.OPT_ExportWipeOut_1.UseVisualStyleBackColor = False
        '
        'OPT_ExportWipeOut_0
        '
        Me.OPT_ExportWipeOut_0.BackColor = System.Drawing.SystemColors.Control
        Me.OPT_ExportWipeOut_0.Checked = My.MySettings.Default.FORM_OPT_Wipeout_Wipeout
        Me.OPT_ExportWipeOut_0.Cursor = System.Windows.Forms.Cursors.Default
        Me.OPT_ExportWipeOut_0.Enabled = False
        Me.OPT_ExportWipeOut_0.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_ExportWipeOut_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OPT_ExportWipeOut.SetIndex(Me.OPT_ExportWipeOut_0, CType(0, Short))
        Me.OPT_ExportWipeOut_0.Location = New System.Drawing.Point(8, 15)
        Me.OPT_ExportWipeOut_0.Name = "OPT_ExportWipeOut_0"
        Me.OPT_ExportWipeOut_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OPT_ExportWipeOut_0.Size = New System.Drawing.Size(69, 17)
        Me.OPT_ExportWipeOut_0.TabIndex = 7
        Me.OPT_ExportWipeOut_0.Tag = ""
        Me.OPT_ExportWipeOut_0.Text = "WipeOut"
        Me.OPT_ExportWipeOut_0.UseVisualStyleBackColor = False
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(215, 15)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(66, 13)
        Me.Label10.TabIndex = 11
        Me.Label10.Text = "LayerName:"
        '
        'CMD_Export
        '
        Me.CMD_Export.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Export.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_Export.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_Export.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_Export.Location = New System.Drawing.Point(681, 153)
        Me.CMD_Export.Name = "CMD_Export"
        Me.CMD_Export.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_Export.Size = New System.Drawing.Size(113, 23)
        Me.CMD_Export.TabIndex = 5
        Me.CMD_Export.Text = "Export"
        Me.CMD_Export.UseVisualStyleBackColor = False
        '
        'TXT_ExportSymbolDirName
        '
        Me.TXT_ExportSymbolDirName.AcceptsReturn = True
        Me.TXT_ExportSymbolDirName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ExportSymbolDirName.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_ExportSymbolDirName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ExportSymbolDirName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_ExportSymbolDirName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_ExportSymbolDirName.Location = New System.Drawing.Point(143, 18)
        Me.TXT_ExportSymbolDirName.MaxLength = 0
        Me.TXT_ExportSymbolDirName.Name = "TXT_ExportSymbolDirName"
        Me.TXT_ExportSymbolDirName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_ExportSymbolDirName.Size = New System.Drawing.Size(651, 20)
        Me.TXT_ExportSymbolDirName.TabIndex = 4
        Me.TXT_ExportSymbolDirName.Tag = ""
        Me.TXT_ExportSymbolDirName.Text = My.MySettings.Default.FORM_DirToExport
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(218, 128)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(71, 25)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "UnitsOut:"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.SystemColors.Control
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Location = New System.Drawing.Point(3, 42)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(133, 13)
        Me.Label15.TabIndex = 18
        Me.Label15.Text = "BlockGroupFilter für Export"
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(3, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(101, 13)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "Directory für Export"
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._StatusBar_Panel1, Me._StatusBar_Panel2})
        Me.StatusBar.Location = New System.Drawing.Point(0, 548)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(797, 22)
        Me.StatusBar.TabIndex = 0
        '
        '_StatusBar_Panel1
        '
        Me._StatusBar_Panel1.AutoSize = False
        Me._StatusBar_Panel1.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me._StatusBar_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar_Panel1.Name = "_StatusBar_Panel1"
        Me._StatusBar_Panel1.Size = New System.Drawing.Size(778, 22)
        Me._StatusBar_Panel1.Spring = True
        Me._StatusBar_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_StatusBar_Panel2
        '
        Me._StatusBar_Panel2.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me._StatusBar_Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar_Panel2.Name = "_StatusBar_Panel2"
        Me._StatusBar_Panel2.Size = New System.Drawing.Size(4, 22)
        Me._StatusBar_Panel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 180)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(797, 3)
        Me.Panel2.TabIndex = 20
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.CHK_CreateDef_AsciiOut)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.CHK_CreateDef_ScaleToPlanScale)
        Me.Panel3.Controls.Add(Me.TXT_CreateDef_BlGroup)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.CMD_CreateDefFromBlock)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 183)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(797, 86)
        Me.Panel3.TabIndex = 21
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label4.Location = New System.Drawing.Point(0, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(795, 16)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Create new Item in Prototype-DWG from existing Block (PREVIEW)"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel4
        '
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 269)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(797, 3)
        Me.Panel4.TabIndex = 22
        '
        'Panel5
        '
        Me.Panel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel5.Controls.Add(Me.CMD_Export_Start)
        Me.Panel5.Controls.Add(Me.CHK_Insert_InsertInModelspace)
        Me.Panel5.Controls.Add(Me.CHK_Insert_IncludeSubDirs)
        Me.Panel5.Controls.Add(Me.TXT_Insert_ImportDir)
        Me.Panel5.Controls.Add(Me.Label6)
        Me.Panel5.Controls.Add(Me.CMD_Insert_Start)
        Me.Panel5.Controls.Add(Me.Label5)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 272)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(797, 83)
        Me.Panel5.TabIndex = 23
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(3, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(101, 13)
        Me.Label6.TabIndex = 32
        Me.Label6.Text = "Directory"
        '
        'CMD_Insert_Start
        '
        Me.CMD_Insert_Start.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Insert_Start.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_Insert_Start.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_Insert_Start.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_Insert_Start.Location = New System.Drawing.Point(681, 57)
        Me.CMD_Insert_Start.Name = "CMD_Insert_Start"
        Me.CMD_Insert_Start.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_Insert_Start.Size = New System.Drawing.Size(113, 23)
        Me.CMD_Insert_Start.TabIndex = 30
        Me.CMD_Insert_Start.Text = "Insert"
        Me.CMD_Insert_Start.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label5.Location = New System.Drawing.Point(0, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(795, 16)
        Me.Label5.TabIndex = 29
        Me.Label5.Text = "Insert blocks from a directory into the current DWG / export blocks from current " & _
            "DWG to directory"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel6
        '
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel6.Location = New System.Drawing.Point(0, 355)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(797, 3)
        Me.Panel6.TabIndex = 24
        '
        'Panel7
        '
        Me.Panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel7.Controls.Add(Me.Label13)
        Me.Panel7.Controls.Add(Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY)
        Me.Panel7.Controls.Add(Me.PROGBar)
        Me.Panel7.Controls.Add(Me.CHK_RunThroughFiles_ProcessStep04)
        Me.Panel7.Controls.Add(Me.CHK_RunThroughFiles_ProcessStep03)
        Me.Panel7.Controls.Add(Me.CMD_RunThroughFiles_START)
        Me.Panel7.Controls.Add(Me.Label12)
        Me.Panel7.Controls.Add(Me.CHK_RunThroughFiles_ProcessStep02)
        Me.Panel7.Controls.Add(Me.CHK_RunThroughFiles_Overwrite)
        Me.Panel7.Controls.Add(Me.Panel8)
        Me.Panel7.Controls.Add(Me.TXT_RunThroughFiles_DestDir)
        Me.Panel7.Controls.Add(Me.Label7)
        Me.Panel7.Controls.Add(Me.Label8)
        Me.Panel7.Controls.Add(Me.CHK_RunThroughFiles_ProcessStep01)
        Me.Panel7.Controls.Add(Me.TXT_RunThroughFiles_SourceDir)
        Me.Panel7.Controls.Add(Me.Label11)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel7.Location = New System.Drawing.Point(0, 358)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(797, 190)
        Me.Panel7.TabIndex = 25
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(370, 148)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(57, 13)
        Me.Label13.TabIndex = 36
        Me.Label13.Text = "InsPnt XY:"
        '
        'TXT_RunThroughFiles_ProcessStep04_InsPnt_XY
        '
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.AcceptsReturn = True
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Location = New System.Drawing.Point(433, 146)
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.MaxLength = 0
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Name = "TXT_RunThroughFiles_ProcessStep04_InsPnt_XY"
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Size = New System.Drawing.Size(84, 20)
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.TabIndex = 35
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Tag = ""
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text = "2000,0"
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PROGBar
        '
        Me.PROGBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PROGBar.Location = New System.Drawing.Point(3, 170)
        Me.PROGBar.Name = "PROGBar"
        Me.PROGBar.Size = New System.Drawing.Size(677, 14)
        Me.PROGBar.TabIndex = 32
        '
        'CHK_RunThroughFiles_ProcessStep04
        '
        Me.CHK_RunThroughFiles_ProcessStep04.Location = New System.Drawing.Point(123, 143)
        Me.CHK_RunThroughFiles_ProcessStep04.Name = "CHK_RunThroughFiles_ProcessStep04"
        Me.CHK_RunThroughFiles_ProcessStep04.Size = New System.Drawing.Size(241, 24)
        Me.CHK_RunThroughFiles_ProcessStep04.TabIndex = 34
        Me.CHK_RunThroughFiles_ProcessStep04.Text = "ProcessStep04 ... create PrototypeContent"
        Me.CHK_RunThroughFiles_ProcessStep04.UseVisualStyleBackColor = True
        '
        'CHK_RunThroughFiles_ProcessStep03
        '
        Me.CHK_RunThroughFiles_ProcessStep03.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_RunThroughFiles_ProcessStep03.Location = New System.Drawing.Point(123, 125)
        Me.CHK_RunThroughFiles_ProcessStep03.Name = "CHK_RunThroughFiles_ProcessStep03"
        Me.CHK_RunThroughFiles_ProcessStep03.Size = New System.Drawing.Size(500, 24)
        Me.CHK_RunThroughFiles_ProcessStep03.TabIndex = 33
        Me.CHK_RunThroughFiles_ProcessStep03.Text = "ProcessStep03 ... findAttributes"
        Me.CHK_RunThroughFiles_ProcessStep03.UseVisualStyleBackColor = True
        '
        'CMD_RunThroughFiles_START
        '
        Me.CMD_RunThroughFiles_START.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_RunThroughFiles_START.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_RunThroughFiles_START.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_RunThroughFiles_START.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_RunThroughFiles_START.Location = New System.Drawing.Point(681, 162)
        Me.CMD_RunThroughFiles_START.Name = "CMD_RunThroughFiles_START"
        Me.CMD_RunThroughFiles_START.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_RunThroughFiles_START.Size = New System.Drawing.Size(113, 23)
        Me.CMD_RunThroughFiles_START.TabIndex = 31
        Me.CMD_RunThroughFiles_START.Text = "Convert"
        Me.CMD_RunThroughFiles_START.UseVisualStyleBackColor = False
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label12.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label12.Location = New System.Drawing.Point(0, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(795, 16)
        Me.Label12.TabIndex = 30
        Me.Label12.Text = "Run individual process on multiple DWGs"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CHK_RunThroughFiles_ProcessStep02
        '
        Me.CHK_RunThroughFiles_ProcessStep02.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_RunThroughFiles_ProcessStep02.Location = New System.Drawing.Point(123, 107)
        Me.CHK_RunThroughFiles_ProcessStep02.Name = "CHK_RunThroughFiles_ProcessStep02"
        Me.CHK_RunThroughFiles_ProcessStep02.Size = New System.Drawing.Size(500, 24)
        Me.CHK_RunThroughFiles_ProcessStep02.TabIndex = 24
        Me.CHK_RunThroughFiles_ProcessStep02.Text = "ProcessStep02 ... set INSPNT to 0,0,0"
        Me.CHK_RunThroughFiles_ProcessStep02.UseVisualStyleBackColor = True
        '
        'CHK_RunThroughFiles_Overwrite
        '
        Me.CHK_RunThroughFiles_Overwrite.AutoSize = True
        Me.CHK_RunThroughFiles_Overwrite.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CHK_RunThroughFiles_Overwrite.Location = New System.Drawing.Point(4, 66)
        Me.CHK_RunThroughFiles_Overwrite.Name = "CHK_RunThroughFiles_Overwrite"
        Me.CHK_RunThroughFiles_Overwrite.Size = New System.Drawing.Size(133, 17)
        Me.CHK_RunThroughFiles_Overwrite.TabIndex = 23
        Me.CHK_RunThroughFiles_Overwrite.Text = "Overwrite existing files."
        Me.CHK_RunThroughFiles_Overwrite.UseVisualStyleBackColor = True
        '
        'Panel8
        '
        Me.Panel8.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel8.Controls.Add(Me.COMB_RunThroughFiles_DwgFormat)
        Me.Panel8.Location = New System.Drawing.Point(705, 40)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(89, 20)
        Me.Panel8.TabIndex = 22
        '
        'COMB_RunThroughFiles_DwgFormat
        '
        Me.COMB_RunThroughFiles_DwgFormat.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.COMB_RunThroughFiles_DwgFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_RunThroughFiles_DwgFormat.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_RunThroughFiles_DwgFormat.FormattingEnabled = True
        Me.COMB_RunThroughFiles_DwgFormat.IntegralHeight = False
        Me.COMB_RunThroughFiles_DwgFormat.Items.AddRange(New Object() {"DWG 2013", "DWG 2010", "DWG 2007"})
        Me.COMB_RunThroughFiles_DwgFormat.Location = New System.Drawing.Point(-1, -1)
        Me.COMB_RunThroughFiles_DwgFormat.Name = "COMB_RunThroughFiles_DwgFormat"
        Me.COMB_RunThroughFiles_DwgFormat.Size = New System.Drawing.Size(89, 21)
        Me.COMB_RunThroughFiles_DwgFormat.TabIndex = 8
        '
        'TXT_RunThroughFiles_DestDir
        '
        Me.TXT_RunThroughFiles_DestDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_RunThroughFiles_DestDir.Location = New System.Drawing.Point(143, 40)
        Me.TXT_RunThroughFiles_DestDir.Name = "TXT_RunThroughFiles_DestDir"
        Me.TXT_RunThroughFiles_DestDir.Size = New System.Drawing.Size(559, 20)
        Me.TXT_RunThroughFiles_DestDir.TabIndex = 21
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(4, 45)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(108, 13)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "Destination-Directory:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(4, 94)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(86, 13)
        Me.Label8.TabIndex = 19
        Me.Label8.Text = "Steps to pocess:"
        '
        'CHK_RunThroughFiles_ProcessStep01
        '
        Me.CHK_RunThroughFiles_ProcessStep01.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_RunThroughFiles_ProcessStep01.Location = New System.Drawing.Point(123, 89)
        Me.CHK_RunThroughFiles_ProcessStep01.Name = "CHK_RunThroughFiles_ProcessStep01"
        Me.CHK_RunThroughFiles_ProcessStep01.Size = New System.Drawing.Size(500, 24)
        Me.CHK_RunThroughFiles_ProcessStep01.TabIndex = 18
        Me.CHK_RunThroughFiles_ProcessStep01.Text = "ProcessStep01 ... Move Ents from INSPNT to 0,0,0"
        Me.CHK_RunThroughFiles_ProcessStep01.UseVisualStyleBackColor = True
        '
        'TXT_RunThroughFiles_SourceDir
        '
        Me.TXT_RunThroughFiles_SourceDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_RunThroughFiles_SourceDir.Location = New System.Drawing.Point(143, 19)
        Me.TXT_RunThroughFiles_SourceDir.Name = "TXT_RunThroughFiles_SourceDir"
        Me.TXT_RunThroughFiles_SourceDir.Size = New System.Drawing.Size(651, 20)
        Me.TXT_RunThroughFiles_SourceDir.TabIndex = 17
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(4, 25)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(89, 13)
        Me.Label11.TabIndex = 16
        Me.Label11.Text = "Source-Directory:"
        '
        'F_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(797, 570)
        Me.Controls.Add(Me.Panel7)
        Me.Controls.Add(Me.Panel6)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.StatusBar)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "F_Main"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "TORTERIO BlockPrototyping"
        Me.Picture1.ResumeLayout(False)
        Me.Picture1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        CType(Me.OPT_ExportWipeOut, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Public WithEvents CHK_Insert_InsertInModelspace As System.Windows.Forms.CheckBox
    Public WithEvents CHK_Insert_IncludeSubDirs As System.Windows.Forms.CheckBox
    Public WithEvents TXT_Insert_ImportDir As System.Windows.Forms.TextBox
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents CMD_Insert_Start As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Public WithEvents CMD_RunThroughFiles_START As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CHK_RunThroughFiles_ProcessStep02 As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_RunThroughFiles_Overwrite As System.Windows.Forms.CheckBox
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents COMB_RunThroughFiles_DwgFormat As System.Windows.Forms.ComboBox
    Friend WithEvents TXT_RunThroughFiles_DestDir As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CHK_RunThroughFiles_ProcessStep01 As System.Windows.Forms.CheckBox
    Friend WithEvents TXT_RunThroughFiles_SourceDir As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents PROGBar As System.Windows.Forms.ProgressBar
    Friend WithEvents CHK_RunThroughFiles_ProcessStep03 As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_RunThroughFiles_ProcessStep04 As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents TXT_RunThroughFiles_ProcessStep04_InsPnt_XY As System.Windows.Forms.TextBox
    Public WithEvents CMD_Export_Start As System.Windows.Forms.Button
    Public WithEvents CHK_FbxExport As System.Windows.Forms.CheckBox
#End Region
End Class
