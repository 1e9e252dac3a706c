Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows
Imports HostStandIn
Imports TORTERIO.SolnoRel
Imports TORTERIO.TORTERIOTools
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>Commands of the tests' own, run by the host, in which the library's calls are made.</summary>
Public Class LibraryHostTestCommands

    ''' <summary>Two picks in one command, through the library's selection helper.</summary>
    <CommandMethod("TT_PICKTWO")>
    Public Shared Sub PickTwo()
        ' Both picks run inside the one TT_PICKTWO command, so a selection watcher sees two
        ' selections within a single command; the test below expects them to be reported as one
        ' event.
        Dim ed = CoreApp.DocumentManager.MdiActiveDocument.Editor
        TORTERIOAcTools.getSelectionSet(ed, "", False, True, "Erstes Objekt:")
        TORTERIOAcTools.getSelectionSet(ed, "", False, True, "Zweites Objekt:")
    End Sub

    ''' <summary>Lengthens every line of model space and adds one more.</summary>
    <CommandMethod("TT_CHANGE")>
    Public Shared Sub Change()
        ' TT_CHANGE gives the database watcher one command with both kinds of change: existing
        ' lines modified and one entity appended.
        Dim db = CoreApp.DocumentManager.MdiActiveDocument.Database
        Using ta = db.TransactionManager.StartTransaction()
            ' The current space is opened for write because AppendEntity below needs a writable
            ' owner.
            Dim ms = CType(ta.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
            For Each id As ObjectId In ms
                ' TryCast gives Nothing for entities that are not lines, so they are skipped
                ' rather than failing the cast.
                Dim ln = TryCast(ta.GetObject(id, OpenMode.ForWrite), Line)
                ' Both lines of the test drawing, 2A and 2B, are changed here; the watcher is
                ' expected to report them together as one batch.
                If ln IsNot Nothing Then TORTERIOAcTools.LineSetLength(ln, 10)
            Next
            ' The new line is created after the loop, so it is not among the ids being enumerated,
            ' and the watcher counts it as appended rather than modified.
            Dim added As New Line(New Point3d(0, 9, 0), New Point3d(1, 9, 0))
            ms.AppendEntity(added)
            ' AddNewlyCreatedDBObject hands the new line to the transaction, so it is committed or
            ' rolled back together with the other changes.
            ta.AddNewlyCreatedDBObject(added, True)
            ' Without Commit, disposing the transaction would abort it, and no change would reach
            ' the drawing or its watcher.
            ta.Commit()
        End Using
    End Sub
End Class

''' <summary>Host glue, the event wrappers, the DWG thumbnail.</summary>
Public Class LibraryHostTests

    ''' <summary>
    ''' One line record with handle 2A, from 0,0,0 to 5,0,0, in the text format TestDrawing.Open
    ''' reads. Handles are hexadecimal, so 2A is found as New Handle(&amp;H2A).
    ''' </summary>
    Private Const TwoLines As String = "Line Handle=2A StartPoint=0,0,0 EndPoint=5,0,0"
    ''' <summary>
    ''' Handle 2B runs parallel to 2A, one unit above it; tests that need two selectable entities
    ''' pass both records.
    ''' </summary>
    Private Const SecondLine As String = "Line Handle=2B StartPoint=0,1,0 EndPoint=5,1,0"

    ''' <summary>
    ''' Returns the texts of every message logged after fromId. MsgTypes.unknown is passed as the
    ''' type, and the tests use it to see messages of any type, Warning and Exception among them.
    ''' </summary>
    Private Shared Function Messages(fromId As Long) As List(Of String)
        Return TORTERIOMessaging.getMessages(TORTERIOMessaging.MsgTypes.unknown, fromId).Select(Function(m) m.Message).ToList()
    End Function

    ''' <summary>
    ''' Taking this id before an action lets Messages skip whatever earlier tests logged.
    ''' </summary>
    Private Shared Function LastMessageId() As Long
        Return TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.unknown)
    End Function

    ''' <summary>
    ''' Captures what the host prints while action runs. Output is reset to Nothing in Finally, so a
    ''' failing action does not leave the writer attached for later tests.
    ''' </summary>
    Private Shared Function CommandLine(action As Action) As String
        Dim out As New IO.StringWriter()
        Host.Output = out
        Try
            action()
        Finally
            Host.Output = Nothing
        End Try
        Return out.ToString()
    End Function

    ' ---- host glue ----

    <Fact>
    Public Sub AMessageOnTheCommandLineAndACommandSentToTheHost()
        Dim doc = TestDrawing.Open("glue.dwg", TwoLines)
        ' AcConnect must succeed before AcadDocument_Current is read; the current document is
        ' expected to be the one just opened.
        Assert.True(TORTERIOAcConn.AcConnect())
        Assert.Same(doc, TORTERIOAcConn.AcadDocument_Current)
        ' Only the messages logged by the sends below come after this id.
        Dim fromId = LastMessageId()
        Dim target = IO.Path.Combine(TestDrawing.NewFolder(), "copy.dwg")
        Dim printed = CommandLine(
            Sub()
                TORTERIOAcConn.AcSendMessage("Hallo Welt")
                ' With these flags the padded text is printed trimmed, as "abc" after an empty
                ' line, which the expectation below shows.
                TORTERIOAcConn.AcSendMessage("  abc  ", True, False, True, False)
                ' The trailing space ends the file-name argument the way Enter would, so SAVEAS
                ' writes the copy to target.
                TORTERIOAcConn.AcSendCommand("_.SAVEAS " & target & " ")
                ' The prompt is sent last, so the printed text ends with "Command: ".
                TORTERIOAcConn.AcSendCommandPrompt()
            End Sub)
        Assert.Contains("Hallo Welt" & vbLf & vbLf & "abc" & vbLf & "Command: _.SAVEAS", printed)
        Assert.EndsWith(vbLf & "Command: ", printed)
        Assert.Contains("MsgToAcad: Hallo Welt", Messages(fromId))
        Assert.True(IO.File.Exists(target))
        Assert.Contains(IO.File.ReadAllLines(target), Function(l) l.StartsWith("Line Handle=2A"))
        ' After SAVEAS the document's file name follows the new path.
        Assert.Equal(target, TORTERIOAcTools.getAcadDocFileName(doc))
    End Sub

    <Fact>
    Public Sub TheHostsVersionProfileCurrentObjectsAndExpertMode()
        Dim doc = TestDrawing.Open("version.dwg", TwoLines)
        ' Disconnecting first shows that reading AcadDocCOLL initializes the connection again by
        ' itself.
        TORTERIOAcConn.AcDisConnect()
        Assert.False(TORTERIOAcConn.IsInitialized)
        Assert.Same(CoreApp.DocumentManager, TORTERIOAcConn.AcadDocCOLL)
        Assert.True(TORTERIOAcConn.IsInitialized)
        Assert.Same(doc.Editor, TORTERIOAcConn.AcadDocEditor_Current)
        Assert.Same(doc.Database, TORTERIOAcConn.AcadDocDatabase_Current)
        ' The COM document of the current drawing. getAcadDocCOM gives the same object when passed
        ' the document, and Nothing when passed Nothing.
        Assert.Same(doc.GetAcadDocument(), TORTERIOAcConn.AcadDocCOM)
        Assert.Same(doc.GetAcadDocument(), AcadVersionSpecific.getAcadDocCOM(doc, True))
        Assert.Null(AcadVersionSpecific.getAcadDocCOM(Nothing, True))

        ' Release "24.0" split three ways: the number 24.0, the main part "24" and the minor part
        ' "0".
        Assert.Equal("24.0", TORTERIOAcTools.getAcadVersion())
        Assert.Equal(24.0, TORTERIOAcConn.AcadApp_VersionDouble)
        Assert.Equal("24", TORTERIOAcConn.AcadApp_VersionMain)
        Assert.Equal("0", TORTERIOAcConn.AcadApp_VersionMinor)
        ' The caption without the drawing's name in brackets.
        Assert.StartsWith("Host stand-in", TORTERIOAcConn.AcadApp_ProductName)
        Assert.DoesNotContain("version.dwg", TORTERIOAcConn.AcadApp_ProductName)
        Assert.Equal("Default", TORTERIOAcConn.AcadProfileName())

        ' EXPERT is only ever raised.
        CoreApp.SetSystemVariable("EXPERT", 0)
        ' Starting from 0, asking for 2 raises EXPERT to 2. Asking for 1 afterwards leaves it at
        ' 2.
        TORTERIOAcConn.AcSetExpertMode(doc, 2)
        Assert.Equal(2, CInt(CoreApp.GetSystemVariable("EXPERT")))
        TORTERIOAcConn.AcSetExpertMode(doc, 1)
        Assert.Equal(2, CInt(CoreApp.GetSystemVariable("EXPERT")))
        ' EXPERT is put back to 0 so that later tests running in the same host start from the same
        ' value.
        CoreApp.SetSystemVariable("EXPERT", 0)

        ' A command sent for synchronous running goes through the host's native acedCmd, which cannot run
        ' here (the missing library is no host exception, so the caller gets it): CMDDIA is set back.
        Assert.Throws(Of DllNotFoundException)(Sub() TORTERIOAcConn.AcSendCommandSync("_.ERASE" & vbCr & "2A" & vbCr & vbCr))
        Assert.Equal(1, CInt(CoreApp.GetSystemVariable("CMDDIA")))
        Assert.False(TestDrawing.Obj(Of Line)(doc.Database, "2A").IsErased)
    End Sub

    <Fact>
    Public Sub DocumentsAreOpenedAndClosedAndMissingFilesReported()
        Dim first = TestDrawing.Open("first.dwg", TwoLines)
        Dim secondFile = IO.Path.Combine(TestDrawing.NewFolder(), "second.dwg")
        ' second.dwg is written straight to disk in the record format without being opened, so
        ' openAcadDocument has to read it from the file.
        IO.File.WriteAllLines(secondFile, {SecondLine})
        Dim docs = TORTERIOAcConn.AcadDocCOLL

        ' The newly opened drawing becomes the active document.
        Dim second = AcadVersionSpecific.openAcadDocument(docs, secondFile, True)
        Assert.Same(second, docs.MdiActiveDocument)
        Using ta = second.Database.TransactionManager.StartTransaction()
            ' Handle &H2B finds SecondLine's line. Its end moves from 5,1,0 to 7,1,0, so the file
            ' can show whether the change was saved when the drawing closed.
            CType(ta.GetObject(second.Database.GetObjectId(False, New Handle(&H2B), 0), OpenMode.ForWrite), Line).EndPoint = New Point3d(7, 1, 0)
            ta.Commit()
        End Using
        ' With these arguments the close saves the change, disposes the document and makes the
        ' first drawing active again.
        Assert.True(AcadVersionSpecific.closeAcadDocument(docs, second, False, True))
        Assert.True(second.IsDisposed)
        Assert.Same(first, docs.MdiActiveDocument)
        Assert.Contains(IO.File.ReadAllLines(secondFile), Function(l) l.Contains("EndPoint=7,1,0"))

        ' The two failures below are reported through logged messages and return values, not
        ' through exceptions.
        Dim fromId = LastMessageId()
        ' A path that does not exist gives Nothing and logs a Warning that starts with "Document
        ' does not exist".
        Assert.Null(AcadVersionSpecific.openAcadDocument(docs, secondFile & ".missing", False))
        ' Closing Nothing returns False and logs one message of type Exception.
        Assert.False(AcadVersionSpecific.closeAcadDocument(docs, Nothing, True, True))
        Dim msgs = TORTERIOMessaging.getMessages(TORTERIOMessaging.MsgTypes.unknown, fromId)
        ' Single also shows that each failure is logged exactly once.
        Assert.Equal(TORTERIOMessaging.MsgTypes.Warning, msgs.Single(Function(m) m.Message.StartsWith("Document does not exist")).Type)
        Assert.Equal(TORTERIOMessaging.MsgTypes.Exception, msgs.Single(Function(m) m.Message = "Document-closing failed.").Type)
    End Sub

    <Fact>
    Public Sub APaletteSetIsUndockedOntoTheMainWindowAndUnrolled()
        TestDrawing.Open("palette.dwg")
        Dim main = CoreApp.MainWindow
        Dim screen = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        ' The main window is expected to cover the primary screen, in both position and size.
        Assert.Equal(screen.Location, AcadVersionSpecific.getAppWindowLocation(main))
        Assert.Equal(screen.Size, AcadVersionSpecific.getAppWindowSize(main))

        ' Each property set here is one the undock changes: the palette starts off-screen at
        ' -5000, minimized, and rolled up with auto roll-up on.
        Dim pal As New PaletteSet("Werkzeuge") With {
            .Size = New System.Drawing.Size(100, 400), .WindowState = Window.State.Minimized,
            .AutoRollUp = True, .RolledUp = True, .DeviceIndependentLocation = New System.Windows.Point(-5000, -5000)}
        TORTERIOAcConn.PaletteSetUnDock(pal)
        Assert.Equal(DockSides.None, pal.Dock)
        ' The palette is moved to the top-left corner of the main window, which is the screen's
        ' origin here.
        Assert.Equal(New System.Windows.Point(screen.X, screen.Y), pal.DeviceIndependentLocation)
        Assert.Equal(Window.State.Normal, pal.WindowState)
        ' After the undock, Size equals PaletteSize.
        Assert.Equal(pal.PaletteSize, pal.Size)
        Assert.True(pal.Visible)
        Assert.False(pal.RolledUp)
        Assert.False(pal.AutoRollUp)
    End Sub

    ' ---- event wrappers ----

    <Fact>
    Public Sub SelectionChangedIsRaisedOnceAfterTwoObjectsAreSelected()
        Dim doc = TestDrawing.Open("select.dwg", TwoLines, SecondLine)
        ' Loading the test assembly registers TT_PICKTWO and TT_CHANGE as host commands.
        Host.LoadPlugin(GetType(LibraryHostTestCommands).Assembly)
        ' SharedInit starts the shared selection watcher for doc. SharedExit in Finally stops it,
        ' so its handler does not linger into other tests.
        Dim watcher = TORTERIOAcDocED.SharedInit(doc)
        Dim raised = 0
        AddHandler watcher.SelectionChanged, Sub() raised += 1
        Try
            ' One handle is queued for each pick of TT_PICKTWO. The queue being empty afterwards
            ' proves that both picks consumed their input.
            Host.Input.Enqueue("2A", "2B")
            Host.Execute("TT_PICKTWO")
            Assert.Equal(0, Host.Input.Count)
            ' Two selections inside one command produce one event.
            Assert.Equal(1, raised)
        Finally
            TORTERIOAcDocED.SharedExit()
        End Try
    End Sub

    <Fact>
    Public Sub SelectionsOutsideACommandRaiseAtOnceAndAFinishedOrDisabledWatcherIsSilent()
        Dim doc = TestDrawing.Open("select2.dwg", TwoLines, SecondLine)
        Host.LoadPlugin(GetType(LibraryHostTestCommands).Assembly)
        Dim first = TORTERIOAcDocED.SharedInit(doc)
        Dim raisedFirst = 0
        AddHandler first.SelectionChanged, Sub() raisedFirst += 1
        ' With no command running the editor is at rest: each selection is reported at once.
        TORTERIOAcTools.getSelectionSet(doc.Editor, "", False, False, "")
        Assert.Equal(1, raisedFirst)

        ' While events are off, the two picks inside TT_PICKTWO are not held back for later
        ' either: running LIST after events are enabled again raises nothing.
        first.EnableEvents = False
        Host.Input.Enqueue("2A", "2B")
        Host.Execute("TT_PICKTWO")
        first.EnableEvents = True
        Host.Execute("LIST")
        Assert.Equal(1, raisedFirst)

        ' A new watcher finishes the old one.
        Dim second = TORTERIOAcDocED.SharedInit(doc)
        Dim raisedSecond = 0
        AddHandler second.SelectionChanged, Sub() raisedSecond += 1
        ' RunningInstance points at the newest watcher. From here on the first watcher gets no
        ' selections, as its count staying at 1 shows.
        Assert.Same(second, TORTERIOAcDocED.RunningInstance)
        TORTERIOAcTools.getSelectionSet(doc.Editor, "", False, False, "")
        Assert.Equal(1, raisedFirst)
        Assert.Equal(1, raisedSecond)

        ' SharedExit returns True when it stopped a running watcher, and it clears
        ' RunningInstance.
        Assert.True(TORTERIOAcDocED.SharedExit())
        Assert.Null(TORTERIOAcDocED.RunningInstance)
        TORTERIOAcTools.getSelectionSet(doc.Editor, "", False, False, "")
        Assert.Equal(1, raisedSecond)
        ' No watcher is started without a document.
        Assert.Null(TORTERIOAcDocED.SharedInit(Nothing))
    End Sub

    <Fact>
    Public Sub DatabaseWatcherReportsModifiedObjectsOncePerCommandAppendedEntitiesAndSystemVariables()
        Dim doc = TestDrawing.Open("dbevents.dwg", TwoLines, SecondLine)
        Host.LoadPlugin(GetType(LibraryHostTestCommands).Assembly)
        ' The watcher's three events pass their arguments ByRef, so the handlers declare ByRef
        ' parameters.
        Dim watcher = TORTERIOAcDocDB.SharedInit(doc)
        Dim batches As New List(Of List(Of ObjectId))
        Dim appended As New List(Of DBObject)
        Dim variables As New List(Of String)
        ' Each ObjectModified call delivers a collection of ids. Copying it into a list keeps the
        ' batch after the event has returned.
        AddHandler watcher.ObjectModified, Sub(ByRef ids As ICollection) batches.Add(ids.Cast(Of ObjectId).ToList())
        AddHandler watcher.ObjectAppended, Sub(ByRef o As DBObject) appended.Add(o)
        AddHandler watcher.SysVarChanged, Sub(ByRef name As String) variables.Add(name)
        Try
            ' TT_CHANGE lengthens 2A and 2B and appends one line. The expected result is a single
            ' batch holding both handles and one appended Line.
            Host.Execute("TT_CHANGE")
            Dim batch = Assert.Single(batches)
            Assert.Contains(New Handle(&H2A), batch.Select(Function(i) i.Handle))
            Assert.Contains(New Handle(&H2B), batch.Select(Function(i) i.Handle))
            Assert.IsType(Of Line)(Assert.Single(appended))

            ' Each SetSystemVariable raises SysVarChanged once with the variable's name, so two
            ' sets give two entries.
            CoreApp.SetSystemVariable("OSMODE", 4)
            CoreApp.SetSystemVariable("OSMODE", 0)
            Assert.Equal({"OSMODE", "OSMODE"}, variables)

            ' With events disabled, the changes of a whole command are dropped: no new batch and
            ' no new appended entity.
            watcher.EnableEvents = False
            Host.Execute("TT_CHANGE")
            Assert.Single(batches)
            Assert.Single(appended)
            watcher.EnableEvents = True
        Finally
            TORTERIOAcDocDB.SharedExit()
        End Try
        Assert.Null(TORTERIOAcDocDB.RunningInstance)
        ' After the exit no event of the drawing or the application reaches the listener.
        Host.Execute("TT_CHANGE")
        CoreApp.SetSystemVariable("INSBASE", New Point3d(1, 0, 0))
        CoreApp.SetSystemVariable("OSMODE", 0)
        Assert.Single(appended)
        Assert.Equal(2, variables.Count)
    End Sub

    ' ---- DWG thumbnail ----

    <Fact>
    Public Sub TheThumbnailIsFollowedUpToTheHostsPreviewDrawing()
        Dim doc = TestDrawing.Open("thumb.dwg", TwoLines)
        Using f As New System.Windows.Forms.Form()
            ' Reading Handle makes the form create its window, which gives getThumbNail a real
            ' window handle to draw into.
            Dim handle = f.Handle
            ' A file name that does not exist gives Nothing.
            Assert.Null(TORTERIOAcadDwgThumbNail.getThumbNail(doc.Name & ".missing", handle))
            ' The file exists; the preview is drawn by the host's native acdbDisplayPreviewFromDwg into the
            ' window, which cannot run here: the call ends in its error branch with no image.
            Assert.Null(TORTERIOAcadDwgThumbNail.getThumbNail(doc.Name, handle))
        End Using
    End Sub

End Class
