Namespace SolnoRel
Public Class TORTERIOAcadTools_BlockTools
    ''' <summary>
    ''' Redefines each ordinary block definition of AcadDocDB whose name matches a DWG file name
    ''' under DirName, replacing its contents with that file's model space. All replacements share
    ''' one transaction that is committed only after the loop. An exception escaping the loop
    ''' disposes the transaction uncommitted, which aborts every replacement made so far. When no
    ''' DWG file is found, the message is raised as critical or as a normal error according to
    ''' SendErrMessagesAsCritical, and no transaction is started.
    ''' </summary>
    Public Shared Sub BlockDefUpdate(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, DirName As String, SearchRecursive As Boolean, SendErrMessagesAsCritical As Boolean)
        'Purpose: Update BlockDefinitions in the given Drawing, using the values found in drawings (Blocks with same name)
        '         searched under DirName (SearchRecursive)
        '
        Dim DoIt As Boolean = True
        Dim ColRefs As Collection = Nothing

        'Find all DWG-files
        If DoIt Then
            ' getFileNames returns Nothing, not an empty collection, when the folder is missing or
            ' holds no DWG files, which is what the test below relies on.
            ColRefs = getFileNames(DirName, SearchRecursive)
            If ColRefs Is Nothing Then
                If SendErrMessagesAsCritical Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No DWG-files found in '" & DirName & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No DWG-files found in '" & DirName & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERROR, False, Nothing)
                End If
                DoIt = False
            End If
        End If

        'Loop through all BlockDefs in the Drawing
        If DoIt Then
            Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                TrAct = AcadDocDB.TransactionManager.StartTransaction
                ' Only the block table is read here; each definition is opened for read, and
                ' replaceBlockDef opens the entities it changes for write through this same
                ' transaction.
                Dim BtabRef As Autodesk.AutoCAD.DatabaseServices.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                For Each ObjId In BtabRef
                    Dim BtabRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(ObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    ' Layout records are model and paper space; the following tests drop
                    ' definitions coming from external references or overlays, anonymous
                    ' definitions and proxies, so only named local definitions are redefined.
                    If BtabRec.IsLayout Then Continue For
                    If BtabRec.IsFromExternalReference Then Continue For
                    If BtabRec.IsFromOverlayReference Then Continue For
                    If BtabRec.IsAnonymous Then Continue For
                    If BtabRec.IsAProxy Then Continue For

                    ' Keys in ColRefs are upper-cased file names without extension, so a
                    ' definition named 'Valve' matches a file 'VALVE.dwg' or 'valve.DWG', and the
                    ' item fetched is that file's full path.
                    Dim BlName As String = BtabRec.Name
                    'Find BlockName in Collection of Files
                    If ColRefs.Contains(BlName.ToUpper) Then
                        ' A False result means the error was already reported inside
                        ' replaceBlockDef; the loop continues with the next definition and the
                        ' transaction is still committed afterwards.
                        If replaceBlockDef(TrAct, BtabRec, CStr(ColRefs(BlName.ToUpper)), SendErrMessagesAsCritical) Then
                        Else
                            'return value is false if block was not replaced --> ignore
                        End If
                    End If
                Next

                ' Commit happens once, after all definitions, so no replaced definition becomes
                ' part of the drawing before the whole loop has run.
                TrAct.Commit()
            Catch ex As Exception

            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the entities of BlTabRec with copies of the model-space entities of SourceFileName.
    ''' It uses the caller's transaction TrAct for the destination and a separate transaction on a
    ''' side database for the source. Returns True on success; on an exception it reports the source
    ''' path and the exception (critical or normal per SendErrMessagesAsCritical) and returns False,
    ''' leaving the commit decision to the caller. The side database and its transaction are
    ''' disposed in Finally whenever they were created.
    ''' </summary>
    Private Shared Function replaceBlockDef(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlTabRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord, ByVal SourceFileName As String, SendErrMessagesAsCritical As Boolean) As Boolean
        Dim ReturnValue As Boolean = True

        Dim Db As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
        Dim TrActDb As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Try
            'Open Database in foreground
            Db = New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
            ' The side database has no default objects and no document. OpenTryForReadShare allows
            ' reading a file that is open elsewhere. It is read before anything is erased, so an
            ' unreadable file leaves the definition as it was.
            Db.ReadDwgFile(SourceFileName, Autodesk.AutoCAD.DatabaseServices.FileOpenMode.OpenTryForReadShare, True, Nothing)

            'Delete all Entities in BlockDefintion
            For Each EntId In BlTabRec
                ' Entities are opened for write through TrAct, so the erasures only take effect
                ' when the caller commits; invalid or already erased ids are skipped because
                ' opening an erased object for write fails.
                If EntId.IsValid Then
                    If EntId.IsErased = False Then
                        TrAct.GetObject(EntId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase()
                    End If
                End If
            Next

            'Get Database-Manager
            TrActDb = Db.TransactionManager.StartTransaction()
            'Get ModelSpace of Source-DWG
            Dim BlTabRecSource As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(TrActDb, Db, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

            'Get all units from model-space
            Dim ColObjSource As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
            ' Every entity id of the source model space is collected, so the new definition
            ' receives the whole model space of the source file rather than a selection.
            For Each EntId In BlTabRecSource
                ColObjSource.Add(EntId)
            Next

            'Use Wblock-clone to add model-space entities to Definition
            Dim IDMapping As New Autodesk.AutoCAD.DatabaseServices.IdMapping
            ' WblockCloneObjects copies the entities from the side database into the destination
            ' definition, together with the layers, styles and other records they reference.
            ' DuplicateRecordCloning.Ignore keeps any same-named record already in the destination
            ' drawing, so a layer 'WALL' keeps its local settings instead of those from the source
            ' file.
            Db.WblockCloneObjects(ColObjSource, BlTabRec.ObjectId, IDMapping, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.Ignore, False)

            'Close IDMapping-object
            If IDMapping IsNot Nothing Then
                ' The mapping is needed only during the clone and nothing reads it afterwards, so
                ' it is disposed right away.
                IDMapping.Dispose()
                IDMapping = Nothing
            End If

            'Test if Basepoint is different from 0,0,0 --> Move all Entities
            If Autodesk.AutoCAD.Geometry.Point3d.Origin.DistanceTo(Db.Insbase) > 0.00001 Then
                ' The source drawing's INSBASE becomes the new block origin: every cloned entity
                ' is shifted by the negated base point. For example, with INSBASE (100,50,0) an
                ' entity at (120,50,0) moves to (20,50,0). Base points within 0.00001 of the
                ' origin count as the origin and skip the shift.
                Dim MTrans As Autodesk.AutoCAD.Geometry.Matrix3d = Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(Db.Insbase.GetAsVector.Negate)

                ' The definition is reopened through TrAct so its entities, now including the
                ' clones, can be opened for write and displaced in the caller's transaction.
                Dim BlTabRecDest As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlTabRec.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                For Each EntId In BlTabRecDest
                    Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity = TrAct.GetObject(EntId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    Ent.TransformBy(MTrans)
                Next
            End If

            'Close Model-Space Database
            Db.CloseInput(True)
        Catch ex As Exception
            ' The severity follows the same flag BlockDefUpdate uses for its own messages, and the
            ' exception is passed along so its details reach the message.
            If SendErrMessagesAsCritical Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error replacing BlockDef from '" & SourceFileName & "'", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error replacing BlockDef from '" & SourceFileName & "'", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERROR, False, Nothing)
            End If

            ReturnValue = False
        Finally
            'Dispose Object
            If TrActDb IsNot Nothing Then
                ' The side-database transaction only read data and is disposed without Commit; it
                ' is released before the database it belongs to.
                TrActDb.Dispose()
                TrActDb = Nothing
            End If
            If Db IsNot Nothing Then
                Db.Dispose()
                Db = Nothing
            End If
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lists DWG files in DirName, optionally in all subfolders, as a Collection keyed by
    ''' upper-case file name without the '.DWG' extension, with the full path as item. For
    ''' 'Blocks\Sub\Valve.dwg' the key is 'VALVE'. When two files share a name, the one GetFiles
    ''' reports first is kept and later ones are skipped. Returns Nothing when the folder does not
    ''' exist or no file matched, so callers test for Nothing rather than Count.
    ''' </summary>
    Private Shared Function getFileNames(ByVal DirName As String, ByVal SearchRecursive As Boolean) As Collection
        'returns a collection of Files 
        '               String-keys    --> Filename without extention and in upper cases
        '               String-values  --> absolut path + filename

        Dim ReturnValue As New Collection

        If My.Computer.FileSystem.DirectoryExists(DirName) Then
            Dim FileListReadOnlyColl As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
            'get all file-paths in Directory (check for sub-Directories according to Input-parameter
            If SearchRecursive Then
                ' Both wildcard spellings are passed; if a path comes back more than once, the
                ' name check below keeps only its first occurrence.
                FileListReadOnlyColl = My.Computer.FileSystem.GetFiles(DirName, FileIO.SearchOption.SearchAllSubDirectories, {"*.DWG", "*.dwg"})
            Else
                FileListReadOnlyColl = My.Computer.FileSystem.GetFiles(DirName, FileIO.SearchOption.SearchTopLevelOnly, {"*.DWG", "*.dwg"})
            End If

            If FileListReadOnlyColl IsNot Nothing Then
                If FileListReadOnlyColl.Count > 0 Then
                    ' GetFileInfo(...).Name is the name with extension but without folder; it is
                    ' upper-cased so keys compare the same way as BlockDefUpdate's BlName.ToUpper.
                    For Each FullFilePath As String In FileListReadOnlyColl
                        'convert full file-path to just file-name (without extention --> BlockName and upper-case)
                        Dim BName As String = My.Computer.FileSystem.GetFileInfo(FullFilePath).Name.ToUpper

                        'Remove File-Extention (if DWG)
                        If BName.EndsWith(".DWG") Then BName = Left(BName, BName.Length - 4)

                        ' Collection.Add throws for a key that already exists, so the Contains
                        ' test both avoids that error and decides which file wins for a repeated
                        ' name.
                        If Not ReturnValue.Contains(BName) Then
                            ReturnValue.Add(FullFilePath, BName)
                        Else
                            'File-Name was found in other sub-directory
                            'Ignore file from Sub-Directory but leave in Root-path 
                        End If
                    Next
                End If
            End If
        End If

        If ReturnValue.Count = 0 Then ReturnValue = Nothing

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the ids of block references that insert BlTabRec directly and, for a dynamic block,
    ''' the references of its anonymous variant definitions. The result can be limited to references
    ''' owned by the space record SpaceID. When SpaceID is omitted it is ObjectId.Null, IsValid is
    ''' False and no space filter applies. Returns Nothing instead of an empty collection when
    ''' nothing matched or when TrAct or BlTabRec is Nothing.
    ''' </summary>
    Public Shared Function getBlockReferenceIDs(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlTabRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord, Optional SpaceID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing) As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        'returns a collection of ObjectIDs of all BlockReferences, that
        '      a) use the given BlockTableRecord
        '
        'If SpaceID was provided as well, then only references in the given Layout (ModelSpace or Paperspace-layout)
        'are considered

        Dim ReturnValue As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

        If TrAct IsNot Nothing AndAlso BlTabRec IsNot Nothing Then
            ' GetBlockReferenceIds(True, False) asks for direct references only, not references
            ' nested inside other blocks, and does not force validation of the returned ids.
            Dim CollIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = BlTabRec.GetBlockReferenceIds(True, False)

            If CollIDs IsNot Nothing Then
                For Each EntId As Autodesk.AutoCAD.DatabaseServices.ObjectId In CollIDs
                    'Skip on double ObjectIds
                    If ReturnValue.Contains(EntId) Then Continue For

                    ' Owner handles are compared, so a reference counts only when its owning block
                    ' table record (model space or one paper-space layout) is exactly SpaceID.
                    If SpaceID.IsValid Then
                        Dim BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(TrAct.GetObject(EntId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        If BlRef IsNot Nothing Then
                            If BlRef.OwnerId.Handle.Value = SpaceID.Handle.Value Then ReturnValue.Add(EntId)
                            BlRef.Dispose()
                        End If
                    Else
                        ReturnValue.Add(EntId)
                    End If
                Next
            End If

            ' Changing a dynamic property makes a reference point to an anonymous copy of the
            ' definition, so those references are found only by walking GetAnonymousBlockIds and
            ' collecting the references of each copy.
            If BlTabRec.IsDynamicBlock Then
                Dim CollBlTabRecIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = BlTabRec.GetAnonymousBlockIds()
                For Each BTrecId As Autodesk.AutoCAD.DatabaseServices.ObjectId In CollBlTabRecIDs
                    Dim BTrec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(BTrecId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                    'Get all BlockRefIDs for Anonymous-BTRec
                    Dim CollBrefId As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = BTrec.GetBlockReferenceIds(True, False)
                    If CollBrefId IsNot Nothing AndAlso CollBrefId.Count > 0 Then
                        For Each EntId As Autodesk.AutoCAD.DatabaseServices.ObjectId In CollBrefId
                            ' Erased ids and ids already collected in the direct pass are skipped,
                            ' so each reference appears once in the result.
                            If EntId.IsValid AndAlso Not EntId.IsErased AndAlso Not ReturnValue.Contains(EntId) Then
                                If SpaceID.IsValid Then
                                    Dim BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(TrAct.GetObject(EntId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                                    If BlRef IsNot Nothing Then
                                        If BlRef.OwnerId.Handle.Value = SpaceID.Handle.Value Then ReturnValue.Add(EntId)
                                        BlRef.Dispose()
                                    End If
                                Else
                                    ReturnValue.Add(EntId)
                                End If
                            End If
                        Next
                    End If
                    'Dispose BlockRecord
                    BTrec.Dispose()
                Next
            End If
        End If

        ' ReturnValue was created with New and is never set to Nothing before this point; the test
        ' only turns an empty result into Nothing for callers.
        If ReturnValue IsNot Nothing AndAlso ReturnValue.Count = 0 Then
            ReturnValue.Dispose()
            ReturnValue = Nothing
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Appends one attribute reference per non-constant attribute definition of BlDefID to the
    ''' block reference BlRefID. Each is positioned and filled with the definition's default text
    ''' through SetAttributeFromBlock, using the reference's BlockTransform. References already
    ''' present are not looked up, so calling it twice on the same block reference appends a second
    ''' set. Returns False when TrAct is Nothing, when an id is invalid or erased, or on an
    ''' exception, which is reported as a critical message.
    ''' </summary>
    Public Shared Function addAttributesFromBlockDef(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId, ByRef BlDefID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Boolean
        Dim ReturnValue As Boolean = False

        If TrAct IsNot Nothing Then
            If BlRefID.IsValid AndAlso Not BlRefID.IsErased AndAlso BlDefID.IsValid AndAlso Not BlDefID.IsErased Then
                Try
                    Dim AcBlDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlDefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim AcBlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrAct.GetObject(BlRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                    'open block in write mode
                    'add attributes for each attributedefinitions in the Symboltable 
                    'when exists it will jus get the value from the block
                    'get all entities of the block .
                    For Each ObjId In AcBlDef
                        'check whether they are valid
                        If ObjId.IsValid AndAlso Not ObjId.IsErased AndAlso ObjId.ObjectClass.DxfName = "ATTDEF" Then
                            'open the attribute def entity
                            Dim AcAttDef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = TrAct.GetObject(ObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                            ' Constant attributes are kept only in the definition and shown from
                            ' there, so no reference is created for them.
                            If AcAttDef.Constant Then Continue For
                            'create reference based on attribute definitions
                            Dim AcAttRef As New Autodesk.AutoCAD.DatabaseServices.AttributeReference
                            'set the attributer reference with values of the definition

                            AcAttRef.SetAttributeFromBlock(AcAttDef, AcBlRef.BlockTransform)

                            'Append the new created attributer definition to collection 
                            'and add this new object to tansaction manager
                            AcBlRef.AttributeCollection.AppendAttribute(AcAttRef)
                            ' Appending first gives the new attribute its owner;
                            ' AddNewlyCreatedDBObject then makes the transaction commit or abort
                            ' it together with the reference.
                            TrAct.AddNewlyCreatedDBObject(AcAttRef, True)
                        End If
                    Next
                    'returns successfully 
                    ReturnValue = True
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error adding attributes from block-defintion to block-reference", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
                    ReturnValue = False
                End Try
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Brings the attributes of BlRef in line with its definition and fills in values parsed from
    ''' AttValuesStr. Existing attribute references are found by tag through BlockRefGetAttRef and
    ''' reused, and only missing ones are created and appended, so repeated calls do not duplicate
    ''' attributes. SetAttributeFromBlock resets each attribute from its definition, so text for
    ''' tags not named in AttValuesStr goes back to the definition's default. BlRef is expected to
    ''' be in the database; insertBlockJig appends it before calling.
    ''' </summary>
    Public Shared Function updateAttributesFromBlockDef(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal AttValuesStr As String) As Boolean
        Dim ReturnValue As Boolean = False

        'Convert AttValues to dict<tag;value>
        Dim AttValues As New System.Collections.Generic.Dictionary(Of String, String)

        If Not String.IsNullOrEmpty(AttValuesStr) Then
            ' AttValuesStr is a list of TAG=Value entries joined by '|||'. For 'name=Pump
            ' 1|||Size= DN50|||note' the result is NAME -> 'Pump 1' and SIZE -> 'DN50'. Keys are
            ' upper-cased and values trimmed; entries without '=' are ignored, a repeated tag
            ' keeps its first value, and for 'A=b=c' only 'b' is taken.
            Dim CollStr As String() = Split(AttValuesStr, "|||")
            For Each Sett As String In CollStr
                If Sett.Contains("=") Then
                    Dim CollSubStr As String() = Split(Sett, "=")
                    If Not AttValues.ContainsKey(CollSubStr(0).ToUpper) Then AttValues.Add(CollSubStr(0).ToUpper, CollSubStr(1).Trim)
                End If
            Next
        End If

        Try
            ' The definition read is the record BlRef currently points to, which for a modified
            ' dynamic block is its anonymous variant.
            Dim AcBlDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

            'open block in write mode
            'add attributes for each attributedefinitions in the Symboltable 
            'when exists it will jus get the value from the block
            'get all entities of the block .
            For Each ObjId In AcBlDef
                'check whether they are valid
                If ObjId.IsValid AndAlso Not ObjId.IsErased AndAlso ObjId.ObjectClass.DxfName = "ATTDEF" Then
                    'open the attribute def entity
                    Dim AcAttDef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = TrAct.GetObject(ObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If AcAttDef.Constant Then Continue For

                    'Test if BlockRef already has AttributeRef
                    Dim WasFound As Boolean = True
                    ' ForWrite is requested so an existing attribute can be reset and given new
                    ' text in place.
                    Dim AcAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, AcAttDef.Tag, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    If AcAttRef Is Nothing Then
                        WasFound = False
                        'Create AttRef Object
                        AcAttRef = New Autodesk.AutoCAD.DatabaseServices.AttributeReference
                    End If

                    'set the attributer reference with values of the definition

                    AcAttRef.SetAttributeFromBlock(AcAttDef, BlRef.BlockTransform)
                    '
                    If AttValues.ContainsKey(AcAttRef.Tag.ToUpper) Then AcAttRef.TextString = AttValues.Item(AcAttRef.Tag.ToUpper)

                    ' Only newly created attributes are appended and registered with the
                    ' transaction; reused ones already belong to BlRef.
                    If Not WasFound Then
                        'Append the new created attributer reference to collection 
                        'and add this new object to tansaction manager
                        BlRef.AttributeCollection.AppendAttribute(AcAttRef)
                        TrAct.AddNewlyCreatedDBObject(AcAttRef, True)
                    End If
                End If
            Next
            'returns successfully 
            ReturnValue = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error adding attributes from block-defintion to block-reference", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
            ReturnValue = False
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Transaction-free variant used while dragging. For each attribute reference already paired
    ''' with its definition in AttList, it re-applies the definition with BlRef's current
    ''' BlockTransform and the tag values from AttValuesStr. This keeps the attributes following the
    ''' reference as it is moved, rotated or scaled. The references in AttList are used as given and
    ''' upgraded rather than fetched; nothing is created or appended here.
    ''' </summary>
    Public Shared Function updateAttributesFromBlockDef(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal AttValuesStr As String, ByRef AttList As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition)) As Boolean
        Dim ReturnValue As Boolean = False

        'Convert AttValues to dict<tag;value>
        Dim AttValues As New System.Collections.Generic.Dictionary(Of String, String)

        If Not String.IsNullOrEmpty(AttValuesStr) Then
            Dim CollStr As String() = Split(AttValuesStr, "|||")
            For Each Sett As String In CollStr
                If Sett.Contains("=") Then
                    Dim CollSubStr As String() = Split(Sett, "=")
                    If Not AttValues.ContainsKey(CollSubStr(0).ToUpper) Then AttValues.Add(CollSubStr(0).ToUpper, CollSubStr(1).Trim)
                End If
            Next
        End If

        For Each KeyValPair As KeyValuePair(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) In AttList
            Dim AcAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = KeyValPair.Key
            'Upgrade AttRef
            If Not AcAttRef.IsWriteEnabled Then
                ' UpgradeOpen switches an object opened for read to write; references still open
                ' for write since their creation skip this.
                AcAttRef.UpgradeOpen()
            End If

            'set the attributer reference with values of the definition
            AcAttRef.SetAttributeFromBlock(KeyValPair.Value, BlRef.BlockTransform)

            'check if Tag-Value was provided in Input-String
            If AttValues.ContainsKey(AcAttRef.Tag.ToUpper) Then AcAttRef.TextString = AttValues.Item(AcAttRef.Tag.ToUpper)

            'Adjust Alignement is needed
            If AcAttRef.Justify <> Autodesk.AutoCAD.DatabaseServices.AttachmentPoint.BaseLeft Then
                ' For any justification other than BaseLeft, the text is placed from its alignment
                ' point, so AdjustAlignment recomputes the placement against BlRef's database and
                ' the alignment point is then carried through BlRef.BlockTransform.
                AcAttRef.AdjustAlignment(BlRef.Database)
                AcAttRef.AlignmentPoint = AcAttRef.AlignmentPoint.TransformBy(BlRef.BlockTransform)
            End If
            'When dealing with MTextAttr neds to be handled seperately
            If AcAttRef.IsMTextAttribute Then
                ' A multiline attribute keeps its text in an embedded MText, which is refreshed
                ' here after the attribute's properties changed.
                AcAttRef.UpdateMTextAttribute()
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sets dynamic properties of BlRef from DynBlockValuesStr, written as Property=Value entries
    ''' joined by '|||' like the attribute strings. Each entry is handed to
    ''' BlockRefSetDynamicPropValue. Static blocks and an empty string leave BlRef untouched. BlRef
    ''' needs to be database resident, which is why insertBlockJig appends the reference before
    ''' calling this.
    ''' </summary>
    Public Shared Function updateDynamicBlockProperties(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal DynBlockValuesStr As String) As Boolean
        Dim ReturnValue As Boolean = True

        If BlRef.IsDynamicBlock Then
            If Not String.IsNullOrEmpty(DynBlockValuesStr) Then
                'create Dictionary with dyn-properties and values
                Dim DynBlockValues As New System.Collections.Generic.Dictionary(Of String, String)    'key = PropertyName / Value = PropertyValue
                Dim CollStr As String() = Split(DynBlockValuesStr, "|||")
                For Each Sett As String In CollStr
                    If Sett.Contains("=") Then
                        Dim CollSubStr As String() = Split(Sett, "=")
                        ' For 'Length=1200|||Visibility=Open' two calls are made, with
                        ' ('Length','1200') and ('Visibility','Open'). Names and values are passed
                        ' without trimming or upper-casing, and only the text between the first
                        ' and second '=' becomes the value.
                        TORTERIOAcTools.BlockRefSetDynamicPropValue(BlRef, CollSubStr(0), CollSubStr(1), False)
                    End If
                Next

            End If

        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Creates a reference of BlDefID at the origin and lets the user place it with the jig: a
    ''' point, then rotation and scale if asked. It fills attributes and dynamic properties from the
    ''' given strings. Returns the new reference's ObjectId, or ObjectId.Null on cancel, error or
    ''' invalid input. Rot and Scale are the starting rotation and scale factors. All database work
    ''' runs in the caller's TrAct; Commit and Dispose here only run when AppTrAct is set, so with
    ''' it False the caller commits and disposes.
    ''' </summary>
    Public Shared Function insertBlockJig(ByRef AcadDocED As Autodesk.AutoCAD.EditorInput.Editor, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef BlDefID As Autodesk.AutoCAD.DatabaseServices.ObjectId, Rot As Double, askForRot As Boolean, Scale As Autodesk.AutoCAD.Geometry.Scale3d, askForScale As Boolean, LayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId, Optional MsgStrINSPNT As String = "Einfügepunkt: ", Optional MsgStrROT As String = "Drehung: ", Optional MsgStrSCALE As String = "Skalierung: ", Optional AttValuesStr As String = "", Optional DynBlockValuesStr As String = "") As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim ReturnValue As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null

        If AcadDocED IsNot Nothing AndAlso BlDefID.IsValid AndAlso Not BlDefID.IsErased Then
            Dim DoIt As Boolean = True
            'Try to get Database from BlkMasterId (both from same drawing!)
            'The DB could also be obtain fromBtr Entity if it was passed as parameter !
            Dim Db As Autodesk.AutoCAD.DatabaseServices.Database = BlDefID.Database

            Dim TrActEmbedded As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim AppTrAct As Boolean = False
            Try
                TrActEmbedded = TrAct
                'If the Layer is OFF or FROZED, an error pop-up will appear 
                'Check for this and cancel the jig (user should set layer active before proceeding)

                'Set LayerId
                Dim LayId As Autodesk.AutoCAD.DatabaseServices.ObjectId = LayerID
                ' When LayerID is invalid or erased, the drawing's current layer (Db.Clayer) is
                ' used instead.
                If Not LayId.IsValid OrElse LayId.IsErased Then LayId = Db.Clayer
                'Test Layer
                Dim LayerTabRec As Autodesk.AutoCAD.DatabaseServices.LayerTableRecord = TrActEmbedded.GetObject(LayId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                ' Dragging on a layer that is off or frozen is refused up front with a critical
                ' message, and ReturnValue stays ObjectId.Null.
                If LayerTabRec.IsOff OrElse LayerTabRec.IsFrozen Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block-Insert/-Drag only works when layer for insertion is ON and THAWED", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
                    DoIt = False
                End If

                If DoIt Then
                    'Create block-reference, assign layer
                    Dim BlRefInsPnt As Autodesk.AutoCAD.Geometry.Point3d = Autodesk.AutoCAD.Geometry.Point3d.Origin
                    Dim BlkMasterId As Autodesk.AutoCAD.DatabaseServices.ObjectId = BlDefID
                    ' The reference starts at the origin; its real position comes from the jig's
                    ' first step.
                    Dim BlRef As New Autodesk.AutoCAD.DatabaseServices.BlockReference(BlRefInsPnt, BlDefID)
                    'Test if the BlRef has a dynamic Block (shogula and blockreference should be appended before the variables are updated)
                    'Find the matching Anonymous Block and assign to BlkMasterId
                    If BlRef.IsDynamicBlock Then
                        'Append Shogula
                        Dim Btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrActEmbedded.GetObject(Db.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        ' Dynamic properties can only be changed on a database-resident reference,
                        ' so it is appended to the current space (model space or the active
                        ' layout) before updateDynamicBlockProperties runs.
                        Btr.AppendEntity(BlRef)
                        TrActEmbedded.AddNewlyCreatedDBObject(BlRef, True)
                        updateDynamicBlockProperties(TrActEmbedded, BlRef, DynBlockValuesStr)
                        ' After the property changes, BlRef may point to an anonymous variant of
                        ' the definition; BlkMasterId follows it so attribute definitions are read
                        ' from the variant actually shown.
                        BlkMasterId = BlRef.BlockTableRecord
                    End If
                    ' Layer, scale and rotation are set before the jig is built, because its
                    ' constructor reads Rotation and ScaleFactors.X as its starting values.
                    BlRef.LayerId = LayId
                    BlRef.ScaleFactors = Scale
                    BlRef.Rotation = Rot

                    'to get No-Attributes the BlockRef should not initailly have attributes, id erherwise case empty attribs would be rmoved (printed in comman-line)
                    Dim AttLst As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) = New Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition)
                    ' Attribute references are pre-created only when values were supplied; with an
                    ' empty AttValuesStr the dragged reference carries no attributes and AttLst
                    ' stays empty.
                    If Not String.IsNullOrEmpty(AttValuesStr) Then
                        'Append Shogula

                        If Not BlRef.ObjectId.IsValid Then
                            ' A static block reaches this point outside the database; it is
                            ' appended now so attribute references can be added to it.
                            Dim Btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrActEmbedded.GetObject(Db.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            Btr.AppendEntity(BlRef)
                            TrActEmbedded.AddNewlyCreatedDBObject(BlRef, True)
                        End If

                        Dim BlDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrActEmbedded.GetObject(BlkMasterId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        For Each ObjId In BlDef
                            'check whether they are valid
                            If ObjId.IsValid AndAlso Not ObjId.IsErased AndAlso ObjId.ObjectClass.DxfName = "ATTDEF" Then
                                'open the attribute def entity
                                Dim AcAttDef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = TrActEmbedded.GetObject(ObjId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                If AcAttDef.Constant Then Continue For
                                'create reference based on attribute definitions
                                Dim AcAttRef As New Autodesk.AutoCAD.DatabaseServices.AttributeReference
                                'set the attributer reference with values of the definition

                                AcAttRef.SetAttributeFromBlock(AcAttDef, BlRef.BlockTransform)

                                'Append the new created attributer definition to collection 
                                'and add this new object to tansaction manager

                                BlRef.AttributeCollection.AppendAttribute(AcAttRef)
                                TrActEmbedded.AddNewlyCreatedDBObject(AcAttRef, True)

                                ' Each new reference is paired with its definition, so the jig can
                                ' re-apply the definition at every position, rotation and scale
                                ' without reopening anything.
                                AttLst.Add(AcAttRef, AcAttDef)
                            End If
                        Next
                    End If

                    ' doJIG returns True only when the user completed the drag steps; a cancel or
                    ' another non-OK status gives False and leads to the erase branch below.
                    If BlockRefJIG.doJIG(AcadDocED, BlRef, MsgStrINSPNT, MsgStrROT, MsgStrSCALE, askForRot, askForScale, AttValuesStr, AttLst) Then
                        'if user entered for Basepoint '@' Programm crashes here
                        'Use sep routine to update attribs (because Jig also uses it with doJIG
                        'Reason is, the JIG does not change the BlReg.ObjectID(returns invalid, because JIG cloned it)
                        'So add model-space first so that ObjectID.IsValid is True
                        If Not BlRef.ObjectId.IsValid Then
                            'Model-Space or Paperspace Drawings can end in an error --> so the end isValid test also leaves the BlockRef as non-valid
                            Dim Btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrActEmbedded.GetObject(Db.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            ' The jig works on this same BlRef object, so a static block dragged
                            ' without attribute values is still outside the database and is
                            ' appended now.
                            Btr.AppendEntity(BlRef)
                            TrActEmbedded.AddNewlyCreatedDBObject(BlRef, True)
                        End If

                        ' Runs again with the transaction so attributes missing from AttLst are
                        ' created and all tag values are set at the final position; on failure the
                        ' reference is erased and Null is returned.
                        If updateAttributesFromBlockDef(TrActEmbedded, BlRef, AttValuesStr) Then
                            'ReturnValue als bei Erfolg zuweisen
                            ReturnValue = BlRef.ObjectId

                            'Transaction nur dann committen, wenn diese Transaktion vom Programm selber erzeugt wurde --> AppTrAct
                            If AppTrAct Then TrActEmbedded.Commit()
                        Else
                            'BlockReference von der Anzeige wieder löschen
                            BlRef.Erase()
                        End If
                    Else
                        'in case a blockref was added auto
                        If BlRef.ObjectId.IsValid Then BlRef.Erase()
                    End If
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error inside JIG", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
                ' Assigning Nothing to an ObjectId yields ObjectId.Null.
                ReturnValue = Nothing
            Finally
                'Transaktion nur entsorgen, falls es eine mit Jig-Use erzeugte Transaktion gewesen ist
                If AppTrAct AndAlso TrActEmbedded IsNot Nothing Then
                    TrActEmbedded.Dispose()
                    TrActEmbedded = Nothing
                End If
            End Try
        Else
            ' Reached when the editor is Nothing or BlDefID is invalid or erased; no reference is
            ' created.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalid parameter values to call 'insertBlockJig'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgTypeERRORCRIT, False, Nothing)
            ReturnValue = Nothing
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' EntityJig that moves, rotates and scales one BlockReference in steps chosen by pJigMode.
    ''' Sampler reads the input for the current step, Update applies it to the entity and refreshes
    ''' the pre-created attributes, and doJIG runs one Drag per step, advancing pJigMode between
    ''' them.
    ''' </summary>
    Private Class BlockRefJIG
        Inherits Autodesk.AutoCAD.EditorInput.EntityJig
        Private pJigMode As Integer = 1     '0 = no Jig, 1 = Position, 2=Rotation, 3=Scale
        Private pPos As Autodesk.AutoCAD.Geometry.Point3d
        ''' <summary>
        ''' The angle picked in step 2 is added to this base, so a reference created with Rot
        ''' already set turns relative to that rotation.
        ''' </summary>
        Private pRotBase As Double = 0.0 'Rotation of existing Block
        Private pRot As Double = 0.0
        ''' <summary>
        ''' Current uniform scale, starting at the reference's X scale factor; step 3 replaces it
        ''' with the picked distance.
        ''' </summary>
        Private pScale As Double = 1.0
        Private pPntShowMsg As String = "Einfügepunkt: "
        Private pRotShowMsg As String = "Drehwinkel: "
        Private pScaleShowMsg As String = "Skalierung: "
        Private pAttValStr As String = ""
        ''' <summary>
        ''' Attribute references paired with their definitions, the same dictionary insertBlockJig
        ''' filled; Update re-applies them on each refresh.
        ''' </summary>
        Private pAttList As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) = Nothing

        Public Sub New(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, Optional ByVal PntShowMsg As String = "", Optional ByVal RotShowMsg As String = "", Optional ByVal ScaleShowMsg As String = "", Optional ByVal AttValuesStr As String = "", Optional ByRef AttList As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) = Nothing)
            'Constructor
            MyBase.New(BlRef)

            'Get Document and redefine location of btref according current user coordinate system
            Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            ' The reference is transformed by the current UCS so it is aligned with it; the
            ' rotation and scale read next are taken after this transform.
            BlRef.TransformBy(AcDoc.Editor.CurrentUserCoordinateSystem)

            pRotBase = BlRef.Rotation
            pScale = BlRef.ScaleFactors.X
            pAttValStr = AttValuesStr
            pAttList = AttList

            If Not String.IsNullOrEmpty(PntShowMsg) Then pPntShowMsg = PntShowMsg
            If Not String.IsNullOrEmpty(RotShowMsg) Then pRotShowMsg = RotShowMsg
            If Not String.IsNullOrEmpty(ScaleShowMsg) Then pScaleShowMsg = ScaleShowMsg
        End Sub

        Protected Overrides Function Update() As Boolean
            Dim ReturnValue As Boolean = True

            ' Entity is the BlockReference passed to the constructor, so Update changes that very
            ' object.
            Dim BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = Me.Entity
            Dim MakeDummyAtts As Boolean = False

            Select Case pJigMode
                Case 1 'Position
                    BlRef.Position = pPos
                    MakeDummyAtts = True
                Case 2 'Rotation
                    BlRef.Rotation = pRotBase + pRot
                    MakeDummyAtts = True
                Case 3 'Scale
                    ' A scale of zero or less is not applied, so the previous scale stays on
                    ' screen.
                    If pScale > 0.0 Then
                        BlRef.ScaleFactors = New Autodesk.AutoCAD.Geometry.Scale3d(pScale, pScale, pScale)
                        MakeDummyAtts = True
                    End If
                Case Else
                    ' Any other mode returns False, which tells the jig that nothing was updated.
                    ReturnValue = False
            End Select

            If MakeDummyAtts Then
                If pAttList IsNot Nothing Then TORTERIOAcadTools_BlockTools.updateAttributesFromBlockDef(BlRef, pAttValStr, pAttList)
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Prompts for the value of the current step and reports NoChange when it equals the last
        ''' one, so the jig redraws only when the input actually changes; Cancel ends the drag.
        ''' </summary>
        Protected Overrides Function Sampler(ByVal prompts As Autodesk.AutoCAD.EditorInput.JigPrompts) As Autodesk.AutoCAD.EditorInput.SamplerStatus
            Dim ReturnValue As Autodesk.AutoCAD.EditorInput.SamplerStatus = Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange

            Select Case pJigMode
                Case 1
                    Dim PntRes As Autodesk.AutoCAD.EditorInput.JigPromptPointOptions = New Autodesk.AutoCAD.EditorInput.JigPromptPointOptions(vbCrLf & pPntShowMsg)
                    Dim PntVal As Autodesk.AutoCAD.EditorInput.PromptPointResult = prompts.AcquirePoint(PntRes)

                    If PntVal.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.Cancel
                    ElseIf PntVal.Value.Equals(Me.pPos) Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange
                    Else
                        pPos = PntVal.Value
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.OK
                    End If
                Case 2
                    Dim pRotRes As New Autodesk.AutoCAD.EditorInput.JigPromptAngleOptions(vbCrLf & pRotShowMsg)
                    ' NullResponseAccepted allows Enter as an answer, and BasePoint at the
                    ' insertion point draws the angle from there.
                    pRotRes.DefaultValue = 0
                    pRotRes.UserInputControls = Autodesk.AutoCAD.EditorInput.UserInputControls.NullResponseAccepted
                    pRotRes.BasePoint = pPos
                    pRotRes.UseBasePoint = True
                    Dim pRotVal As Autodesk.AutoCAD.EditorInput.PromptDoubleResult = prompts.AcquireAngle(pRotRes)

                    If pRotVal.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.Cancel
                    ElseIf pRotVal.Value.Equals(pRot) Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange
                    Else
                        pRot = pRotVal.Value
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.OK
                    End If

                Case 3
                    Dim pScaleRes As New Autodesk.AutoCAD.EditorInput.JigPromptDistanceOptions(vbCrLf & pScaleShowMsg)
                    ' The distance from the insertion point to the cursor is used directly as the
                    ' uniform scale: with the cursor 2.5 units away, the block is drawn at scale
                    ' 2.5.
                    pScaleRes.BasePoint = pPos
                    pScaleRes.UseBasePoint = True
                    Dim pScaleVal As Autodesk.AutoCAD.EditorInput.PromptDoubleResult = prompts.AcquireDistance(pScaleRes)

                    If pScaleVal.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.Cancel
                    ElseIf pScaleVal.Value.Equals(pScale) Then
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange
                    Else
                        pScale = pScaleVal.Value
                        ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.OK
                    End If

                Case Else
                    ReturnValue = Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange
            End Select

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Runs the drag steps on BlRef. ReturnValue starts False and only an OK status sets it
        ''' True; Cancel, Error, Keyword or Other at any step stop at once with False. Exceptions
        ''' are caught and the value reached so far is returned.
        ''' </summary>
        Public Shared Function doJIG(ByRef AcadDocED As Autodesk.AutoCAD.EditorInput.Editor, ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal PntShowMsg As String, ByVal RotShowMsg As String, ByVal ScaleShowMsg As String, Optional ByVal askForRotation As Boolean = True, Optional ByVal askForScale As Boolean = False, Optional ByVal AttValuesStr As String = "", Optional ByRef AttList As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.AttributeReference, Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) = Nothing) As Boolean
            Dim ReturnValue As Boolean = False

            Try
                Dim BlRefJIG As New BlockRefJIG(BlRef, PntShowMsg, RotShowMsg, ScaleShowMsg, AttValuesStr, AttList)
                Dim DragRes As Autodesk.AutoCAD.EditorInput.PromptResult = Nothing

                While True
                    ' Each Drag call runs one step, during which AutoCAD calls Sampler and Update
                    ' repeatedly until the user confirms or cancels.
                    DragRes = AcadDocED.Drag(BlRefJIG)

                    Select Case DragRes.Status
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel
                            ReturnValue = False
                            Exit While
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.Error
                            ReturnValue = False
                            Exit While
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.Keyword
                            ReturnValue = False
                            Exit While
                        ' None and Modeless move on to the next step without changing ReturnValue,
                        ' so it keeps what the previous step set.
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.None
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.Modeless
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.OK
                            ReturnValue = True
                        Case Autodesk.AutoCAD.EditorInput.PromptStatus.Other
                            ReturnValue = False
                            Exit While
                        Case Else
                    End Select

                    ' Interlocked.Increment returns the new mode, and Math.Max of that value and
                    ' the new mode minus one is that new value, so cTest is simply the next step.
                    ' Disabled steps are skipped. With askForRotation False and askForScale True,
                    ' the mode goes 1 -> 2 -> 3 after the point and asks for scale. With both
                    ' False it runs on to 4 and the loop ends after the point alone.
                    Dim cTest As Integer = Math.Max(Threading.Interlocked.Increment(BlRefJIG.pJigMode), BlRefJIG.pJigMode - 1)
                    If cTest = 2 Then If Not askForRotation Then cTest = Math.Max(Threading.Interlocked.Increment(BlRefJIG.pJigMode), BlRefJIG.pJigMode - 1)
                    If cTest = 3 Then If Not askForScale Then cTest = Math.Max(Threading.Interlocked.Increment(BlRefJIG.pJigMode), BlRefJIG.pJigMode - 1)
                    ' Mode 4 means all requested steps are done.
                    If cTest = 4 Then
                        Exit While
                    End If
                End While
            Catch ex As Exception

            End Try

            Return ReturnValue
        End Function
    End Class
End Class
End Namespace
