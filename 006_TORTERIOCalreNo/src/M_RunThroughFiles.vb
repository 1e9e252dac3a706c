Imports Autodesk.AutoCAD

Module M_RunThroughFiles
    ''' <summary>
    ''' Wraps one attribute definition found while processing a drawing. Tag, prompt, text and
    ''' visibility are copied when the object is built, and the source file path is stored as the
    ''' block name. Sorting and moving act on the live database object.
    ''' </summary>
    Friend Class myAttDef
        Implements System.IComparable(Of myAttDef)

        ''' <summary>
        ''' Live database object. setPos and CompareTo read and write through it, so it must only be
        ''' used while the transaction that opened it is still active.
        ''' </summary>
        Friend pAttDef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = Nothing
        Friend pBlockName As String = ""
        Friend pAttTag As String = ""
        Friend pAttPrompt As String = ""
        Friend pAttText As String = ""
        Friend pAttInvisible As Boolean = False

        ''' <summary>
        ''' The string fields are a snapshot taken here and do not follow later edits to AttDef. For
        ''' this reason executeFile builds a fresh instance for pList_AttDefsAll only after it has
        ''' rewritten the prompt.
        ''' </summary>
        Public Sub New(ByVal BlockName As String, ByRef AttDef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition)
            pBlockName = BlockName
            pAttDef = AttDef
            pAttTag = AttDef.Tag
            pAttPrompt = AttDef.Prompt
            pAttText = AttDef.TextString
            pAttInvisible = AttDef.Invisible
        End Sub

        ''' <summary>
        ''' Joins the upper-cased tag, prompt and text with "///" and leaves out the file. Matching
        ''' definitions from different drawings therefore share one key. For example, tag "Bez",
        ''' prompt "x" and empty text give "BEZ///X///".
        ''' </summary>
        Public Function getKey1() As String
            Return pAttTag.ToUpper & "///" &
                   pAttPrompt.ToUpper & "///" &
                   pAttText.ToUpper
        End Function
        ''' <summary>
        ''' Same as getKey1 but prefixed with the file path in its original case. The same
        ''' definition in two drawings gives two entries, while repeats inside one drawing collapse
        ''' into one.
        ''' </summary>
        Public Function getKey2() As String
            Return pBlockName & "///" &
                   pAttTag.ToUpper & "///" &
                   pAttPrompt.ToUpper & "///" &
                   pAttText.ToUpper
        End Function
        ''' <summary>
        ''' Opens the definition for write when needed, then hands the move to
        ''' TORTERIOAcTools.setPositionPoint. It only works while the opening transaction is still
        ''' running.
        ''' </summary>
        Public Sub setPos(ByVal newPos As Autodesk.AutoCAD.Geometry.Point3d)
            If Not pAttDef.IsWriteEnabled = True Then pAttDef.UpgradeOpen()
            TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(pAttDef, newPos)
        End Sub
        ''' <summary>
        ''' Orders by the current Y of the live insertion position, so List.Sort arranges
        ''' definitions from bottom to top. Equal Y values compare as 0, which leaves their relative
        ''' order unspecified.
        ''' </summary>
        Public Function CompareTo(other As myAttDef) As Integer Implements IComparable(Of myAttDef).CompareTo
            Return pAttDef.Position.Y.CompareTo(other.pAttDef.Position.Y)
        End Function
    End Class

    ''' <summary>
    ''' The report lists below collect entries from every drawing handled between resetLists and
    ''' outputLists. Keys that are already present are skipped through ContainsKey, and output comes
    ''' out in key order. This list is keyed by getKey1.
    ''' </summary>
    Private pList_AttDefsAll As System.Collections.Generic.SortedList(Of String, myAttDef) = Nothing
    ''' <summary>
    ''' Visible attribute definitions lower than 0.0375 that match none of the fixed layout cases.
    ''' Keyed by getKey2.
    ''' </summary>
    Private pList_AttDefsErr01 As System.Collections.Generic.SortedList(Of String, myAttDef) = Nothing
    ''' <summary>
    ''' Attribute definitions whose prompt has no "||" and whose tag is not in the known tag list.
    ''' Keyed by getKey2.
    ''' </summary>
    Private pList_AttDefsErr02 As System.Collections.Generic.SortedList(Of String, myAttDef) = Nothing

    ''' <summary>
    ''' Entities with an explicit linetype outside the rename list. The key is file plus linetype,
    ''' so each linetype is reported once per drawing.
    ''' </summary>
    Private pList_LineTypeErr01 As System.Collections.Generic.SortedList(Of String, myEnt) = Nothing
    ''' <summary>
    ''' Snapshot of an entity's linetype name together with the file path it came from.
    ''' </summary>
    Friend Class myEnt
        Friend pEnt As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
        Friend pEntLineTypeName As String = ""
        Friend pBlockName As String = ""
        Public Sub New(ByVal BlockName As String, ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity)
            pBlockName = BlockName
            pEnt = Ent
            pEntLineTypeName = Ent.Linetype
        End Sub
        ''' <summary>
        ''' The key combines file and linetype, for example "C:\a\b.dwg///DASHED". Many entities
        ''' with the same linetype in one drawing therefore share a single entry.
        ''' </summary>
        Public Function getKey1() As String
            Return pBlockName & "///" &
                   pEntLineTypeName
        End Function
    End Class

    ''' <summary>
    ''' Must run before any executeFile call. executeFile calls ContainsKey and Add on these lists
    ''' with no Nothing check, so a list that was never created raises an error inside step 3, and
    ''' that drawing is then reported as a Process03 failure.
    ''' </summary>
    Friend Sub resetLists()
        If Not (pList_AttDefsAll Is Nothing) Then
            pList_AttDefsAll.Clear()
            pList_AttDefsAll = Nothing
        End If
        pList_AttDefsAll = New System.Collections.Generic.SortedList(Of String, myAttDef)

        If Not (pList_AttDefsErr01 Is Nothing) Then
            pList_AttDefsErr01.Clear()
            pList_AttDefsErr01 = Nothing
        End If
        pList_AttDefsErr01 = New System.Collections.Generic.SortedList(Of String, myAttDef)

        If Not (pList_AttDefsErr02 Is Nothing) Then
            pList_AttDefsErr02.Clear()
            pList_AttDefsErr02 = Nothing
        End If
        pList_AttDefsErr02 = New System.Collections.Generic.SortedList(Of String, myAttDef)

        If Not (pList_LineTypeErr01 Is Nothing) Then
            pList_LineTypeErr01.Clear()
            pList_LineTypeErr01 = Nothing
        End If
        pList_LineTypeErr01 = New System.Collections.Generic.SortedList(Of String, myEnt)
    End Sub
    ''' <summary>
    ''' Opens five modeless F_ShowList windows, one per report, each filled from the lists as they
    ''' are now. Because the windows are modeless, several can stay open side by side while the host
    ''' continues.
    ''' </summary>
    Friend Sub outputLists()

        Dim frmAttDefsAll As New F_ShowList
        showAttDefsAll(frmAttDefsAll)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(frmAttDefsAll)
        Dim frmBlockAttDefsAll As New F_ShowList
        showBlockAttDefsAll(frmBlockAttDefsAll)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(frmBlockAttDefsAll)

        Dim frmBlockAttDefsErr01 As New F_ShowList
        showBlockAttDefsErr01(frmBlockAttDefsErr01)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(frmBlockAttDefsErr01)
        Dim frmBlockAttDefsErr02 As New F_ShowList
        showBlockAttDefsErr02(frmBlockAttDefsErr02)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(frmBlockAttDefsErr02)
        Dim frmLineTypeErr01 As New F_ShowList
        showLineTypeErr01(frmLineTypeErr01)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(frmLineTypeErr01)

    End Sub
    ''' <summary>
    ''' Lists distinct tags without regard to case. The helper list is keyed by the upper-cased tag
    ''' and keeps the spelling seen first, and entries are visited in getKey1 order. For example,
    ''' "Bez" and "BEZ" yield a single line, and lines come out sorted by upper-cased tag.
    ''' </summary>
    Friend Sub showAttDefsAll(ByRef DestForm As F_ShowList)
        DestForm.Text = "Show Attributes"
        If Not (pList_AttDefsAll Is Nothing) _
           AndAlso
           Not (pList_AttDefsAll.Count = 0) _
        Then
            Dim lSortedList As New System.Collections.Generic.SortedList(Of String, String)
            For Each myAttDef As myAttDef In pList_AttDefsAll.Values
                If Not lSortedList.ContainsKey(myAttDef.pAttTag.ToUpper) Then
                    lSortedList.Add(myAttDef.pAttTag.ToUpper, myAttDef.pAttTag)
                End If
            Next

            Dim lStr As String = ""
            For Each jj As String In lSortedList.Values
                lStr = lStr & jj & vbNewLine
            Next
            DestForm.TextContent = lStr
        Else
            DestForm.TextContent = "no content"
        End If
    End Sub
    ''' <summary>
    ''' Writes one "file;tag" line per getKey1 entry. Because that key leaves out the file, the file
    ''' shown is the first drawing in which that tag, prompt and text combination turned up during
    ''' the run.
    ''' </summary>
    Friend Sub showBlockAttDefsAll(ByRef DestForm As F_ShowList)
        DestForm.Text = "Show Blocks & Attributes"
        If Not (pList_AttDefsAll Is Nothing) _
           AndAlso
           Not (pList_AttDefsAll.Count = 0) _
        Then
            Dim lStr As String = ""
            For Each myAttDef As myAttDef In pList_AttDefsAll.Values
                lStr = lStr & myAttDef.pBlockName & ";" & myAttDef.pAttTag & vbNewLine
            Next
            DestForm.TextContent = lStr
        Else
            DestForm.TextContent = "no content"
        End If
    End Sub
    ''' <summary>
    ''' Writes one "file;tag" line per entry. Since the key starts with the file path, lines are
    ''' grouped by drawing and then ordered by tag.
    ''' </summary>
    Friend Sub showBlockAttDefsErr01(ByRef DestForm As F_ShowList)
        DestForm.Text = "Show Blocks & Attributes where Attributes are visible, but height less than 0.5"
        If Not (pList_AttDefsErr01 Is Nothing) _
           AndAlso
           Not (pList_AttDefsErr01.Count = 0) _
        Then
            Dim lStr As String = ""
            For Each myAttDef As myAttDef In pList_AttDefsErr01.Values
                lStr = lStr & myAttDef.pBlockName & ";" & myAttDef.pAttTag & vbNewLine
            Next
            DestForm.TextContent = lStr
        Else
            DestForm.TextContent = "no content"
        End If
    End Sub
    ''' <summary>
    ''' Uses "..." as the separator and adds the prompt, which is the text a maintainer would need
    ''' to translate.
    ''' </summary>
    Friend Sub showBlockAttDefsErr02(ByRef DestForm As F_ShowList)
        DestForm.Text = "Show Blocks & Attributes where Attribute-Prompts are not translated"
        If Not (pList_AttDefsErr02 Is Nothing) _
           AndAlso
           Not (pList_AttDefsErr02.Count = 0) _
        Then
            Dim lStr As String = ""
            For Each myAttDef As myAttDef In pList_AttDefsErr02.Values
                lStr = lStr & myAttDef.pBlockName & "..." &
                       myAttDef.pAttTag & "..." &
                       myAttDef.pAttPrompt & vbNewLine
            Next
            DestForm.TextContent = lStr
        Else
            DestForm.TextContent = "no content"
        End If
    End Sub
    ''' <summary>
    ''' Writes one "file;linetype" line per distinct pair collected in step 3.
    ''' </summary>
    Friend Sub showLineTypeErr01(ByRef DestForm As F_ShowList)
        DestForm.Text = "Show Linetype Errors"
        If Not (pList_LineTypeErr01 Is Nothing) _
           AndAlso
           Not (pList_LineTypeErr01.Count = 0) _
        Then
            Dim lStr As String = ""
            For Each myEnt As myEnt In pList_LineTypeErr01.Values
                lStr = lStr & myEnt.pBlockName & ";" & myEnt.pEntLineTypeName & vbNewLine
            Next
            DestForm.TextContent = lStr
        Else
            DestForm.TextContent = "no content"
        End If
    End Sub

    ''' <summary>
    ''' Layout state that survives between executeFile calls in step 4. It holds the previous group
    ''' name, and the X where rows restart once the group changes.
    ''' </summary>
    Private pGroupNamePrevious As String = ""
    Private pGroupNameInsX As Double = -99999

    ''' <summary>
    ''' Works out a destination path that mirrors the source subfolder, then opens the drawing as a
    ''' side database. Steps 1–3 run in one shared transaction, after which the transaction is
    ''' committed and the drawing saved in the chosen format. Step 4 can then insert the result into
    ''' the active document. Returns True only when the drawing was processed and saved without a
    ''' caught error, and False when the destination could not be freed.
    ''' </summary>
    Friend Function executeFile(ByVal SourceFileName As String, ByRef AppFormObj As F_Main, ByVal ExistingBlockNames As Microsoft.VisualBasic.Collection) As Boolean
        Dim lRC As Boolean = False
        Dim lFileName As String = My.Computer.FileSystem.GetFileInfo(SourceFileName).Name
        Dim lDirectoryName As String = My.Computer.FileSystem.GetFileInfo(SourceFileName).DirectoryName

        ' Takes the source folder minus the length of the source root text. For example, root
        ' "C:\src" and folder "C:\src\a\b" give "\a\b", and the loop strips leading separators to
        ' leave "a\b". Only the length is compared, so the file is assumed to lie under the root.
        Dim lDifference As String = Mid(lDirectoryName, AppFormObj.TXT_RunThroughFiles_SourceDir.Text.Trim.Length + 1)
        Do While lDifference.StartsWith(IO.Path.DirectorySeparatorChar)
            lDifference = Mid(lDifference, 2)
        Loop
        ' Rebuilds the same relative path under the destination root. CreateDirectory also creates
        ' any missing intermediate folders.
        Dim lDestinationDirectory As String = My.Computer.FileSystem.CombinePath(AppFormObj.TXT_RunThroughFiles_DestDir.Text.Trim, lDifference)
        If Not (My.Computer.FileSystem.DirectoryExists(lDestinationDirectory)) Then
            My.Computer.FileSystem.CreateDirectory(lDestinationDirectory)
        End If
        Dim lDestinationFileName As String = My.Computer.FileSystem.CombinePath(lDestinationDirectory, lFileName)
        ' With overwrite enabled it tries to delete the old file. Errors are swallowed on purpose,
        ' because the second FileExists check below decides what happens.
        If My.Computer.FileSystem.FileExists(lDestinationFileName) Then
            If AppFormObj.CHK_RunThroughFiles_Overwrite.Checked Then
                Try
                    My.Computer.FileSystem.DeleteFile(lDestinationFileName)
                Catch ex As Exception

                End Try
            End If
        End If
        ' A file that still exists means either overwrite is off or the delete failed. The message
        ' says which case applies, and lRC stays False, so nothing is processed.
        If My.Computer.FileSystem.FileExists(lDestinationFileName) Then
            If AppFormObj.CHK_RunThroughFiles_Overwrite.Checked = True Then
                sendMsg("Destination file exists and can not be overwritten: '" & lDestinationFileName & "'.", False)
            Else
                sendMsg("Destination file exists '" & lDestinationFileName & "', Overwrite not defined!", False)
            End If

        Else

            Dim lDb As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
            Dim lTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            ' Set to True before any step runs. Each step below runs only while lRC is still True,
            ' so the first failing step blocks every later step as well as the commit and save.
            lRC = True
            Try
                ' Create a database object with the contents of the selected file
                lDb = New Autodesk.AutoCAD.DatabaseServices.Database(False, True)

                ' Read the selected file into our database object
                lDb.ReadDwgFile(SourceFileName, Autodesk.AutoCAD.DatabaseServices.FileOpenMode.OpenForReadAndAllShare, False, Nothing)

                ' Close off the database and make it accessible
                ' NOTE: There's an overload which allows for sharing
                lDb.CloseInput(True)

                ' Open a Transaction inside of our database (not tied to the actual drawing database)
                Dim lModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                ' Step 1 moves every model space entity by the vector from the base point to the
                ' origin. A drawing based at (10,5,0) is shifted by (-10,-5,0), and a base point
                ' already at the origin leaves the drawing untouched. The transaction and model
                ' space record are opened lazily and shared with the later steps.
                If lRC = True _
                   AndAlso
                   AppFormObj.CHK_RunThroughFiles_ProcessStep01.Checked = True Then
                    Try
                        If lDb.Insbase.DistanceTo(Autodesk.AutoCAD.Geometry.Point3d.Origin) > 0 Then
                            Dim lTransformMatrix As Autodesk.AutoCAD.Geometry.Matrix3d = Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(lDb.Insbase.GetVectorTo(Autodesk.AutoCAD.Geometry.Point3d.Origin))

                            If lTrAct Is Nothing Then lTrAct = lDb.TransactionManager.StartTransaction
                            If lModelSpaceBTR Is Nothing Then lModelSpaceBTR = lTrAct.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(lDb), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                            ' Each entity is opened for write and transformed in place. The
                            ' changes become permanent only at the commit after step 3.
                            For Each lEnt As Autodesk.AutoCAD.DatabaseServices.ObjectId In lModelSpaceBTR
                                Dim lDBObj2 As Autodesk.AutoCAD.DatabaseServices.Entity = lTrAct.GetObject(lEnt, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                lDBObj2.TransformBy(lTransformMatrix)
                            Next

                        End If
                    Catch ex As Exception
                        sendMsg("Error with file '" & SourceFileName & "', Process01!" & vbNewLine & ex.Message, False)
                        lRC = False
                    End Try
                End If
                If lRC = True _
                   AndAlso
                   AppFormObj.CHK_RunThroughFiles_ProcessStep02.Checked = True Then
                    Try
                        ' Step 2 resets the base point to the origin. Together with step 1 the
                        ' geometry and the base point stay aligned. Run alone, it moves the base
                        ' point while leaving the geometry where it is.
                        If lDb.Insbase.DistanceTo(Autodesk.AutoCAD.Geometry.Point3d.Origin) > 0 Then
                            If lTrAct Is Nothing Then lTrAct = lDb.TransactionManager.StartTransaction
                            lDb.Insbase = Autodesk.AutoCAD.Geometry.Point3d.Origin
                        End If
                    Catch ex As Exception
                        sendMsg("Error with file '" & SourceFileName & "', Process02!" & vbNewLine & ex.Message, False)
                        lRC = False
                    End Try
                End If
                ' Step 3 explodes block references and normalizes linetypes, text styles and
                ' attribute definitions. It fills the report lists and finally restacks the
                ' invisible attribute definitions.
                If lRC = True _
                   AndAlso
                   AppFormObj.CHK_RunThroughFiles_ProcessStep03.Checked = True Then
                    Try
                        If lTrAct Is Nothing Then lTrAct = lDb.TransactionManager.StartTransaction
                        If lModelSpaceBTR Is Nothing Then lModelSpaceBTR = lTrAct.GetObject(Autodesk.AutoCAD.DatabaseServices.SymbolUtilityServices.GetBlockModelSpaceId(lDb), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                        ' Collects invisible attribute definitions so they can be restacked after
                        ' the second pass.
                        Dim lListAttDefAll As New System.Collections.Generic.List(Of myAttDef)

                        ' Block definition ids to erase, keyed by the id's string, so that each
                        ' definition is queued once however often it was inserted.
                        Dim lBlocksToDelete As New Microsoft.VisualBasic.Collection


                        ' First pass, over live block references in model space only (DXF name
                        ' "INSERT").
                        For Each lEItem As Autodesk.AutoCAD.DatabaseServices.ObjectId In lModelSpaceBTR
                            If lEItem.IsValid _
                               AndAlso
                               Not (lEItem.IsErased = True) _
                               AndAlso
                               lEItem.ObjectClass.DxfName = "INSERT" _
                            Then
                                Dim lEnt As Autodesk.AutoCAD.DatabaseServices.BlockReference = lTrAct.GetObject(lEItem, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                                ' Explode returns new entities that are not yet in any database.
                                ' Each one is either appended and registered with the transaction,
                                ' or disposed.
                                Dim lEntCollection_RemBuffers As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
                                lEnt.Explode(lEntCollection_RemBuffers)
                                For Each lEnt2 As Autodesk.AutoCAD.DatabaseServices.Entity In lEntCollection_RemBuffers
                                    ' Exact type comparison. Attribute definitions produced by the
                                    ' explode are discarded, and everything else is kept as loose
                                    ' geometry.
                                    If lEnt2.GetType.Equals(GetType(Autodesk.AutoCAD.DatabaseServices.AttributeDefinition)) Then
                                        lEnt2.Dispose()
                                    Else
                                        ' Model space was opened for read, and it is upgraded on
                                        ' the first append only.
                                        If Not lModelSpaceBTR.IsWriteEnabled Then lModelSpaceBTR.UpgradeOpen()
                                        lModelSpaceBTR.AppendEntity(lEnt2)
                                        lTrAct.AddNewlyCreatedDBObject(lEnt2, True)
                                    End If
                                Next
                                If Not lBlocksToDelete.Contains(lEnt.BlockTableRecord.ToString) Then
                                    ' The key matches the Contains check on the line above, so a
                                    ' repeated definition is never added a second time.
                                    lBlocksToDelete.Add(lEnt.BlockTableRecord, lEnt.BlockTableRecord.ToString)
                                End If
                                ' The reference is erased only after its contents have been copied
                                ' out into model space.
                                lEnt.Erase()
                            End If
                        Next

                        ' Queued definitions are erased after the loop, once none of the model
                        ' space references handled above point at them any more.
                        If lBlocksToDelete.Count > 0 Then
                            For Each lItem As Object In lBlocksToDelete
                                Dim lOID As Autodesk.AutoCAD.DatabaseServices.ObjectId = lItem
                                Dim lBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = lTrAct.GetObject(lOID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                lBTR.Erase()
                            Next
                        End If

                        ' Second pass, over every live entity, including the ones the explode just
                        ' appended.
                        For Each lEItem As Autodesk.AutoCAD.DatabaseServices.ObjectId In lModelSpaceBTR
                            If lEItem.IsValid _
                               AndAlso
                               Not (lEItem.IsErased = True) _
                            Then
                                Dim lEnt As Autodesk.AutoCAD.DatabaseServices.Entity = lTrAct.GetObject(lEItem, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                                ' The layer and color checks only write to debug output. They
                                ' change neither the entity nor any report list.
                                If Not (lEnt.Layer = "0") _
                                Then
                                    Debug.Print("1..." & SourceFileName & " /// Layer: " & lEnt.Layer)
                                End If
                                If Not (lEnt.Color.ColorMethod = Autodesk.AutoCAD.Colors.ColorMethod.ByLayer) _
                                   AndAlso
                                   Not (lEnt.Color.ColorMethod = Autodesk.AutoCAD.Colors.ColorMethod.ByBlock) _
                                Then
                                    Debug.Print("2..." & SourceFileName & " /// Color: " & lEnt.Color.ToString)
                                End If
                                If Not (lEnt.Linetype.ToUpper = "BYLAYER") _
                                   AndAlso
                                   Not (lEnt.Linetype.ToUpper = "BYBLOCK") _
                                Then
                                    Debug.Print("3..." & SourceFileName & " /// Linetype: " & lEnt.Linetype)
                                    ' The comparison is upper-cased. A known linetype is renamed
                                    ' in the linetype table, so every entity using it follows the
                                    ' record. Later entities then report the new name and land in
                                    ' the "already renamed" case, which means each rename runs at
                                    ' most once per drawing.
                                    Select Case lEnt.Linetype.ToUpper
                                        Case "JIS_02_4.0"
                                            ' renameLinetype returns False when the name is not in
                                            ' the table or the rename throws. Such a failure only
                                            ' produces a message and does not fail the drawing.
                                            If Not (renameLinetype(lDb, lTrAct, lEnt.Linetype, "ELVONIA_HIDDEN04")) Then
                                                sendMsg("Error renaming linetype '" & lEnt.Linetype & "' / File: " & SourceFileName, False)
                                            End If
                                        Case "JIS_09_08"
                                            If Not (renameLinetype(lDb, lTrAct, lEnt.Linetype, "ELVONIA_PHANTOM10")) Then
                                                sendMsg("Error renaming linetype '" & lEnt.Linetype & "' / File: " & SourceFileName, False)
                                            End If
                                        Case "ACAD_ISO02W100"
                                            If Not (renameLinetype(lDb, lTrAct, lEnt.Linetype, "ELVONIA_DASHED01")) Then
                                                sendMsg("Error renaming linetype '" & lEnt.Linetype & "' / File: " & SourceFileName, False)
                                            End If
                                        Case "ELVONIA_HIDDEN04", "ELVONIA_PHANTOM10", "ELVONIA_DASHED01"
                                            'already renamed
                                        Case Else
                                            ' Any other explicit linetype is reported once per
                                            ' drawing and linetype, using myEnt.getKey1.
                                            Dim lMyEnt As New myEnt(SourceFileName, lEnt)
                                            If Not pList_LineTypeErr01.ContainsKey(lMyEnt.getKey1) Then
                                                pList_LineTypeErr01.Add(lMyEnt.getKey1, lMyEnt)
                                            End If
                                    End Select
                                End If
                                If Not (lEnt.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer) _
                                   AndAlso
                                   Not (lEnt.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByBlock) _
                                Then
                                End If

                                ' The DXF name guarantees that the cast below succeeds. Each
                                ' attribute definition gets height rules, fixed layouts, text
                                ' style, stacking, prompt rewriting and recording, in that order.
                                If lEItem.ObjectClass.DxfName = "ATTDEF" Then
                                    Dim lEnt2 As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = lEnt

                                    Dim lProcAttDef As Boolean = True
                                    ' Invisible definitions are forced to height 0.025. A visible
                                    ' one qualifies below 0.025 × 1.5 = 0.0375: for example, 0.03
                                    ' qualifies and 0.05 is left alone. A qualifying definition
                                    ' receives a fixed layout or goes to the Err01 report.
                                    If lEnt2.Invisible = True _
                                       AndAlso
                                       Not (lEnt2.Height = 0.025) _
                                    Then
                                        If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                        lEnt2.Height = 0.025
                                    ElseIf lEnt2.Invisible = False _
                                           AndAlso
                                           lEnt2.Height < 0.025 * 1.5 _
                                    Then
                                        ' The snapshot supplies the tag and file path used for
                                        ' matching, and serves as the Err01 entry. pBlockName is
                                        ' the full source path, so EndsWith checks the trailing
                                        ' folder and file name, case-sensitively.
                                        Dim lMyAttDef As New myAttDef(SourceFileName, lEnt2)
                                        If lMyAttDef.pAttTag = "PROZESSGROESSENNUMMER_ELVONIA02" _
                                           AndAlso
                                           (lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM01.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM06.dwg") _
                                           ) Then
                                            ' The working database is switched to lDb so that
                                            ' anything depending on the host's working database
                                            ' resolves against this drawing. Finally restores it
                                            ' even if an edit throws, and errors are swallowed so
                                            ' one bad layout does not fail the drawing.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                ' Height 2.5, centered, with the text top at the
                                                ' point, so the number hangs below Y 15.
                                                ' AdjustAlignment then recomputes the alignment from
                                                ' the new modes.
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 15, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try

                                        ElseIf lMyAttDef.pAttTag = "PROZESSGROESSENNUMMER_ELVONIA02" _
                                           AndAlso
                                           (
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM11.dwg") _
                                           ) Then
                                            ' Same layout for the number tag in ATEM11, but
                                            ' anchored at Y 14.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 14, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try

                                        ElseIf lMyAttDef.pAttTag = "SCHALT-ALARMFUNKTION_ELVONIA01" _
                                           AndAlso
                                           (lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM01.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM06.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM11.dwg") _
                                           ) Then
                                            ' Alarm tag in ATEM01/06/11. The text is
                                            ' bottom-aligned at Y 15, so it sits above that line,
                                            ' while the number tag hangs below it.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextBottom

                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 15, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try

                                        ElseIf lMyAttDef.pAttTag = "PROZESSGROESSENNUMMER_ELVONIA02" _
                                           AndAlso
                                           (lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM02.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM05.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM07.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM10.dwg") _
                                           ) Then
                                            ' Number tag in ATEM02/05/07/10, top-centered at Y 5.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 5, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try

                                        ElseIf lMyAttDef.pAttTag = "PROZESSGROESSENNUMMER_ELVONIA02" _
                                           AndAlso
                                           (
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM12.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM15.dwg") _
                                           ) Then
                                            ' Number tag in ATEM12/15, top-centered at Y 4.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextTop
                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 4, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try

                                        ElseIf lMyAttDef.pAttTag = "SCHALT-ALARMFUNKTION_ELVONIA01" _
                                           AndAlso
                                           (lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM02.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM05.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM07.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM10.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM12.dwg") _
                                            OrElse
                                            lMyAttDef.pBlockName.EndsWith("\ANALYSES_TECHNIQUE\EMSR_POINTS\ELVONIA_ATEM15.dwg") _
                                           ) Then
                                            ' Alarm tag in ATEM02/05/07/10/12/15, bottom-centered
                                            ' at Y 5, so it sits above the number tag anchored at
                                            ' Y 5 or 4.
                                            Dim lCurWorkingDatabase As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                                            Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lDb
                                            Try
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Height = 2.5
                                                lEnt2.HorizontalMode = Autodesk.AutoCAD.DatabaseServices.TextHorizontalMode.TextCenter
                                                lEnt2.VerticalMode = Autodesk.AutoCAD.DatabaseServices.TextVerticalMode.TextBottom

                                                TORTERIO.SolnoRel.TORTERIOAcTools.setPositionPoint(lEnt2, New Autodesk.AutoCAD.Geometry.Point3d(0, 5, 0))
                                                lEnt2.AdjustAlignment(lDb)

                                            Catch ex As Exception
                                                Debug.Print("")
                                            Finally
                                                Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase = lCurWorkingDatabase
                                            End Try
                                        Else
                                            ' When no layout case matches, the small visible
                                            ' definition is reported, at most once per file, tag,
                                            ' prompt and text.
                                            If Not pList_AttDefsErr01.ContainsKey(lMyAttDef.getKey2) Then
                                                pList_AttDefsErr01.Add(lMyAttDef.getKey2, lMyAttDef)
                                            End If
                                        End If
                                    End If

                                    Dim lProcTextStyle As Boolean = True
                                    ' Any style whose name is not "ISOCP" in any case is switched
                                    ' to ISOCP. getCreateTextStyle creates that style in this
                                    ' drawing the first time it is needed.
                                    If Not (lEnt2.TextStyleName.ToUpper = "ISOCP") Then
                                        If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                        lEnt2.TextStyleId = getCreateTextStyle(lDb, lTrAct, "ISOCP")
                                    End If


                                    Dim lProcAttDefPos As Boolean = True
                                    ' Only invisible definitions are queued for restacking. The
                                    ' snapshot keeps the live object that setPos moves later.
                                    If lEnt2.Invisible = True Then lListAttDefAll.Add(New myAttDef(SourceFileName, lEnt2))

                                    Dim fProcPrompt As Boolean = True
                                    ' A prompt containing "||" counts as already bilingual and is
                                    ' left as is.
                                    If lEnt2.Prompt.Contains("||") Then
                                        'nothing to do
                                    Else
                                        ' The tag match is exact and case-sensitive. DESCRIPTION
                                        ' is kept unchanged and not reported, while any unlisted
                                        ' tag goes to the Err02 report with its current prompt.
                                        Select Case lEnt2.Tag
                                            Case "BAUHAUPTGRUPPE_ELVONIA01"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Bauhauptgruppe/Nummer-Prefix || building main group/number-prefix"
                                            Case "BESTNR"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Bestellnummer//order number "
                                            Case "BEZ"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Bezeichnung//designation"
                                            Case "BHG_MAINGROUP"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Hauptgruppe - neue AKZ || Main group - new labeling"
                                            Case "CLASS"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "CLASS: "
                                            Case "DESCRIPTION"
                                                'nothing to do

                                            Case "HERSTELLER"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Hersteller//manufacturer"
                                            Case "LIEFERANT"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Lieferant//supplier"
                                            Case "PLANTCODE"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Anlagencode || PlantCode (9999999)"
                                            Case "PLANTMEMBER"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Anlagenzugehoerigkeit || Plantcodemember (9999999)"
                                            Case "PROZESSGROESSENNUMMER_ELVONIA02"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Prozessgroessennummer//tag sequence number"
                                            Case "SAPGUID_ELVONIA"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "SAP Guid || SAP Guid"
                                            Case "SCHALT-ALARMFUNKTION_ELVONIA01"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Schalt-Alarmfunktion//switching alarm function"
                                            Case "SIZE"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Groesse/Nennweite//size/nominal width"
                                            Case "TAG_NUMMER_NORM"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "--- (calulated)"
                                            Case "TAG_NUMMER_ELVONIA02"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Tag Nummer_ELVONIA02//Tag Number_ELVONIA02"
                                            Case "TYPE"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "TYPE: "
                                            Case "NOTE"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Notiz || Note"
                                            Case "PRODUKT"
                                                If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                                lEnt2.Prompt = "Produkt || Product"
                                            Case Else
                                                Dim lMyAttDef As New myAttDef(SourceFileName, lEnt2)
                                                If Not pList_AttDefsErr02.ContainsKey(lMyAttDef.getKey2) Then
                                                    pList_AttDefsErr02.Add(lMyAttDef.getKey2, lMyAttDef)
                                                End If
                                        End Select
                                    End If

                                    ' Built after the prompt rewrite, so the snapshot records the
                                    ' new prompt. The first drawing that produces a given tag,
                                    ' prompt and text key is the one that stays.
                                    Dim lMyAttDefAll As New myAttDef(SourceFileName, lEnt2)
                                    If Not pList_AttDefsAll.ContainsKey(lMyAttDefAll.getKey1) Then
                                        pList_AttDefsAll.Add(lMyAttDefAll.getKey1, lMyAttDefAll)
                                    End If

                                ElseIf lEItem.ObjectClass.DxfName = "TEXT" Then
                                    ' TEXT entities get the same ISOCP style normalization as
                                    ' attribute definitions.
                                    Dim lEnt2 As Autodesk.AutoCAD.DatabaseServices.DBText = lEnt
                                    Dim lProcTextStyle As Boolean = True
                                    If Not (lEnt2.TextStyleName.ToUpper = "ISOCP") Then
                                        If Not lEnt2.IsWriteEnabled Then lEnt2.UpgradeOpen()
                                        lEnt2.TextStyleId = getCreateTextStyle(lDb, lTrAct, "ISOCP")
                                    End If

                                ElseIf lEItem.ObjectClass.DxfName = "MTEXT" Then
                                    Debug.Print("")
                                End If

                            End If


                        Next

                        ' Restacks the invisible definitions. They are sorted by Y and placed at
                        ' the base point plus 0.028, 0.056 and so on, which keeps their order with
                        ' a gap slightly larger than their 0.025 height. For example, definitions
                        ' at Y 3, 1 and 2 with the base at the origin move to 0.084, 0.028 and
                        ' 0.056.
                        If Not (lListAttDefAll Is Nothing) _
                           AndAlso
                           Not (lListAttDefAll.Count = 0) _
                        Then
                            lListAttDefAll.Sort()
                            ' The base point is read now, so when step 2 ran, the stack starts
                            ' just above the origin.
                            Dim lNewPos As Autodesk.AutoCAD.Geometry.Point3d = lDb.Insbase
                            Dim lVector As New Autodesk.AutoCAD.Geometry.Vector3d(0, 0.028, 0)
                            lNewPos = lNewPos + lVector
                            For Each myAttDef As myAttDef In lListAttDefAll
                                myAttDef.setPos(lNewPos)
                                lNewPos = lNewPos + lVector
                            Next
                        End If
                    Catch ex As Exception
                        sendMsg("Error With file '" & SourceFileName & "', Process03!" & vbNewLine & ex.Message, False)
                        lRC = False
                    End Try
                End If
                ' Commits only when every enabled step succeeded. With no step enabled there is no
                ' transaction, and the drawing is simply saved again in the chosen format.
                If lRC = True Then
                    If Not lTrAct Is Nothing Then
                        lTrAct.Commit()
                        lTrAct.Dispose()
                        lTrAct = Nothing
                    End If

                    ' And eventually save the database
                    Select Case AppFormObj.COMB_RunThroughFiles_DwgFormat.Text.Trim
                        ' The combo text selects the DWG version. Any text that is not recognized
                        ' falls back to the same format as "DWG 2013".
                        Case "DWG 2013"
                            lDb.SaveAs(lDestinationFileName, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027) '2013
                        Case "DWG 2010"
                            lDb.SaveAs(lDestinationFileName, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1024) '2010
                        Case "DWG 2007"
                            lDb.SaveAs(lDestinationFileName, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1021) '2007
                        Case Else
                            lDb.SaveAs(lDestinationFileName, Autodesk.AutoCAD.DatabaseServices.DwgVersion.AC1027) '2013
                    End Select

                    ' We're done with the database
                    lDb.Dispose()
                    ' Setting the variable to Nothing after the dispose makes the Finally block
                    ' skip it. Step 4 then works only from the saved file on disk.
                    lDb = Nothing

                    ' Step 4 inserts the saved file into the active document's model space at the
                    ' origin through COM. It then passes the reference, the folder group name and
                    ' a computed point to Application.CreateDefByBlock.
                    If AppFormObj.CHK_RunThroughFiles_ProcessStep04.Checked Then
                        ' A three-element array left at zero, which serves as the origin insertion
                        ' point.
                        Dim aj(2) As Double
                        Dim lBlkRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = DirectCast(DirectCast(Application.AcadDoc, Autodesk.AutoCAD.Interop.IAcadDocument).ModelSpace, Autodesk.AutoCAD.Interop.Common.IAcadModelSpace).InsertBlock(aj, lDestinationFileName, 1, 1, 1, 0)

                        ' The field holds "X,Y" or "X;Y", and Val stops at the first character it
                        ' cannot read, so decimals must use ".". For example, "100;40" gives 100
                        ' and 40. A field with no second part throws, and the outer handler then
                        ' reports the drawing as failed even though it was already saved.
                        Dim lInsX As Double = Val(AppFormObj.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text.Replace(";", ",").Split(","c)(0))
                        Dim lInsY As Double = Val(AppFormObj.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text.Replace(";", ",").Split(","c)(1))

                        ' The first drawing inserted in this session fixes the X at which every
                        ' later row restarts.
                        If pGroupNameInsX < -99998 Then
                            pGroupNameInsX = lInsX
                        End If

                        Dim lBlkName As String = My.Computer.FileSystem.GetFileInfo(SourceFileName).Name
                        ' The block name is the file name without a trailing ".dwg" in any case.
                        ' InsertBlock named the new definition after the file, and that name is
                        ' used below to find it again.
                        If lBlkName.ToUpper.EndsWith(".DWG") Then lBlkName = Left(lBlkName, lBlkName.Length - 4)
                        Dim lNewBlkName As String = lBlkName
                        ' If ExistingBlockNames already holds this name, the freshly inserted
                        ' definition is renamed with the suffix "_AT". The new name is also added
                        ' to the collection, using itself as the key.
                        If ExistingBlockNames.Contains(lNewBlkName.ToUpper) Then
                            lNewBlkName = lNewBlkName & "_AT"
                            ExistingBlockNames.Add(lNewBlkName, lNewBlkName)
                            DirectCast(lBlkRef.Document, Autodesk.AutoCAD.Interop.AcadDocument).Blocks.Item(lBlkName).Name = lNewBlkName
                        End If

                        Dim lGroupName As String = My.Computer.FileSystem.GetFileInfo(SourceFileName).Directory.ToString
                        lGroupName = Mid(lGroupName, AppFormObj.TXT_RunThroughFiles_SourceDir.Text.Length + 2)

                        ' A change of folder starts a new row: X returns to the first recorded X
                        ' and Y rises by 50. For example, moving from group "a" to "b" with the
                        ' field at "140,40" places the block at (pGroupNameInsX, 90).
                        If Not (pGroupNamePrevious = "") _
                           AndAlso
                           Not (pGroupNamePrevious = lGroupName) _
                        Then
                            lInsX = pGroupNameInsX
                            lInsY = lInsY + 50
                        End If

                        Application.CreateDefByBlock(lGroupName, 0, 0, lBlkRef, New Autodesk.AutoCAD.Geometry.Point3d(lInsX, lInsY, 0))

                        ' The next block goes 20 units to the right. The position is written back
                        ' with "." as the decimal separator, so the Val parse on the next call
                        ' reads it correctly. For example, 100 and 40 become "120,40".
                        lInsX = lInsX + 20

                        AppFormObj.TXT_RunThroughFiles_ProcessStep04_InsPnt_XY.Text = lInsX.ToString.Replace(",", ".") & "," & lInsY.ToString.Replace(",", ".")

                        ' Stored only after placement, so the next call compares its folder
                        ' against this one.
                        pGroupNamePrevious = lGroupName
                    End If
                End If
            Catch ex As Exception
                ' Any error outside the per-step handlers lands here, including reading, saving
                ' and step 4. The drawing is reported and False is returned.
                sendMsg("Error with file '" & SourceFileName & "'!" & vbNewLine & ex.Message, False)
                lRC = False
            Finally
                ' A transaction that is still open here was never committed, and disposing it
                ' discards its changes. The side database is disposed only if the save path has
                ' not already done so.
                If Not (lTrAct Is Nothing) Then
                    lTrAct.Dispose()
                    lTrAct = Nothing
                End If
                If Not (lDb Is Nothing) Then
                    If lDb.IsDisposed = False Then
                        lDb.Dispose()
                        lDb = Nothing
                    End If
                End If
            End Try

        End If

        Return lRC
    End Function
    ''' <summary>
    ''' Returns the id of the named text style, creating the style in Db if it is missing. A new
    ''' style uses the ISOCPEUR font with TextSize 0, meaning no fixed height. The table is upgraded
    ''' to write only when a record must be added, and the record is registered with TrAct. After
    ''' the first creation, later calls in the same drawing find it through Has.
    ''' </summary>
    Private Function getCreateTextStyle(ByRef Db As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal TextStyleName As String) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim myTextStyleTable As Autodesk.AutoCAD.DatabaseServices.TextStyleTable = TrAct.GetObject(Db.TextStyleTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        If myTextStyleTable.Has(TextStyleName) = True Then
            Return myTextStyleTable(TextStyleName)
        Else
            Dim myTextStyle As Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord = New Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord()
            myTextStyle.Name = TextStyleName
            myTextStyle.TextSize = 0
            myTextStyle.Font = New Autodesk.AutoCAD.GraphicsInterface.FontDescriptor("ISOCPEUR", False, False, 0, 0)

            myTextStyleTable.UpgradeOpen()
            myTextStyleTable.Add(myTextStyle)
            TrAct.AddNewlyCreatedDBObject(myTextStyle, True)

            Return myTextStyle.ObjectId

        End If
    End Function
    ''' <summary>
    ''' Looks up SourceName in Db's linetype table and renames that record to DestName, so every
    ''' entity using it follows the record. Returns True only when the record was found and renamed.
    ''' A missing name, or any exception from the lookup or the rename, returns False and leaves the
    ''' caller to report it.
    ''' </summary>
    Private Function renameLinetype(ByRef DB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal SourceName As String, ByVal DestName As String) As Boolean
        Dim lRC As Boolean = False

        Try
            Dim myLinetypeTable As Autodesk.AutoCAD.DatabaseServices.LinetypeTable = TrAct.GetObject(DB.LinetypeTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            If myLinetypeTable.Has(SourceName) = True Then
                Dim myLinetypeTableRecord As Autodesk.AutoCAD.DatabaseServices.LinetypeTableRecord = TrAct.GetObject(myLinetypeTable(SourceName), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                myLinetypeTableRecord.Name = DestName
                lRC = True
            End If
        Catch ex As Exception
            Debug.Print("")
        End Try

        Return lRC
    End Function
End Module
