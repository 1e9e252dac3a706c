' Inserts a block reference for a block held in a drawing file, first loading the block definition
' into the target database when no block table record of that name is found there. The first
' overload works from a Document: it may start its own transaction and lock the document, and it
' can load the file either through a side database or through COM. The uniform-scale overload only
' builds a Scale3d and delegates to it. The last two overloads work entirely inside the caller's
' transaction on the database that owns the given space, and never commit. Each overload then adds
' attribute references for the block's non-constant attribute definitions. Everything here
' compiles only when BricscadMode is not defined.
#If Not BricscadMode Then
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOStringLib.TORTERIOStringLib
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

#Else
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOStringLib.TORTERIOStringLib
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
#End If

Namespace SolnoRel

#If Not BricscadMode Then

    Partial Public Class TORTERIOAcTools

#Region "BlockReferences"

        ''' <summary>
        ''' Returns the id of the appended block reference, or an empty id when nothing was
        ''' inserted. When TrAct is Nothing, the method owns the transaction and commits it itself.
        ''' Otherwise the caller's transaction is used and left open.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, FullFileName As String, InsPnt As Point3d, LayerObjID As ObjectId, ScaleXYZ As Scale3d, Rotation As Double, Optional IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As MsgTypes = 255) As ObjectId
            Dim retVal As ObjectId = Nothing

            'this insert includes the following steps:
            '  check if there is already a BlockTable item with the same name as the blockfile to be loaded
            '    if not it is necessary to load the blockfile into the blocktable
            '     via Database.Insert(Name, Database read from the blockfile) or via COM InsertBlock of the blockfile

            'real insert of a blockfile into a blocktableRecord

            Dim BlockName As String = FullFileName.Substring(FullFileName.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            ' The block name is the file name without its folder and extension, compared
            ' case-insensitively. For example, "C:\lib\Door.dwg" gives "Door". Because .DWG is
            ' stripped before .DWT, "Door.dwt.dwg" also ends as "Door".
            If BlockName.ToUpper.EndsWith(".DWG") Then
                BlockName = BlockName.Substring(0, BlockName.Length - 4)
            End If
            If BlockName.ToUpper.EndsWith(".DWT") Then
                BlockName = BlockName.Substring(0, BlockName.Length - 4)
            End If

            ' The document lock is taken only together with a transaction this method starts
            ' itself.
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrActLocal As Transaction
            'insert possible block from file into blockTableRecord under the given space
            If TrAct Is Nothing Then
                ' No lock is taken here when another transaction is already active on the
                ' database.
                If AcadDoc.Database.TransactionManager.NumberOfActiveTransactions = 0 Then
                    AcadDocLock = AcadDoc.LockDocument
                End If
                ' This transaction is committed only once a reference has been added. Every other
                ' path disposes it uncommitted in the Finally block.
                TrActLocal = AcadDoc.Database.TransactionManager.StartTransaction
            Else
                TrActLocal = TrAct
            End If
            ' This overload has no Catch, so exceptions after this point still run the Finally
            ' cleanup and then reach the caller.
            If Not TrActLocal Is Nothing Then
                Try
                Dim BlockTable As BlockTable = TrActLocal.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                Dim BlockObjID As ObjectId = Nothing

                ' An invalid id means no usable block table record was found under BlockName, so
                ' the definition must be loaded from the file.
                BlockObjID = BlockRecTableID(TrActLocal, AcadDoc.Database, BlockName, False)
                If Not BlockObjID.IsValid Then
                    'load the block from blockfile
                    If My.Computer.FileSystem.FileExists(FullFileName) Then
                        ' Below this application version the file is read into a side database. At
                        ' or above it, or when that read fails, the COM path further down is used
                        ' instead.
                        If TORTERIOAcConn.AcadApp_VersionDouble < 19 Then
                            'from blockfile into new blockfile-database-object
                            Dim dbTemp As Database = New Database(False, True)
                            Try
                                ' The file is opened with no sharing and code-page conversion
                                ' allowed, and the password is empty.
                                dbTemp.ReadDwgFile(FullFileName, System.IO.FileShare.None, True, "")
                                ' Database.Insert creates a block table record named BlockName
                                ' from the side database's model space. Passing False means the
                                ' source database is not preserved.
                                BlockObjID = AcadDoc.Database.Insert(BlockName, dbTemp, False)
                            Catch ex As System.Exception
                                Call MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex)
                            End Try
                            ' dbTemp is never Nothing at this point, so its input is closed and it
                            ' is disposed even when reading failed.
                            If Not dbTemp Is Nothing Then
                                dbTemp.CloseInput(True)
                                dbTemp.Dispose()
                                dbTemp = Nothing
                            End If

                        End If
                        ' COM fallback: used when the version check skipped the side-database path
                        ' or that path produced no valid id.
                        If Not BlockObjID.IsValid Then
                            Dim AcadDocCOM As Autodesk.AutoCAD.Interop.IAcadDocument = Nothing
                            Dim AcadBlkRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
                            Try
                                AcadDocCOM = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                                ' A temporary reference is inserted at the origin of model space
                                ' with scale 1 and rotation 0. Its only purpose is to bring the
                                ' definition into the block table; it is deleted below.
                                AcadBlkRef = AcadDocCOM.Database.ModelSpace.InsertBlock(New Double() {0, 0, 0}, FullFileName, 1, 1, 1, 0)
                            Catch ex As System.Exception
                                Call MessageAdd2("Error opening BlockFile ('" & FullFileName & "') into AcadDocCOM", ex, CriticalErrMsgType)
                            End Try
                            If Not AcadBlkRef Is Nothing Then
                                ' The record is first looked up by name. If that entry is erased,
                                ' the record is instead taken from the temporary reference, found
                                ' again by its handle.
                                BlockObjID = BlockTable(BlockName)
                                If BlockObjID.IsErased Then
                                    BlockObjID = CType(getObjectByHandle(TrActLocal, AcadDoc.Database, AcadBlkRef.Handle, OpenMode.ForRead), BlockReference).BlockTableRecord
                                End If

                                ' Deleting the temporary reference leaves only the loaded
                                ' definition in the drawing.
                                AcadBlkRef.Delete()
                            End If

                        End If
                    Else
                        Call MessageAdd2("File does not exist ('" & FullFileName & "')", , CriticalErrMsgType)

                    End If

                End If

                ' If no valid, non-erased definition exists by now, no reference is created and
                ' retVal stays empty.
                If BlockObjID.IsValid AndAlso Not BlockObjID.IsErased Then
                    Dim BlockRef As BlockReference = New BlockReference(InsPnt, BlockObjID)
                    BlockRef.ScaleFactors = ScaleXYZ
                    BlockRef.Rotation = Rotation
                    ' Without a usable layer id the reference goes to the database's current
                    ' layer, not to a layer taken from the target space.
                    If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                        BlockRef.LayerId = LayerObjID
                    Else
                        'for blockrefs default is not taking over layer of current insertion space
                        BlockRef.LayerId = AcadDoc.Database.Clayer
                    End If

                    'AppendEntity is BlockRec.BlockOrigin based; the x , the y has to be injected within this origin-space
                    'AppendEntity acts on write state of the Space as blockTableRecord
                    If Space Is Nothing Then
                        ' Space is ByRef, so when it is Nothing the caller's variable also
                        ' receives the model space record, opened for write here.
                        Space = getModelSpace(TrActLocal, AcadDoc.Database, OpenMode.ForWrite)
                    End If
                    ' The reference is appended before attributes are added, because
                    ' AppendAttribute needs an owner that is already in the database.
                    retVal = Space.AppendEntity(BlockRef)

                    'insert attributes
                    'move the attributes from the file-block
                    If IncludeAttRefs Then
                        ' The definition is opened with erased objects allowed, so entities marked
                        ' erased are also visited.
                        Dim blkTblRec As BlockTableRecord = TrActLocal.GetObject(BlockObjID, OpenMode.ForRead, True)
                        For Each attID As ObjectId In blkTblRec
                            Dim obj As Entity = TrActLocal.GetObject(attID, OpenMode.ForRead, True)
                            ' The comparison uses exact type names, so only plain
                            ' AttributeDefinition objects match. Constant definitions are skipped
                            ' and get no attribute reference.
                            If obj.GetType.ToString() = GetType(Autodesk.AutoCAD.DatabaseServices.AttributeDefinition).ToString AndAlso Not CType(obj, AttributeDefinition).Constant Then
                                Dim attDef As AttributeDefinition = obj
                                Dim attRef As AttributeReference = New AttributeReference()
                                ' BlockTransform already includes the insertion point, scale and
                                ' rotation set above. Attributes are placed accordingly, for
                                ' example at double distance for a scale of 2.
                                attRef.SetAttributeFromBlock(attDef, BlockRef.BlockTransform)
                                BlockRef.AttributeCollection.AppendAttribute(attRef)
                                TrActLocal.AddNewlyCreatedDBObject(attRef, True)
                            End If

                        Next

                    End If
                    ' The reference is registered with the transaction only after its attributes
                    ' are attached.
                    TrActLocal.AddNewlyCreatedDBObject(BlockRef, True)

                    ' A caller-owned transaction is not committed here; committing it is left to
                    ' the caller.
                    If TrAct Is Nothing Then
                        TrActLocal.Commit()
                    End If
                End If

                Finally
                ' Disposing a transaction this method started without committing it discards all
                ' changes made through it.
                If TrAct Is Nothing AndAlso Not TrActLocal Is Nothing Then
                    TrActLocal.Dispose()
                    TrActLocal = Nothing
                End If
                ' The lock is released only after the owned transaction has been disposed.
                If AcadDocLock IsNot Nothing Then
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
                End Try
            Else
                Call MessageAdd2("Could not initiate TransAction", , CriticalErrMsgType)
            End If  'if not TrActLocal Is Nothing Then

            Return retVal

        End Function


        ''' <summary>
        ''' Uniform scale: for example, 2.5 becomes Scale3d(2.5, 2.5, 2.5) before delegating to the
        ''' Scale3d overload.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, FullFileName As String, InsPnt As Point3d, LayerObjID As ObjectId, ScaleXYZ As Double, Rotation As Double, Optional IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As MsgTypes = 255) As ObjectId
            Dim Scale3d As Scale3d = New Scale3d(ScaleXYZ, ScaleXYZ, ScaleXYZ)
            Return BlockRefInsert(TrAct, AcadDoc, Space, FullFileName, InsPnt, LayerObjID, Scale3d, Rotation, IncludeAttRefs, CriticalErrMsgType)
        End Function

        ''' <summary>
        ''' Requires a caller transaction, a space record and a non-empty file name. The database
        ''' comes from Space, not from a document, so this also works on databases not open in the
        ''' editor.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, FullFileName As String, InsPnt As Point3d, LayerObjID As ObjectId, ScaleXYZ As Scale3d, Rotation As Double, Optional IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As MsgTypes = 255) As ObjectId
            Dim retVal As ObjectId = ObjectId.Null

            'real insert of a blockfile into a blocktableRecord

            If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso Not FullFileName Is Nothing AndAlso FullFileName.Length > 0 Then
                Dim db As Database = Space.Database

                Try
                    'remove the bug of a embedded "/" inside the blockname
                    Dim FullFileNameTmp As String = FullFileName.Replace("/", "\")

                    ' Forward slashes were turned into backslashes first, so "C:/lib/Door.dwg"
                    ' gives "Door". Unlike the Document overload, only .DWG is stripped:
                    ' "Frame.dwt" stays "Frame.dwt".
                    Dim BlockName As String = FullFileNameTmp.Substring(FullFileNameTmp.LastIndexOf("\"c) + 1)
                    If BlockName.ToUpper.EndsWith(".DWG") Then
                        BlockName = BlockName.Substring(0, BlockName.Length - 4)
                    End If
                    'insert possible block from file into blockTableRecord under the given space
                    Dim BlockTable As BlockTable = TrAct.GetObject(db.BlockTableId, OpenMode.ForRead)
                    Dim BlockObjID As ObjectId = Nothing

                    BlockObjID = BlockRecTableID(TrAct, db, BlockName, False)
                    If Not BlockObjID.IsValid Then
                        'load the block from blockfile
                        If My.Computer.FileSystem.FileExists(FullFileNameTmp) Then
                            'from blockfile into new blockfile-database-object
                            Dim dbTemp As Database = New Database(False, True)
                            Try
                                dbTemp.ReadDwgFile(FullFileNameTmp, System.IO.FileShare.None, True, "")
                                ' There is no COM fallback here. If Insert fails, the id stays
                                ' invalid and no reference is created.
                                BlockObjID = db.Insert(BlockName, dbTemp, False)
                            Catch ex As System.Exception
                                Call MessageAdd2("Error opening BlockFile ('" & FullFileNameTmp & "')", ex)
                            End Try
                            If Not dbTemp Is Nothing Then
                                dbTemp.CloseInput(True)
                                dbTemp.Dispose()
                                dbTemp = Nothing
                            End If

                        Else
                            ' A missing file is reported with the caller's message type; the
                            ' method then returns ObjectId.Null.
                            Call MessageAdd2("File does not exist ('" & FullFileNameTmp & "')", , CriticalErrMsgType)

                        End If

                    End If

                    If BlockObjID.IsValid AndAlso Not BlockObjID.IsErased Then
                        Dim BlockRef As BlockReference = New BlockReference(InsPnt, BlockObjID)
                        BlockRef.ScaleFactors = ScaleXYZ
                        BlockRef.Rotation = Rotation
                        ' Without a usable layer id, LayerId is left as the new entity has it; it
                        ' is not set to the current layer.
                        If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                            BlockRef.LayerId = LayerObjID
                        End If

                        Dim SpaceWork As BlockTableRecord = Space
                        ' The space is reopened for write only when it was passed in read-only. A
                        ' space that is already writable is used as it is.
                        If Not SpaceWork.IsWriteEnabled Then
                            SpaceWork = TrAct.GetObject(Space.ObjectId, OpenMode.ForWrite)
                        End If
                        retVal = SpaceWork.AppendEntity(BlockRef)

                        'insert attributes
                        If IncludeAttRefs Then
                            'move the attributes from the file-block
                            Dim blkTblRec As BlockTableRecord = TrAct.GetObject(BlockObjID, OpenMode.ForRead, True)
                            For Each attID In blkTblRec
                                Dim obj As Entity = TrAct.GetObject(attID, OpenMode.ForRead, True)
                                If obj.GetType.ToString() = GetType(Autodesk.AutoCAD.DatabaseServices.AttributeDefinition).ToString AndAlso Not CType(obj, AttributeDefinition).Constant Then
                                    Dim attDef As AttributeDefinition = obj
                                    Dim attRef As AttributeReference = New AttributeReference()
                                    attRef.SetAttributeFromBlock(attDef, BlockRef.BlockTransform)
                                    BlockRef.AttributeCollection.AppendAttribute(attRef)
                                    TrAct.AddNewlyCreatedDBObject(attRef, True)
                                End If

                            Next

                        End If
                        TrAct.AddNewlyCreatedDBObject(BlockRef, True)

                    End If

                Catch ex As System.Exception
                    ' Any exception during loading or inserting is reported and turns the result
                    ' into ObjectId.Null.
                    Call MessageAdd2("Unknown error inserting BlockReference", ex)
                    retVal = ObjectId.Null
                End Try


            Else
                ' Invalid parameters are always reported as MsgTypes.Err, whatever
                ' CriticalErrMsgType the caller chose.
                Call MessageAdd2("Error inserting BlockReference (parameters invalid)", , MsgTypes.Err)

            End If


            Return retVal

        End Function

        ''' <summary>
        ''' Unlike the file-name overload, FileName here is a drawing that contains a block
        ''' definition called Blockname. Only that definition is copied, not the whole drawing.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, Blockname As String, FileName As String, InsPnt As Point3d, LayerObjID As ObjectId, ScaleXYZ As Scale3d, Rotation As Double, Optional IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As MsgTypes = 255) As ObjectId
            Dim retVal As ObjectId = ObjectId.Null

            ' FileName itself is not validated here; only the transaction, the space and Blockname
            ' are.
            If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso Not Blockname Is Nothing AndAlso Blockname.Length > 0 Then
                Dim db As Database = Space.Database

                Try
                    Dim BlockTable As BlockTable = TrAct.GetObject(db.BlockTableId, OpenMode.ForRead)
                    Dim BlockObjID As ObjectId = Nothing

                    BlockObjID = BlockRecTableID(TrAct, db, Blockname, False)

                    If Not BlockObjID.IsValid Then
                        'insert possible block from file
                        If My.Computer.FileSystem.FileExists(FileName) Then

                            'taking the block definition via WblockCloneObjects
                            Dim dbTemp As Database = New Database(False, True)
                            Try
                                dbTemp.ReadDwgFile(FileName, System.IO.FileShare.None, True, "")
                                Dim IDCollection As ObjectIdCollection = New ObjectIdCollection

                                ' This transaction on the side database only reads, so it is
                                ' disposed by Using without a commit.
                                Using TrFile As Transaction = dbTemp.TransactionManager.StartTransaction()
                                Dim BlockTableFile As BlockTable = TrFile.GetObject(dbTemp.BlockTableId, OpenMode.ForRead)
                                ' If the file has no block of that name, nothing is cloned,
                                ' BlockObjID stays invalid and no message is written.
                                If BlockTableFile.Has(Blockname) Then
                                    IDCollection.Add(BlockTableFile(Blockname))

                                    '// Copy the blocks from the source drawing
                                    Dim idMap As IdMapping = New IdMapping
                                    ' The named record is cloned into the target block table.
                                    ' DuplicateRecordCloning.Ignore keeps any existing target
                                    ' record with the same name, and translation is not deferred.
                                    dbTemp.WblockCloneObjects(IDCollection, db.BlockTableId, idMap, DuplicateRecordCloning.Ignore, False)
                                    If Not idMap Is Nothing Then
                                        idMap.Dispose()
                                        idMap = Nothing
                                    End If

                                    'redefine the blockObjId
                                    BlockObjID = BlockRecTableID(TrAct, db, Blockname, False)

                                End If
                                End Using

                                dbTemp.CloseInput(True)

                            Catch ex As System.Exception
                                Call MessageAdd2("Error opening BlockFile ('" & FileName & "')", ex)
                            End Try
                            If Not dbTemp Is Nothing Then
                                dbTemp.CloseInput(True)
                                dbTemp.Dispose()
                                dbTemp = Nothing
                            End If

                        Else
                            Call MessageAdd2("File does not exist ('" & FileName & "')", , CriticalErrMsgType)

                        End If

                    End If

                    ' From here the steps match the file-name overload: write-enable the space,
                    ' append the reference, add attribute references, then register the reference.
                    If BlockObjID.IsValid AndAlso Not BlockObjID.IsErased Then
                        Dim BlockRef As BlockReference = New BlockReference(InsPnt, BlockObjID)
                        BlockRef.ScaleFactors = ScaleXYZ
                        BlockRef.Rotation = Rotation
                        If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then
                            BlockRef.LayerId = LayerObjID
                        End If

                        Dim SpaceWork As BlockTableRecord = Space
                        If Not SpaceWork.IsWriteEnabled Then
                            SpaceWork = TrAct.GetObject(Space.ObjectId, OpenMode.ForWrite)
                        End If
                        retVal = SpaceWork.AppendEntity(BlockRef)

                        'insert attributes
                        If IncludeAttRefs Then
                            'move the attributes from the file-block
                            Dim blkTblRec As BlockTableRecord = TrAct.GetObject(BlockObjID, OpenMode.ForRead, True)
                            For Each attID In blkTblRec
                                Dim obj As Entity = TrAct.GetObject(attID, OpenMode.ForRead, True)
                                If obj.GetType.ToString() = GetType(Autodesk.AutoCAD.DatabaseServices.AttributeDefinition).ToString AndAlso Not CType(obj, AttributeDefinition).Constant Then
                                    Dim attDef As AttributeDefinition = obj
                                    Dim attRef As AttributeReference = New AttributeReference()
                                    attRef.SetAttributeFromBlock(attDef, BlockRef.BlockTransform)
                                    BlockRef.AttributeCollection.AppendAttribute(attRef)
                                    TrAct.AddNewlyCreatedDBObject(attRef, True)
                                End If

                            Next

                        End If
                        ' The reference joins the caller's transaction, which must still be
                        ' committed by the caller for the insert to persist.
                        TrAct.AddNewlyCreatedDBObject(BlockRef, True)

                    End If

                Catch ex As System.Exception
                    Call MessageAdd2("Unknown error inserting BlockReference", ex)
                    retVal = ObjectId.Null
                End Try


            Else
                Call MessageAdd2("Error inserting BlockReference (parameters invalid)", , MsgTypes.Err)

            End If


            ' The result is ObjectId.Null for invalid parameters, a missing file or block, or any
            ' caught exception.
            Return retVal

        End Function


#End Region

    End Class

#End If
End Namespace
