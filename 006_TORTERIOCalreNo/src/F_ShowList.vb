''' <summary>
''' Exposes the list text box's content as a string property, and repaints the box at once when it
''' is set.
''' </summary>
Public Class F_ShowList
    Public Property TextContent As String
        Get
            Return Me.TXT_ListContent.Text
        End Get
        Set(value As String)
            Me.TXT_ListContent.Text = value
            Me.TXT_ListContent.Refresh()
        End Set
    End Property
End Class
