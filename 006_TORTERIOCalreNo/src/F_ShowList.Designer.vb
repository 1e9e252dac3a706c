<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_ShowList
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TXT_ListContent = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'TXT_ListContent
        '
        Me.TXT_ListContent.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ListContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ListContent.Location = New System.Drawing.Point(1, 1)
        Me.TXT_ListContent.Multiline = True
        Me.TXT_ListContent.Name = "TXT_ListContent"
        Me.TXT_ListContent.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TXT_ListContent.Size = New System.Drawing.Size(795, 503)
        Me.TXT_ListContent.TabIndex = 0
        '
        'F_ShowList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(797, 505)
        Me.Controls.Add(Me.TXT_ListContent)
        Me.Name = "F_ShowList"
        Me.Text = "F_ShowList"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TXT_ListContent As System.Windows.Forms.TextBox
End Class
