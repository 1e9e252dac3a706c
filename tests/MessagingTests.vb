Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The messaging module collects messages, F_MessagesMain shows and exports them.</summary>
Public Class MessagingTests

    <Fact>
    Public Sub MessagesShowColoursGroupsSelectsShowsAllAndExports()
        ' Messages live in one shared collection across tests, so the last ID is taken first, and
        ' the form and the export below start after it.
        Dim fromID = MessagesLastID()
        MessageAdd2("Kritisch", New InvalidOperationException("kaputt"), MsgTypes.IsError_Critical, False, Nothing)
        MessageAdd2("Warnung", Nothing, MsgTypes.Warning, False, Nothing)
        MessageAdd2("Hinweis", Nothing, MsgTypes.Hint, False, Nothing)
        MessageAdd2("Warnung", Nothing, MsgTypes.Warning, False, Nothing)

        ' With MsgTypes.unknown passed, the list holds all three kinds added here.
        Dim frm = MessagesShow(fromID, MsgTypes.unknown, Nothing, True, False)
        Try
            Dim lst = frm.LST_Messages
            ' Four messages give three rows because the two identical warnings share one row, most
            ' severe first.
            Assert.Equal(3, lst.Items.Count)
            Assert.Equal(Color.Red, lst.Items(0).BackColor)
            Assert.Equal(Color.Yellow, lst.Items(1).BackColor)
            Assert.Equal(Color.LightBlue, lst.Items(2).BackColor)
            ' Column 3 of the grouped warning row holds its count, 2.
            Assert.Equal("2", lst.Items(1).SubItems(3).Text)

            lst.Items(0).Selected = True
            ' DoEvents lets the selection event fill the detail box before it is read.
            Application.DoEvents()
            Assert.Contains("kaputt", frm.TXT_MessageItem.Text)

            frm.CMD_ShowAll.PerformClick()
            ' Show all drops the fromID start, so messages of earlier tests count too.
            Assert.Equal(MessageColl.Count, lst.Items.Count)
        Finally
            frm.Close()
        End Try

        Dim file = IO.Path.GetTempFileName()
        exportMessages(file, MsgTypes.unknown, True, True, False, fromID)
        Dim xml = XDocument.Load(file)
        ' The export is not grouped, so both warnings appear.
        Assert.Equal(4, xml.Root.Elements("Message").Count)
        Assert.Contains("kaputt", xml.Root.Elements("Message").First.Element("MessageLong").Value)
    End Sub

    <Fact>
    Public Sub ErrOccuredSeesOnlyErrorsAfterTheID()
        Dim id = MessagesLastID()
        MessageAdd2("nur ein Hinweis", Nothing, MsgTypes.Hint, False, Nothing)
        Assert.False(MessagesErrOccured(id))
        ' The error goes in last, so its ID is the newest overall.
        MessageAdd2("Fehler", Err, MsgTypes.Error, False, Nothing)
        Assert.True(MessagesErrOccured(id))
        Assert.Equal(MessagesLastID(MsgTypes.Error), MessagesLastID())
        Assert.True(MessagesLastID(MsgTypes.Hint) < MessagesLastID(MsgTypes.Error))
    End Sub

End Class
