<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_MessagesMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.TXT_MessageItem = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TSMain = New System.Windows.Forms.ToolStrip()
        Me.CMD_ShowAll = New System.Windows.Forms.ToolStripButton()
        Me.CMD_Export = New System.Windows.Forms.ToolStripButton()
        Me.LST_Messages = New System.Windows.Forms.ListView()
        Me.ID = New System.Windows.Forms.ColumnHeader()
        Me.DateTime = New System.Windows.Forms.ColumnHeader()
        Me.MessageText = New System.Windows.Forms.ColumnHeader()
        Me.Counter = New System.Windows.Forms.ColumnHeader()
        Me.Panel1.SuspendLayout()
        Me.TSMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 254)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(710, 4)
        Me.Splitter1.TabIndex = 4
        Me.Splitter1.TabStop = False
        '
        'TXT_MessageItem
        '
        Me.TXT_MessageItem.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_MessageItem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TXT_MessageItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_MessageItem.Location = New System.Drawing.Point(0, 258)
        Me.TXT_MessageItem.Multiline = True
        Me.TXT_MessageItem.Name = "TXT_MessageItem"
        Me.TXT_MessageItem.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TXT_MessageItem.Size = New System.Drawing.Size(710, 144)
        Me.TXT_MessageItem.TabIndex = 5
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.TSMain)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 402)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(710, 24)
        Me.Panel1.TabIndex = 6
        '
        'TSMain
        '
        Me.TSMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TSMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMD_ShowAll, Me.CMD_Export})
        Me.TSMain.Location = New System.Drawing.Point(0, 0)
        Me.TSMain.Name = "TSMain"
        Me.TSMain.Size = New System.Drawing.Size(710, 24)
        Me.TSMain.TabIndex = 0
        '
        'CMD_ShowAll
        '
        Me.CMD_ShowAll.AutoSize = False
        Me.CMD_ShowAll.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.CMD_ShowAll.Checked = True
        Me.CMD_ShowAll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CMD_ShowAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ShowAll.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_ShowAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ShowAll.Name = "CMD_ShowAll"
        Me.CMD_ShowAll.Size = New System.Drawing.Size(60, 22)
        Me.CMD_ShowAll.Text = "Show All"
        Me.CMD_ShowAll.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.CMD_ShowAll.ToolTipText = "List all Messages"
        '
        'CMD_Export
        '
        Me.CMD_Export.AutoSize = False
        Me.CMD_Export.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.CMD_Export.Checked = True
        Me.CMD_Export.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CMD_Export.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_Export.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_Export.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_Export.Name = "CMD_Export"
        Me.CMD_Export.Size = New System.Drawing.Size(100, 22)
        Me.CMD_Export.Text = "Export Messages"
        Me.CMD_Export.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        '
        'LST_Messages
        '
        Me.LST_Messages.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.LST_Messages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LST_Messages.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ID, Me.DateTime, Me.MessageText, Me.Counter})
        Me.LST_Messages.Dock = System.Windows.Forms.DockStyle.Top
        Me.LST_Messages.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LST_Messages.FullRowSelect = True
        Me.LST_Messages.GridLines = True
        Me.LST_Messages.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.LST_Messages.HideSelection = False
        Me.LST_Messages.Location = New System.Drawing.Point(0, 0)
        Me.LST_Messages.MultiSelect = False
        Me.LST_Messages.Name = "LST_Messages"
        Me.LST_Messages.ShowGroups = False
        Me.LST_Messages.Size = New System.Drawing.Size(710, 254)
        Me.LST_Messages.TabIndex = 0
        Me.LST_Messages.UseCompatibleStateImageBehavior = False
        Me.LST_Messages.View = System.Windows.Forms.View.Details
        '
        'ID
        '
        Me.ID.Text = "ID"
        Me.ID.Width = 40
        '
        'DateTime
        '
        Me.DateTime.Text = "Date/Time"
        Me.DateTime.Width = 120
        '
        'MessageText
        '
        Me.MessageText.Text = "MessageText"
        Me.MessageText.Width = 510
        '
        'Counter
        '
        Me.Counter.Text = "C"
        Me.Counter.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Counter.Width = 43
        '
        'F_MessagesMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(710, 426)
        Me.Controls.Add(Me.TXT_MessageItem)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.LST_Messages)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "F_MessagesMain"
        Me.Text = "TORTERIO Messaging"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TSMain.ResumeLayout(False)
        Me.TSMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents TXT_MessageItem As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents LST_Messages As System.Windows.Forms.ListView
    Friend WithEvents DateTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents MessageText As System.Windows.Forms.ColumnHeader
    Friend WithEvents ID As System.Windows.Forms.ColumnHeader
    Friend WithEvents TSMain As System.Windows.Forms.ToolStrip
    Friend WithEvents CMD_ShowAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_Export As System.Windows.Forms.ToolStripButton
    Friend WithEvents Counter As System.Windows.Forms.ColumnHeader
End Class
