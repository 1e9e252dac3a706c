' Provides the tool window of the plugin: each button reads its options from the form and runs one
' job against the active drawing or a folder of DWG files. Field values are restored from
' My.Settings on load (ACAD_Init, then InitializeValues) and written back on close, while the
' batch run saves its own settings only after a successful pass. The insert and block-export jobs
' both use the folder in TXT_Insert_ImportDir: the export writes one DWG per block definition
' there, and the insert reads every DWG from there and stacks the results downward in model space.
' The pLastY and pDistY fields carry the stacking position between insertBlock calls.
Option Strict Off
Option Explicit On

Imports TORTERIO.SolnoRel
Imports TORTERIO.CalreNo.M_ACADCommon
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Partial Friend Class F_Main
	Inherits System.Windows.Forms.Form

    Private FORM_StartWidth As Integer
    Private FORM_StartHeight As Integer
    Private FORM_PrevX As Integer
    Private FORM_PrevY As Integer
    Private InsertDirNamePrev As String
    ''' <summary>
    ''' Running Y coordinate of the lower edge of the insert stack. It is only ever decreased and
    ''' never reset, so a second insert run continues below the first.
    ''' </summary>
    Private pLastY As Double = 0
    ''' <summary>
    ''' Vertical gap between stacked inserts and horizontal offset of each label left of X=0. Half
    ''' of it (5) is the label text height.
    ''' </summary>
    Private pDistY As Double = 10
	
    Private Sub CMD_CreateDefFromBlock_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMD_CreateDefFromBlock.Click

        TORTERIOAcConn.AcSetFocus()

        Dim BlGroup As String = Me.TXT_CreateDef_BlGroup.Text
        ' IIf returns Object, and Option Strict Off converts it to Short. Both Checked and
        ' Indeterminate give 1.
        Dim ScaleToPlanScale As Short = IIf(CHK_CreateDef_ScaleToPlanScale.CheckState = CheckState.Unchecked, 0, 1)
        Dim OutputToAscii As Short = IIf(CHK_CreateDef_AsciiOut.CheckState = CheckState.Unchecked, 0, 1)

        ' The focus call above hands input to AutoCAD before the command runs, and AppActivate
        ' below brings this window back afterwards by its caption.
        Application.CreateDefByBlock(BlGroup, ScaleToPlanScale, OutputToAscii, Nothing, Nothing)

        AppActivate(Me.Text)

    End Sub
	
    Private Sub CMD_Export_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMD_Export.Click
        Dim WipeOut As Integer
        Dim Dummy As Object

        If Len(Trim(TXT_ExportSymbolDirName.Text)) = 0 Then
            MsgBox("Exportverzeichnis nicht angegeben", MsgBoxStyle.OkOnly, My.Application.Info.ProductName & " - Hinweis")
            TXT_ExportSymbolDirName.Focus()
            Exit Sub
        End If

        ' The three radio buttons map to wipeout, hatch and none, in the same order as the
        ' FORM_OPT_Wipeout_* settings. If none is checked, WipeOut keeps its default of 0.
        If OPT_ExportWipeOut(0).Checked Then WipeOut = 0
        If OPT_ExportWipeOut(1).Checked Then WipeOut = 1
        If OPT_ExportWipeOut(2).Checked Then WipeOut = 2

        ' CheckState is stored as its enum number: 0 for unchecked, 1 for checked and 2 for
        ' indeterminate.
        Application.BlScaleMode = CHK_BlScaleMode.CheckState
        Application.OMVProperties = CHK_ELVONIAProperties.CheckState
        Application.FileUnitsStr = COMB_FileUnits.Text

        ' The return value of Main_ExportAll is not used. The group-to-subdir box is passed as a
        ' CheckState, while the sort, FBX and marked-only options are passed as Booleans.
        Dummy = Application.Main_ExportAll(TXT_ExportSymbolDirName.Text, Me.CHK_Export_BlGroupToSubdir.CheckState, WipeOut, Me.TXT_ExportWipeoutLayerName.Text, Me.TXT_ExportBlockGroupFilter.Text, CHK_BlSortEnts.CheckState = CheckState.Checked, CHK_FbxExport.Checked, Me.CHK_ExportMarkedBlocksOnly.CheckState = CheckState.Checked, Me.TXT_ExportMarkLayerName.Text)

    End Sub
	
    ''' <summary>
    ''' Copies the saved settings into the export and insert controls. It returns True on every
    ''' path, which InitializeValues checks. COMB_FileUnits.Text set here is replaced again by the
    ''' index lookup in InitializeValues.
    ''' </summary>
    Public Function ACAD_Init() As Boolean
        'Prepare Form, e.g. fil combobox, etc...

        'Set Variables from Setting File
        TXT_ExportSymbolDirName.Text = My.Settings.FORM_DirToExport
        TXT_ExportBlockGroupFilter.Text = My.Settings.FORM_BlockGroupFilter
        TXT_ExportMarkLayerName.Text = My.Settings.FORM_LayernameMark
        CHK_ExportMarkedBlocksOnly.Checked = My.Settings.FORM_CHK_MarkedBlocksOnly
        OPT_ExportWipeOut_0.Checked = My.Settings.FORM_OPT_Wipeout_Wipeout
        OPT_ExportWipeOut_1.Checked = My.Settings.FORM_OPT_Wipeout_Hatch
        OPT_ExportWipeOut_2.Checked = My.Settings.FORM_OPT_Wipeout_None
        TXT_ExportWipeoutLayerName.Text = My.Settings.FORM_WipeOutLayername
        CHK_BlScaleMode.Checked = My.Settings.FORM_BlScaleMode
        CHK_BlSortEnts.Checked = My.Settings.FORM_BlSortEnts
        CHK_Export_BlGroupToSubdir.Checked = My.Settings.FORM_BlGroupToSubdir
        CHK_ELVONIAProperties.Checked = My.Settings.FORM_ExportElvoniaProps
        COMB_FileUnits.Text = My.Settings.FORM_UnitsOut


        TXT_Insert_ImportDir.Text = My.Settings.FORM_Insert_ImportDir
        CHK_Insert_IncludeSubDirs.Checked = My.Settings.FORM_Insert_IncludeSubDirs
        CHK_Insert_InsertInModelspace.Checked = My.Settings.FORM_Insert_InsertInModelspace

        Return True

    End Function

    ''' <summary>
    ''' Shows the form first and then fills it, so InitializeValues writes into controls that
    ''' already exist.
    ''' </summary>
    Private Sub F_Main_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        FormVisible(True)
        InitializeValues()
    End Sub

    ''' <summary>
    ''' Saves every export and insert field on any kind of close. The batch-run fields are saved
    ''' only by a successful batch run.
    ''' </summary>
    Private Sub F_Main_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        My.Settings.FORM_DirToExport = TXT_ExportSymbolDirName.Text
        My.Settings.FORM_BlockGroupFilter = TXT_ExportBlockGroupFilter.Text
        My.Settings.FORM_LayernameMark = TXT_ExportMarkLayerName.Text
        My.Settings.FORM_CHK_MarkedBlocksOnly = CHK_ExportMarkedBlocksOnly.Checked
        My.Settings.FORM_OPT_Wipeout_Wipeout = OPT_ExportWipeOut_0.Checked
        My.Settings.FORM_OPT_Wipeout_Hatch = OPT_ExportWipeOut_1.Checked
        My.Settings.FORM_OPT_Wipeout_None = OPT_ExportWipeOut_2.Checked
        My.Settings.FORM_WipeOutLayername = TXT_ExportWipeoutLayerName.Text
        My.Settings.FORM_BlScaleMode = CHK_BlScaleMode.Checked
        My.Settings.FORM_BlSortEnts = CHK_BlSortEnts.Checked
        My.Settings.FORM_BlGroupToSubdir = CHK_Export_BlGroupToSubdir.Checked
        My.Settings.FORM_ExportElvoniaProps = CHK_ELVONIAProperties.Checked
        My.Settings.FORM_UnitsOut = COMB_FileUnits.Text

        My.Settings.FORM_Insert_ImportDir = TXT_Insert_ImportDir.Text
        My.Settings.FORM_Insert_IncludeSubDirs = CHK_Insert_IncludeSubDirs.Checked
        My.Settings.FORM_Insert_InsertInModelspace = CHK_Insert_InsertInModelspace.Checked


        My.Settings.Save()

        On Error Resume Next
        ' Cancel is written back with the value read on entry, so the close always goes ahead.
        eventArgs.Cancel = Cancel

    End Sub

	
	''' <summary>
	''' When the form hides, input focus goes back to AutoCAD. DoEvents then lets the show or hide
	''' take effect at once.
	''' </summary>
	Public Sub FormVisible(ByVal Visible_Renamed As Boolean)
		Me.Visible = Visible_Renamed
		If Me.Visible Then
            Me.BringToFront()
        Else
            TORTERIOAcConn.AcSetFocus()
        End If
		System.Windows.Forms.Application.DoEvents()
	End Sub

    Private Sub InitializeValues()
        ' Each version part is padded to two digits; for example, version 3.7.x.12 shows as "Title
        ' (03.07/12)". The build number is left out.
        Me.StatusBar.Items(0).Text = Me.Text & " (" & Format(My.Application.Info.Version.Major, "00") & "." & Format(My.Application.Info.Version.Minor, "00") & "/" & Format(My.Application.Info.Version.Revision, "00") & ")"
        Me.StatusBar.Items(1).Text = My.Application.Info.Copyright

        ' A False result closes the form right after it opens.
        If ACAD_Init() = False Then
            MsgBox("Unbekannter Fehler bei ACAD_Init", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            Me.Close()
        End If

        ' A saved folder is restored only if it still exists on disk, so a stale path leaves the
        ' text box at its designer value.
        If My.Computer.FileSystem.DirectoryExists(My.Settings.FORM_RunThroughFiles_Folder1) Then Me.TXT_RunThroughFiles_SourceDir.Text = My.Settings.FORM_RunThroughFiles_Folder1
        If My.Computer.FileSystem.DirectoryExists(My.Settings.FORM_RunThroughFiles_Folder2) Then Me.TXT_RunThroughFiles_DestDir.Text = My.Settings.FORM_RunThroughFiles_Folder2

        ' Index 0 is the fallback. A saved entry that matches no item in the list leaves the first
        ' item selected.
        Me.COMB_RunThroughFiles_DwgFormat.SelectedIndex = 0
        For i As Integer = 0 To Me.COMB_RunThroughFiles_DwgFormat.Items.Count - 1
            If Me.COMB_RunThroughFiles_DwgFormat.Items(i).ToString = My.Settings.FORM_RunThroughFiles_DwgSaveFormat Then
                Me.COMB_RunThroughFiles_DwgFormat.SelectedIndex = i
                Exit For
            End If
        Next

        Me.COMB_FileUnits.SelectedIndex = 0
        For i As Integer = 0 To Me.COMB_FileUnits.Items.Count - 1
            If Me.COMB_FileUnits.Items(i).ToString = My.Settings.FORM_UnitsOut Then
                Me.COMB_FileUnits.SelectedIndex = i
                Exit For
            End If
        Next

        Me.CHK_RunThroughFiles_Overwrite.Checked = My.Settings.FORM_RunThroughFiles_DwgOverwrite
        Me.CHK_RunThroughFiles_ProcessStep01.Checked = My.Settings.FORM_RunThroughFiles_ProcessCheck01
        Me.CHK_RunThroughFiles_ProcessStep02.Checked = My.Settings.FORM_RunThroughFiles_ProcessCheck02
        Me.CHK_RunThroughFiles_ProcessStep03.Checked = My.Settings.FORM_RunThroughFiles_ProcessCheck03
        Me.CHK_RunThroughFiles_ProcessStep04.Checked = My.Settings.FORM_RunThroughFiles_ProcessCheck04
        Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text = My.Settings.FORM_RunThroughFiles_InsPntXY

    End Sub

    ''' <summary>
    ''' Runs the batch conversion as a chain of checks: source folder, destination folder, then at
    ''' least one DWG found. Each check runs only if the one before it passed, and each failure
    ''' sends a message. The files are then processed one by one through M_RunThroughFiles. Settings
    ''' are saved only if no step failed and no exception occurred.
    ''' </summary>
    Private Sub CMD_RunThroughFiles_START_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_RunThroughFiles_START.Click

        Dim OK As Boolean = True

        Dim files As ReadOnlyCollection(Of String)
        Dim BlocksContained As Collection

        Try

            If OK = True Then

                OK = My.Computer.FileSystem.DirectoryExists(Me.TXT_RunThroughFiles_SourceDir.Text.Trim)
                If OK = False Then sendMsg("Source Folder does not exist, function cancelled!", True)

            End If

            If OK = True Then

                OK = My.Computer.FileSystem.DirectoryExists(Me.TXT_RunThroughFiles_DestDir.Text.Trim)
                If OK = False Then sendMsg("Destination Folder does not exist, function cancelled!", True)

            End If

            files = Nothing

            If OK = True Then

                ' Searches all subfolders of the source folder.
                files = My.Computer.FileSystem.GetFiles(Me.TXT_RunThroughFiles_SourceDir.Text.Trim, FileIO.SearchOption.SearchAllSubDirectories, "*.DWG", "*.dwg")
                OK = Not files Is Nothing AndAlso files.Count > 0

                If OK = False Then sendMsg("No DWG-Files found in Source Folder, function cancelled!", True)

            End If

            ' Always created, even when step 4 is off, so executeFile receives an empty collection
            ' rather than Nothing.
            BlocksContained = New Collection

            ' Step 4 first collects the distinct BLNAME attribute values of all
            ' TORTERIO_BLDEFRAHMEN references in model space of the drawing that is open now. This
            ' list is built once, before any file is processed.
            If OK = True AndAlso Me.CHK_RunThroughFiles_ProcessStep04.Checked = True Then

                Dim db As Database = Nothing
                Dim tr As Transaction = Nothing

                Try

                    db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
                    tr = db.TransactionManager.StartTransaction

                    ' Only read access is used, so the transaction is disposed without a commit
                    ' and nothing changes in the drawing.
                    Dim btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.SolnoRel.TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForRead)
                    Dim attribCollection As Autodesk.AutoCAD.DatabaseServices.AttributeCollection
                    Dim oID As ObjectId
                    Dim oBlRef As BlockReference
                    Dim BlName As String

                    For Each oID In btr
                        If oID.IsValid AndAlso oID.IsErased = False Then

                            ' Comparing the DXF class name first means that only block references
                            ' are opened.
                            If oID.ObjectClass.DxfName = "INSERT" Then

                                oBlRef = tr.GetObject(oID, OpenMode.ForRead)

                                If oBlRef.Name.ToUpper = "TORTERIO_BLDEFRAHMEN" Then

                                    attribCollection = oBlRef.AttributeCollection
                                    BlName = TORTERIO.SolnoRel.TORTERIOAcTools.BlockRefGetAttValue(tr, attribCollection, "BLNAME")

                                    ' The name is used as the Collection key, so a block that
                                    ' appears several times is kept once.
                                    If Not BlocksContained.Contains(BlName) Then BlocksContained.Add(BlName, BlName)

                                End If

                            End If

                        End If
                    Next

                Catch ex As System.Exception
                    ' Any error during the scan is swallowed. OK stays True and processing
                    ' continues with whatever names were collected up to that point.
                    Debug.Print("")
                Finally
                    If tr IsNot Nothing Then
                        tr.Dispose()
                        tr = Nothing
                    End If
                End Try

            End If

            If OK = True Then

                Dim CountSuccess As Integer = 0
                Dim CountFailed As Integer = 0

                ' The bar runs from 1 to the file count, and ProgBarVal sets it to 1, 2, … up to
                ' that count, so the last file fills it completely.
                Me.PROGBar.Maximum = files.Count
                Me.PROGBar.Minimum = 1

                ' The shared lists in M_RunThroughFiles are cleared before the loop and printed by
                ' outputLists after it, so each run reports only its own files.
                M_RunThroughFiles.resetLists()

                Dim ProgBarVal As Integer = 0
                For Each fileX As String In files
                    ProgBarVal += 1
                    PROGBar.Value = ProgBarVal
                    PROGBar.Refresh()
                    ' A False result from executeFile only counts the file as failed; the loop
                    ' carries on with the next file.
                    If M_RunThroughFiles.executeFile(fileX, Me, BlocksContained) Then
                        CountSuccess += 1
                    Else
                        CountFailed += 1
                    End If
                Next

                sendMsg("Files converted: " & CountSuccess.ToString & vbNewLine & "Files failed: " & CountFailed.ToString, True)

                M_RunThroughFiles.outputLists()

            End If

        Catch ex As System.Exception

            sendMsg("Error occured: " & ex.Message, True)
            ' Clearing OK here also stops the settings below from being saved.
            OK = False

        End Try

        If OK = True Then
            My.Settings.FORM_RunThroughFiles_ProcessCheck01 = Me.CHK_RunThroughFiles_ProcessStep01.Checked
            My.Settings.FORM_RunThroughFiles_ProcessCheck02 = Me.CHK_RunThroughFiles_ProcessStep02.Checked
            My.Settings.FORM_RunThroughFiles_ProcessCheck03 = Me.CHK_RunThroughFiles_ProcessStep03.Checked
            My.Settings.FORM_RunThroughFiles_ProcessCheck04 = Me.CHK_RunThroughFiles_ProcessStep04.Checked

            My.Settings.FORM_RunThroughFiles_Folder1 = Me.TXT_RunThroughFiles_SourceDir.Text
            My.Settings.FORM_RunThroughFiles_Folder2 = Me.TXT_RunThroughFiles_DestDir.Text

            My.Settings.FORM_RunThroughFiles_DwgSaveFormat = Me.COMB_RunThroughFiles_DwgFormat.Text
            My.Settings.FORM_RunThroughFiles_DwgOverwrite = Me.CHK_RunThroughFiles_Overwrite.Checked

            ' The insertion point text is saved trimmed, unlike the folder paths above.
            My.Settings.FORM_RunThroughFiles_InsPntXY = Me.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text.Trim

            My.Settings.Save()
        End If

    End Sub

    ''' <summary>
    ''' Inserts every DWG in the chosen folder, with subfolders if that box is ticked. The document
    ''' stays locked and a transaction stays open for the whole loop. An exception on any file stops
    ''' the remaining files and skips the commit.
    ''' </summary>
    Private Sub CMD_Insert_Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Insert_Start.Click

        Dim FolderName As String = Me.TXT_Insert_ImportDir.Text.Trim

        If My.Computer.FileSystem.DirectoryExists(FolderName) Then

            Dim dwgFiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(FolderName, IIf(Me.CHK_Insert_IncludeSubDirs.Checked, FileIO.SearchOption.SearchAllSubDirectories, FileIO.SearchOption.SearchTopLevelOnly), "*.dwg", "*.DWG")

            If dwgFiles IsNot Nothing AndAlso dwgFiles.Count > 0 Then

                Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim docTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                Try

                    doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    docLock = doc.LockDocument
                    docTrans = doc.Database.TransactionManager.StartTransaction()

                    For Each singleDwgFile As String In dwgFiles
                        ' insertBlock works through the COM interface, not through docTrans. The
                        ' transaction only brackets the loop.
                        insertBlock(singleDwgFile, Me.CHK_Insert_InsertInModelspace.Checked)
                    Next

                    docTrans.Commit()


                Catch ex As System.Exception

                    MsgBox("Unknown exception: '" & ex.Message & "'.")

                Finally
                    ' The transaction is disposed before the lock is released, the reverse of the
                    ' order in which they were taken.
                    If docTrans IsNot Nothing Then
                        docTrans.Dispose()
                        docTrans = Nothing
                    End If
                    If docLock IsNot Nothing Then
                        docLock.Dispose()
                        docLock = Nothing
                    End If
                End Try

            Else

                MsgBox("No files found in directory: '" & FolderName & "'.")

            End If

        Else

            MsgBox("Directory for inserting blocks does not exist: '" & FolderName & "'.")

        End If

    End Sub

    ''' <summary>
    ''' Inserts a file as a block at the origin with scale 1 and rotation 0, then fills its visible
    ''' attributes with their tag names. With InsertInModelspace set, the reference is moved below
    ''' the previous one and labelled. Otherwise the reference is deleted again, which keeps only
    ''' the block definition that the insert loaded from the file.
    ''' </summary>
    Private Sub insertBlock(ByVal FullFileName As String, ByVal InsertInModelspace As Boolean)

        If My.Computer.FileSystem.FileExists(FullFileName) Then

            Dim AcadDoc As Autodesk.AutoCAD.Interop.IAcadDocument = TORTERIOAcConn.AcadDocCOM

            Dim InsPnt(2) As Double
            Dim ret As Autodesk.AutoCAD.Interop.Common.AcadBlockReference
            Dim pMin(2) As Double

            ret = AcadDoc.ModelSpace.InsertBlock(InsPnt, FullFileName, 1, 1, 1, 0)

            fillAttRefs(ret)

            If InsertInModelspace Then

                Dim hiLoMin(2) As Double
                Dim hiLoMax(2) As Double

                ' Leaves a gap of pDistY above the new item.
                pLastY -= pDistY

                Try

                    Dim hiXo, hiYo As Object

                    ' The bounding box is taken while the reference is still at the origin, so its
                    ' Y values are offsets from the insertion point.
                    ret.GetBoundingBox(hiXo, hiYo)
                    hiLoMin = hiXo
                    hiLoMax = hiYo

                    Dim heightOneItem As Double = hiLoMax(1) - hiLoMin(1)

                    pMin(0) = 0
                    ' Moves the block so that its top edge lands on pLastY. For example, with
                    ' pLastY = -10 and a box from Y 0 to 8, the insertion point goes to -18.
                    pMin(1) = pLastY - hiLoMax(1)
                    pMin(2) = 0

                    ret.Move(InsPnt, pMin)

                    ' Continuing that example gives -10 - 8 + 0 = -18, the lower edge. The next
                    ' item then starts 10 units lower.
                    pLastY = pLastY - heightOneItem + hiLoMin(1)

                Catch ex As System.Exception

                    ' Without a bounding box, the insertion point itself is placed at pLastY, and
                    ' pLastY is not lowered by a height.
                    Debug.Print("")
                    pMin(0) = 0
                    pMin(1) = pLastY
                    pMin(2) = 0
                    ret.Move(InsPnt, pMin)

                End Try

                ' The label sits at the insertion point's Y, pDistY to the left of X=0.
                Dim simpleText() As Double = {-pDistY, pMin(1), 0}
                Dim textRes As String
                Dim atext As Autodesk.AutoCAD.Interop.Common.AcadText

                ' Shows the path relative to the import folder. For example, with folder C:\Sym
                ' and file C:\Sym\A\b.dwg, Mid gives "\A\b.dwg" and the loop strips this to
                ' "A\b.dwg".
                textRes = Mid(FullFileName, Me.TXT_Insert_ImportDir.Text.Trim.Length + 1)
                While textRes.StartsWith(IO.Path.DirectorySeparatorChar)
                    textRes = Mid(textRes, 2)
                End While

                atext = AcadDoc.ModelSpace.AddText(textRes, simpleText, pDistY / 2)

                ' With any alignment other than left, AutoCAD positions text by
                ' TextAlignmentPoint, so that point is set after the alignment. This makes the
                ' label end at the given point.
                atext.Alignment = Autodesk.AutoCAD.Interop.Common.AcAlignment.acAlignmentMiddleRight
                atext.TextAlignmentPoint = simpleText

            Else

                ret.Delete()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Only attributes that are neither Invisible nor hidden get their text replaced. A tag BLNAME,
    ''' for example, then displays "BLNAME", so the inserted symbol shows its field names.
    ''' </summary>
    Private Sub fillAttRefs(ByRef BlRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference)

        If BlRef.HasAttributes Then

            Dim attr As Object() = BlRef.GetAttributes()
            For Each obj As Autodesk.AutoCAD.Interop.Common.AcadAttributeReference In attr
                If obj.Invisible = False AndAlso obj.Visible = True Then
                    obj.TextString = obj.TagString
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes each named block definition of the active drawing to
    ''' "&lt;folder&gt;\&lt;name&gt;.dwg". It uses the same folder box as the insert job.
    ''' </summary>
    Private Sub CMD_Export_Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Export_Start.Click

        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim docTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim OK As Boolean = True

        Dim ExportDir As String = Me.TXT_Insert_ImportDir.Text.Trim
        If ExportDir = "" Then
            MsgBox("Directory to export to is not set. Function cancelled.")
            OK = False
        ElseIf My.Computer.FileSystem.DirectoryExists(ExportDir) = False Then
            MsgBox("Directory '" & ExportDir & "' does not exist. Function cancelled.")
            OK = False
        End If

        If OK Then

            Try

                doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                docLock = doc.LockDocument
                docTrans = doc.Database.TransactionManager.StartTransaction()

                ' The transaction is only read from and is disposed without a commit in the
                ' Finally block.
                Dim bt As BlockTable = docTrans.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)

                Dim blkRec As BlockTableRecord
                Dim blkID As ObjectId
                For Each blkID In bt

                    If blkID.IsValid AndAlso blkID.IsErased = False Then

                        blkRec = docTrans.GetObject(blkID, OpenMode.ForRead)

                        ' These checks leave only user blocks. Layout blocks such as model space,
                        ' external references and overlays are skipped as well.
                        If blkRec.IsAnonymous Then Continue For '--- ACAD internes Symbol
                        If blkRec.IsAProxy Then Continue For '--- fremdprodukt
                        If blkRec.IsErased Then Continue For
                        If blkRec.IsLayout Then Continue For
                        If blkRec.IsFromExternalReference Then Continue For
                        If blkRec.IsFromOverlayReference Then Continue For
                        If blkRec.Name.StartsWith("AC$") Then Continue For '--- Symbol mit intelligenten Komponenten (z.B. MVBLOCK)

                        Try

                            '--------------------------------------------------------------------
                            '--- generate objectidcollection with all ents of this block
                            Dim idc As ObjectIdCollection = New ObjectIdCollection()
                            For Each blkRefID As ObjectId In blkRec

                                If blkRefID.IsValid AndAlso blkRefID.IsErased = False Then
                                    ' Collects every valid entity of the definition. A block with
                                    ' no entities is skipped and produces no file.
                                    idc.Add(blkRefID)
                                End If

                            Next
                            If idc.Count <= 0 Then Continue For

                            '--------------------------------------------------------------------
                            '--- now save to file with wblock
                            Using db As Database = New Database(True, False)
                                db.Insunits = blkRec.Units

                                'idc is actually a collection of entity ids
                                doc.Database.Wblock(db, idc, blkRec.Origin, DuplicateRecordCloning.Ignore)
                                Dim FullFileName As String = My.Computer.FileSystem.CombinePath(ExportDir, blkRec.Name.Trim) & ".dwg"
                                ' An existing file of the same name is deleted first, so every
                                ' export overwrites earlier ones. A block name with characters
                                ' that are not allowed in file names fails here or in SaveAs and
                                ' is reported by the inner Catch.
                                If My.Computer.FileSystem.FileExists(FullFileName) Then My.Computer.FileSystem.DeleteFile(FullFileName)
                                db.SaveAs(FullFileName, DwgVersion.Current)
                            End Using

                        Catch ex As System.Exception

                            ' An error on one block is reported, and the loop continues with the
                            ' next block.
                            MsgBox("Unknown exception while exporting block '" & blkRec.Name & "' : '" & ex.Message & "'.")

                        End Try

                    End If

                Next

            Catch ex As System.Exception

                MsgBox("Unknown exception: '" & ex.Message & "'.")

            Finally
                If docTrans IsNot Nothing Then
                    docTrans.Dispose()
                    docTrans = Nothing
                End If
                If docLock IsNot Nothing Then
                    docLock.Dispose()
                    docLock = Nothing
                End If
            End Try

        End If

    End Sub

End Class
