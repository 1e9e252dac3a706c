''' <summary>
''' A Windows Forms window that lists messages in a list view and shows the long text of the
''' selected message in a text box. Rows have the columns key, date/time and text, plus a repeat
''' count when grouping is used. MessagesAddToList is the public entry point: it either appends a
''' row coloured by message type or, when grouping, raises the count of a row with identical text.
''' Column 2 is stretched to fill the remaining width on load, on resize and on column width
''' changes. Buttons reload messages through QuateVan or export them to an XML file the user picks.
''' </summary>
Public Class F_MessagesMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set while LSTResizeLastColumn changes column widths, so that the ColumnWidthChanging event
    ''' raised by its own change to column 2 does not start a second resize pass.
    ''' </summary>
    Dim pResizeActive As Boolean = False


    Private Sub F_Main_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        InitializeValues()
     End Sub

    Private Sub F_Main_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        myFinalize()
    End Sub

    ''' <summary>
    ''' Selecting the first row raises SelectedIndexChanged, so the detail text box is already
    ''' filled when the window opens.
    ''' </summary>
    Private Sub InitializeValues()
        InitializeValues_StatusBar()

        LSTResizeLastColumn(LST_Messages)

        If LST_Messages.Items IsNot Nothing Then
            If LST_Messages.Items.Count > 0 Then
                LST_Messages.Items(0).Selected = True
            End If
        End If
    End Sub

    Private Sub InitializeValues_StatusBar()
        Dim exeFile = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim versionArr = New Integer(2) {FileVersionInfo.GetVersionInfo(exeFile).FileMajorPart, FileVersionInfo.GetVersionInfo(exeFile).FileMinorPart, FileVersionInfo.GetVersionInfo(exeFile).FileBuildPart}
    End Sub

    Private Sub myFinalize()
        'On Error Resume Next

        'On Error GoTo 0

    End Sub

    Public Sub MessagesAddToList(ByRef Msg As QuateVan.TORTERIOMessage, GroupSameMessages As Boolean)
        'On Error Resume Next
        Dim itm As ListViewItem = Nothing

        ' Grouping matches on message text alone, not on key or type, so a repeat keeps the
        ' colour, key and date of the first row with that text.
        If GroupSameMessages Then
            itm = findItemWithSameMessage(Msg.Message)
        End If

        If itm IsNot Nothing Then
            addItemCounter(itm)
        Else
            ' The key goes into the first column because the selection handler uses it to look the
            ' full message up in QuateVan.MessageColl.
            itm = New ListViewItem(Msg.Key)
            If Msg.Type = QuateVan.MsgTypes.IsError_Critical Then
                itm.BackColor = Color.Red
            End If
            If Msg.Type = QuateVan.MsgTypes.IsError_Blue Then
                itm.BackColor = Color.LightBlue
            End If
            If Msg.Type = QuateVan.MsgTypes.IsError_NonCritical Then
                itm.BackColor = Color.Yellow
            End If
            '----- column datetime
            itm.SubItems.Add(Msg.DateTime)
            '----- column messageText
            itm.SubItems.Add(Msg.Message)
            ' Without grouping a row has three subitems, with grouping four; addItemCounter relies
            ' on this difference.
            If GroupSameMessages Then
                itm.SubItems.Add("1")
            End If
            LST_Messages.Items.Add(itm)
            itm = Nothing
        End If
        'On Error GoTo 0
    End Sub

    Private Function findItemWithSameMessage(NewMsgStr As String) As ListViewItem
        Dim itm As ListViewItem = Nothing
        For Each item As ListViewItem In LST_Messages.Items
            ' Every row added by MessagesAddToList has at least three subitems, so index 2 (the
            ' text column) exists.
            If item.SubItems(2).Text = NewMsgStr Then
                itm = item
                Exit For
            End If
        Next

        Return itm
    End Function

    ''' <summary>
    ''' A row with exactly three subitems has no count yet, but it already stands for one
    ''' occurrence, so the first repeat writes "2". Otherwise the stored count is parsed with CInt
    ''' and incremented, for example "2" becomes "3". The result is always True.
    ''' </summary>
    Private Function addItemCounter(ByRef Item As ListViewItem) As Boolean
        Dim functionReturnValue As Boolean

        functionReturnValue = True
        If Item.SubItems.Count = 3 Then
            Item.SubItems.Add("2")
        Else
            Dim itemcounter = CInt((Item.SubItems(3).Text))
            Item.SubItems(3).Text = (itemcounter + 1).ToString
        End If

        Return functionReturnValue
    End Function

    Private Sub LST_Messages_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles LST_Messages.SelectedIndexChanged
        'On Error Resume Next
        SuspendLayout()

        ' Cleared first, so the box stays empty when nothing is selected or the key is not found.
        TXT_MessageItem.Text = Nothing

        If LST_Messages.SelectedItems IsNot Nothing Then
            If LST_Messages.SelectedItems.Count > 0 Then
                Dim SelectedItemKey = LST_Messages.SelectedItems.Item(0).SubItems(0).Text

                Dim itm As QuateVan.TORTERIOMessage = CType(QuateVan.MessageColl.Item(SelectedItemKey), QuateVan.TORTERIOMessage)
                If itm IsNot Nothing Then
                    TXT_MessageItem.Text = itm.MessageLong
                End If
            End If
        End If

        ResumeLayout()
        'On Error GoTo 0
    End Sub

    ''' <summary>
    ''' A manual width change recomputes column 2 unless the change comes from LSTResizeLastColumn
    ''' itself.
    ''' </summary>
    Private Sub LST_Messages_ColumnWidthChanging(sender As System.Object, e As System.Windows.Forms.ColumnWidthChangingEventArgs) Handles LST_Messages.ColumnWidthChanging
        If pResizeActive = False Then
            LSTResizeLastColumn(LST_Messages)
        End If
    End Sub

    Private Sub LST_Messages_Resize(sender As System.Object, e As System.EventArgs) Handles LST_Messages.Resize
        LSTResizeLastColumn(LST_Messages)
    End Sub

    ''' <summary>
    ''' Sums the widths of all columns except index 2, then gives column 2 the rest of the list
    ''' width. It runs only when the parent is a visible form, no pass is already running and there
    ''' is at least one item, because the row height is read from the first item. The parent is cast
    ''' to Form, so a parent of another kind makes the cast throw.
    ''' </summary>
    Private Sub LSTResizeLastColumn(ByRef LstView As ListView)
        If LstView.Parent IsNot Nothing Then
            If CType(LstView.Parent, System.Windows.Forms.Form).Visible Then
                If pResizeActive = False Then
                    If LstView.Items.Count > 0 Then
                        pResizeActive = True

                        Dim ColCount = LstView.Columns.Count
                        Dim LastResizeCol As Integer = 0
                        Dim LastColWidth As Integer = 0
                        For t = 0 To (ColCount - 1)
                            If t <> 2 Then
                                LastResizeCol = LastResizeCol + LstView.Columns(t).Width
                            Else
                                LastColWidth = LstView.Columns(t).Width
                            End If
                        Next


                        If LstView IsNot Nothing Then
                            If LstView.Items(0) IsNot Nothing Then
                                Dim subitm As ListViewItem.ListViewSubItem = LstView.Items(0).SubItems(0)
                                ' An exception while measuring is swallowed, so the widths stay as
                                ' they were and the flag is still reset below.
                                Try
                                    Dim ItemHeigth As Integer = subitm.Bounds.Height
                                    ' One row is added for the header. If the rows need more
                                    ' height than the list has, a vertical scrollbar is assumed
                                    ' and 20 pixels are kept free, otherwise 1. Example: 10 items
                                    ' of height 17 need 187 pixels; with a list 150 high and 400
                                    ' wide and other columns totalling 200, column 2 becomes 180.
                                    Dim x = (LstView.Items.Count + 1)

                                    If (LstView.Height < (x * ItemHeigth)) Then
                                        If LastResizeCol + LastColWidth <> (LstView.Width - 20) Then
                                            LstView.Columns(2).Width = LstView.Width - LastResizeCol - 20
                                        End If
                                    Else
                                        If LastResizeCol + LastColWidth <> LstView.Width - 1 Then
                                            LstView.Columns(2).Width = LstView.Width - LastResizeCol - 1
                                        End If
                                    End If
                                Catch ex As Exception
                                    'nothing todo
                                End Try
                            End If
                        End If

                        pResizeActive = False
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub CMD_ShowAll_Click(sender As System.Object, e As System.EventArgs) Handles CMD_ShowAll.Click
        ' The list is emptied before QuateVan.MessagesShow gets this form, -1 and
        ' MsgTypes.unknown.
        LST_Messages.Items.Clear()
        QuateVan.MessagesShow(-1, QuateVan.MsgTypes.unknown, Me, False, False)
    End Sub

    ''' <summary>
    ''' The dialog starts in My.Settings.XmlExportDirectory, adds the .xml extension and asks before
    ''' overwriting. On OK the chosen path goes to QuateVan.exportMessages. Any exception is shown
    ''' in a message box with its text.
    ''' </summary>
    Private Sub CMD_Export_Click(sender As System.Object, e As System.EventArgs) Handles CMD_Export.Click
        Dim Meldungen = QuateVan.getMessages(QuateVan.MsgTypes.unknown)

        Dim fs As System.IO.FileStream = Nothing
        Try
            Dim openXML As New SaveFileDialog
            openXML.CheckFileExists = False
            openXML.AddExtension = True
            openXML.CheckPathExists = True
            openXML.CreatePrompt = False
            openXML.DefaultExt = "xml"
            openXML.Filter = "XML-files (*.xml)|*.xml"
            openXML.InitialDirectory = My.Settings.XmlExportDirectory
            openXML.OverwritePrompt = True
            Dim res = openXML.ShowDialog()
            If res = DialogResult.OK Then
                Dim fName As String = openXML.FileName
                QuateVan.exportMessages(openXML.FileName, CType(0, QuateVan.MsgTypes), True, True, False, -1)
            End If
        Catch ex As Exception
            MsgBox("Unbekannter Fehler bei Xml-Export" & ControlChars.NewLine & ex.Message)
        Finally
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try

    End Sub

End Class
