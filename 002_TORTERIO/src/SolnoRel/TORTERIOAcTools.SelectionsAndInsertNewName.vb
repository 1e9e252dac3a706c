' Helpers for picking AutoCAD entities interactively, converting selections into id or object
' collections, clearing extended entity data, and inserting block references. The selection
' functions build a DXF type list and a layer pattern, pass them to getSelectionSet_ByObjectType,
' and keep only valid, unerased ids; they return Nothing instead of an empty collection. The
' conversion helpers open objects in a transaction supplied by the caller, so the returned objects
' are usable only while that transaction is open. BlockRecTableID resolves a block definition by
' name. BlockRefInsertNewName uses it first and imports the definition from a DWG file only when
' the lookup fails, then places a reference with its attributes.
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.PlottingServices

Imports Colors = Autodesk.AutoCAD.Colors
Imports Acad = Autodesk.AutoCAD.Interop
Imports AcadCommon = Autodesk.AutoCAD.Interop.Common
Imports AcColors = Autodesk.AutoCAD.Colors
Imports AcCmEntityColor = Autodesk.AutoCAD.Colors.EntityColor

Imports OrigElements_ObjEnum = TORTERIO.SolnoRel.TORTERIOAcTools.ElementExtractionType

Imports TORTERIOTools = TORTERIO.TORTERIOTools
Imports System.Runtime.CompilerServices

Namespace SolnoRel
Partial Public Class TORTERIOAcTools

#Region "About Selections / Filters"

    ''' <summary>
    ''' Returns the ids of curve-like entities the user picks, or Nothing when none qualify.
    ''' LayerNames must not be Nothing, since Trim is called on it; an empty or blank value becomes
    ''' the wildcard "*". With CheckClosed set, each id is opened for reading and kept only if it is
    ''' a Curve whose Closed flag is True, so regions and alignments are dropped in that mode unless
    ''' they derive from Curve.
    ''' </summary>
    Public Shared Function selectMultipleCurves(ByRef AcadDoc As Document, _
                                                ByVal MsgText As String, _
                                                ByVal LayerNames As String, _
                                                ByVal ModelSpaceOnly As Boolean, _
                                                ByVal CheckClosed As Boolean, _
                                                Optional ByVal includeSplines As Boolean = False, _
                                                Optional ByVal SelectManual As Boolean = True, _
                                                Optional ByVal includeRegions As Boolean = False, _
                                                Optional ByVal IncludeC3DAlignment As Boolean = False _
                                                ) As ObjectIdCollection

        Dim ObjIDColl As New ObjectIdCollection
        ' The transaction is used only to read objects for the closed test; it is disposed without
        ' Commit because nothing is changed.
        Dim TrAct As Transaction = AcadDoc.Database.TransactionManager.StartTransaction

        Dim LayerNamesAct As String = LayerNames.Trim
        If LayerNamesAct.Length = 0 Then LayerNamesAct = "*"

        '-----------------------------------------------------

        Dim FilterTypeDxfNames As String = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE"
        ' Optional types are appended to the comma-separated DXF list, e.g. includeSplines and
        ' includeRegions give "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE,SPLINE,REGION".
        If includeSplines = True Then FilterTypeDxfNames = FilterTypeDxfNames & ",SPLINE"
        If includeRegions = True Then FilterTypeDxfNames = FilterTypeDxfNames & ",REGION"
        If IncludeC3DAlignment = True Then FilterTypeDxfNames = FilterTypeDxfNames & ",AECC_ALIGNMENT"

        '-----------------------------------------------------

        Dim SelSet As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, FilterTypeDxfNames, LayerNamesAct, ModelSpaceOnly, SelectManual, vbCr & MsgText)
        ' A cancelled or empty selection yields Nothing or no ids; both fall through to the
        ' Nothing result below.
        If Not SelSet Is Nothing Then
            If SelSet.GetObjectIds.Length > 0 Then
                For Each ObjID As ObjectId In SelSet.GetObjectIds
                    If ObjID.IsValid = True AndAlso ObjID.IsErased = False Then
                        ' Without CheckClosed, ids are added without opening the objects, so any
                        ' type the filter let through is kept.
                        If CheckClosed = True Then
                            Dim AcadDbObject As DBObject = TrAct.GetObject(ObjID, OpenMode.ForRead)
                            If Not AcadDbObject Is Nothing Then
                                Dim Entity As Curve = TryCast(AcadDbObject, Curve)
                                If Not Entity Is Nothing Then
                                    If Entity.Closed = True Then
                                        ObjIDColl.Add(ObjID)
                                    End If
                                End If
                            End If
                        Else
                            ObjIDColl.Add(ObjID)
                        End If
                    End If
                Next
            End If
        End If

        If Not TrAct Is Nothing Then
            TrAct.Dispose()
            TrAct = Nothing
        End If

        '-----------------------------------------------------

        If Not ObjIDColl Is Nothing AndAlso ObjIDColl.Count = 0 Then
            ' Callers test the result against Nothing, not against Count = 0.
            ObjIDColl = Nothing
        End If
        selectMultipleCurves = ObjIDColl

    End Function

    ''' <summary>
    ''' Same flow as selectMultipleCurves, but the caller gives the DXF type list directly, manual
    ''' selection is always requested, and no closed check is made. The transaction opened here
    ''' reads nothing and is only disposed.
    ''' </summary>
    Public Shared Function selectMultipleObjectsByDXFName(ByRef AcadDoc As Document, _
                                                          ByVal MsgText As String, ByVal ObjectDxfNames As String, _
                                                          ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean) As ObjectIdCollection

        Dim ObjIDColl As New ObjectIdCollection
        Dim TrAct As Transaction = AcadDoc.Database.TransactionManager.StartTransaction

        Dim LayerNamesAct As String = LayerNames.Trim
        If LayerNamesAct.Length = 0 Then LayerNamesAct = "*"

        Dim SelSet As SelectionSet = Nothing
        ' The message is prefixed with a carriage return before it is passed on.
        SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, ObjectDxfNames, LayerNamesAct, ModelSpaceOnly, True, vbCr & MsgText)
        If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            For Each ObjID As ObjectId In SelSet.GetObjectIds
                If ObjID.IsValid = True AndAlso ObjID.IsErased = False Then
                    ObjIDColl.Add(ObjID)
                End If
            Next
        End If

        '-----------------------------------------------------

        If Not TrAct Is Nothing Then
            TrAct.Dispose()
            TrAct = Nothing
        End If

        ' An empty result is returned as Nothing, matching selectMultipleCurves.
        If Not ObjIDColl Is Nothing AndAlso ObjIDColl.Count = 0 Then
            ObjIDColl = Nothing
        End If
        selectMultipleObjectsByDXFName = ObjIDColl

    End Function


    ''' <summary>
    ''' Clears the extended data of one application from every entity in the collection through the
    ''' COM object of each entity. Returns False for Nothing, for an empty collection, or when any
    ''' step throws; entities that follow a failing one are then left unchanged.
    ''' </summary>
    Public Shared Function removeEEDs(ByRef DbObjs As DBObjectCollection, ByRef EEDAppName As String) As Boolean

        Dim ret As Boolean = False
        If Not DbObjs Is Nothing Then
            If DbObjs.Count > 0 Then
                Try
                    ' A single group code 1001 with the application name and no data after it is
                    ' passed to SetXData, which removes that application's data from the entity.
                    Dim ResBuf(0) As Short
                    Dim Values(0) As Object
                    ResBuf(0) = 1001
                    Values(0) = EEDAppName

                    ' The loop variable is typed Entity, so a non-entity DBObject in the
                    ' collection raises an exception that goes to the Catch.
                    For Each Obj As Entity In DbObjs
                        CType(Obj.AcadObject, AcadCommon.AcadEntity).SetXData(ResBuf, Values)
                    Next
                    ret = True

                Catch ex As System.Exception
                    ' The failure is reported through the messaging helper and does not propagate;
                    ' the caller sees only False.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Entfernen der Applikationsdaten von Element ('" & EEDAppName & "')", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                    ret = False
                End Try
            End If

        End If
        Return ret

    End Function

    ''' <summary>
    ''' Single-object form of removeEEDs using the same 1001-only buffer. The object must be an
    ''' entity, because its COM object is cast to AcadEntity. It must normally already be open for
    ''' write in a transaction for SetXData to succeed.
    ''' </summary>
    Public Shared Function removeEEDs(ByRef DbObj As DBObject, ByRef EEDAppName As String) As Boolean

        Dim ret As Boolean = False
        If Not DbObj Is Nothing Then
            Try
                Dim ResBuf(0) As Short
                Dim Values(0) As Object
                ResBuf(0) = 1001
                Values(0) = EEDAppName

                CType(DbObj.AcadObject, AcadCommon.AcadEntity).SetXData(ResBuf, Values)
                ret = True

            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Entfernen der Applikationsdaten von Element ('" & EEDAppName & "')", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                ret = False
            End Try
        End If
        Return ret

    End Function


    ''' <summary>
    ''' Copies all ids of a selection set into a new ObjectIdCollection. Returns Nothing for a
    ''' Nothing set or one with no ids; On Error Resume Next also hides any error while the
    ''' collection is built.
    ''' </summary>
    Public Shared Function SelectionSet_to_ObjectIDCollection(ByRef SelSet As SelectionSet) As ObjectIdCollection
        'Alle gültigen Objekte des Selection Sets in einer Liste von Objekt-IDs zwischenspeichern
        On Error Resume Next
        Dim ObjIDColl As ObjectIdCollection = Nothing
        If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            ObjIDColl = New ObjectIdCollection(SelSet.GetObjectIds)
        End If
        SelectionSet_to_ObjectIDCollection = ObjIDColl
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Opens every selected object in the caller's transaction with the given mode. An object that
    ''' fails to open is skipped silently, so the result can be an empty, non-Nothing collection.
    ''' The result is Nothing only when the transaction or the set is Nothing, or when the set has
    ''' no ids.
    ''' </summary>
    Public Shared Function SelectionSet_to_DBObjectCollection(ByRef SelSet As SelectionSet, ByRef TrAct As Transaction, ByVal OpenMode As OpenMode) As DBObjectCollection
        'Alle gültigen Objekte des Selection Sets in einer Liste von DBObjects zwischenspeichern
        Dim DbColl As DBObjectCollection = Nothing
        If Not TrAct Is Nothing AndAlso Not SelSet Is Nothing Then
            If SelSet.GetObjectIds.Length > 0 Then
                DbColl = New DBObjectCollection
                For Each SelObj As SelectedObject In SelSet
                    Try
                        ' The objects stay owned by TrAct; once it is committed or disposed they
                        ' must not be used.
                        Dim Obj As DBObject = TrAct.GetObject(SelObj.ObjectId, OpenMode)
                        DbColl.Add(Obj)
                    Catch ex As System.Exception
                    End Try
                Next
            End If
        End If
        Return DbColl
    End Function

    ''' <summary>
    ''' Same contract as SelectionSet_to_DBObjectCollection, but the input is an id collection, so
    ''' erased or invalid ids are not filtered before opening; they simply fail and are skipped.
    ''' </summary>
    Public Shared Function DBObjectIDCollection_to_DBObjectCollection(ByRef ObjIDCollection As ObjectIdCollection, ByRef TrAct As Transaction, ByVal OpenMode As OpenMode) As DBObjectCollection
        'Alle gültigen Objekte Objektcollection von Object-IDs in einer Liste von DBObjects zwischenspeichern
        Dim DbColl As DBObjectCollection = Nothing
        If Not TrAct Is Nothing AndAlso Not ObjIDCollection Is Nothing Then
            If ObjIDCollection.Count > 0 Then
                DbColl = New DBObjectCollection
                For Each ObjID As ObjectId In ObjIDCollection
                    Try
                        Dim Obj As DBObject = TrAct.GetObject(ObjID, OpenMode)
                        DbColl.Add(Obj)
                    Catch ex As System.Exception
                    End Try
                Next
            End If
        End If
        Return DbColl
    End Function

    ''' <summary>
    ''' Returns the id of a live block definition named BlockName, or ObjectId.Null when none is
    ''' found or when reading the table throws. The caller's transaction is used for every open and
    ''' is not committed here.
    ''' </summary>
    Public Shared Function BlockRecTableID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef BlockName As String, Optional ByVal extendedSearch As Boolean = False) As ObjectId

        Dim retID As ObjectId = ObjectId.Null

        Try
            ' The table is opened without erased records, and forceOpenOnLockedLayer is set.
            Dim AcadBlockTable As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True)
            Dim BtrID As ObjectId = ObjectId.Null

            If AcadBlockTable.Has(BlockName) Then
                Dim BtrID_A As ObjectId = AcadBlockTable(BlockName)
                ' When the name indexes an erased record, the whole table is scanned for a live
                ' record with the same name, compared case-insensitively, e.g. "Door" matches
                ' "DOOR".
                If BtrID_A.IsValid AndAlso BtrID_A.IsErased = False Then
                    retID = BtrID_A
                Else
                    For Each BtrID_A2 As ObjectId In AcadBlockTable
                        If BtrID_A2.IsValid AndAlso BtrID_A2.IsErased = False Then
                            Dim aBTR1 As BlockTableRecord = TrAct.GetObject(BtrID_A2, OpenMode.ForRead)
                            If Not aBTR1 Is Nothing Then
                                If String.Compare(aBTR1.Name, BlockName, True) = 0 Then
                                    retID = aBTR1.ObjectId
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                ' Extended search runs only when the name is absent from the table, and only on
                ' request.
                If extendedSearch = True Then
                    For Each BtrID_A2 As ObjectId In AcadBlockTable
                        If BtrID_A2.IsValid AndAlso BtrID_A2.IsErased = False Then
                            Dim aBTR1 As BlockTableRecord = TrAct.GetObject(BtrID_A2, OpenMode.ForRead)
                            ' Anonymous, proxy, external-reference and overlay records are never
                            ' returned by the extended search.
                            If aBTR1.IsAnonymous = True OrElse _
                                aBTR1.IsAProxy = True OrElse _
                                aBTR1.IsFromExternalReference = True OrElse _
                                aBTR1.IsFromOverlayReference = True Then
                                Continue For
                            End If

                            Dim Blockname_A As String = aBTR1.Name.ToUpper
                            ' For a name with a pipe, only the text after the first pipe is
                            ' compared. For example "SITE|DOOR" becomes "DOOR" and matches
                            ' BlockName "door"; "A|B|C" becomes "B".
                            If Blockname_A.Contains("|") = True Then
                                Blockname_A = Blockname_A.Split("|"c)(1)
                            End If
                            If Blockname_A = BlockName.ToUpper Then
                                retID = BtrID_A2
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As System.Exception
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Blockliste, Abfrage nach gültiger Blockdefinition", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End Try

        Return retID

    End Function

    ''' <summary>
    ''' Inserts a reference to block DestBlkName at InsPnt and returns its id, or ObjectId.Null when
    ''' no definition can be found or imported. If the name is not already defined, the definition
    ''' is read from FullFileName. Space is passed ByRef; when it is Nothing, the model space is
    ''' opened for write and handed back to the caller in this argument.
    ''' </summary>
    Public Shared Function BlockRefInsertNewName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, _
                                                 ByVal FullFileName As String, ByVal DestBlkName As String, ByVal InsPnt As Point3d, _
                                                 ByVal LayerObjID As ObjectId, ByVal ScaleXYZ As Scale3d, ByVal Rotation As Double, _
                                                 Optional ByVal IncludeAttRefs As Boolean = True) As ObjectId

        Dim retID As ObjectId
        Dim blockName As String = DestBlkName

        Dim DocLock As DocumentLock = Nothing
        Dim TransActLoc As Transaction = Nothing

        ' With no caller transaction, a local one is started and later committed and disposed
        ' here. The document is locked only when no transaction is active yet. With a caller
        ' transaction, nothing is committed or disposed here, and the caller must commit for the
        ' insert to persist.
        If TrAct Is Nothing Then
            If AcadDoc.Database.TransactionManager.NumberOfActiveTransactions = 0 Then
                DocLock = AcadDoc.LockDocument
            End If
            TransActLoc = AcadDoc.Database.TransactionManager.StartTransaction
        Else
            TransActLoc = TrAct
        End If

        Try
        If Not TransActLoc Is Nothing Then
            Dim AcadBlockTable As BlockTable = TransActLoc.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead, False, True)

            ' The plain lookup is used, without the extended search, so an import happens whenever
            ' the exact name has no live record.
            Dim BlkTbRecID As ObjectId = BlockRecTableID(TransActLoc, AcadDoc.Database, blockName)
            If BlkTbRecID.IsValid = False Then

                If My.Computer.FileSystem.FileExists(FullFileName) Then

                    ' A side database with no default drawing and no document is used, so the DWG
                    ' can be read without opening it in the editor.
                    Dim AcadDBLoc As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
                    Try
                        AcadDBLoc.ReadDwgFile(FullFileName, FileShare.None, True, "")
                        ' Database.Insert copies the whole side drawing into this drawing as a
                        ' block definition named blockName.
                        BlkTbRecID = AcadDoc.Database.Insert(blockName, AcadDBLoc, False)
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End Try

                    ' CloseInput(True) finishes reading the file before the side database is
                    ' disposed. This runs whether or not the import succeeded.
                    If TypeOf (AcadDBLoc) Is Autodesk.AutoCAD.DatabaseServices.Database Then
                        AcadDBLoc.CloseInput(True)
                        AcadDBLoc.Dispose()
                        AcadDBLoc = Nothing
                    End If

                    If BlkTbRecID.IsValid = False Then
                        'Versuch via COM-Schnittstelle, hin und wieder kann i.V. mit speziellen DWT-Dateien das COM-Problem helfen
                        Dim AcadDocCOM As Acad.IAcadDocument = Nothing
                        Dim LibriBlkRef As AcadCommon.AcadBlockReference = Nothing
                        Try
                            AcadDocCOM = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)

                            ' The COM fallback inserts the file into model space at the origin,
                            ' since the new array is all zeros, with scale 1 and rotation 0. The
                            ' result is only a temporary carrier for the definition.
                            LibriBlkRef = AcadDocCOM.Database.ModelSpace.InsertBlock(New Double(2) {}, FullFileName, 1.0, 1.0, 1.0, 0.0)
                        Catch ex As System.Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "') into AcadDocCOM", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                        End Try
                        If Not LibriBlkRef Is Nothing Then
                            If AcadBlockTable.Has(blockName) Then BlkTbRecID = AcadBlockTable(blockName)
                            ' If the name lookup yields no live record, the definition is taken
                            ' from the temporary reference instead.
                            If BlkTbRecID.IsValid = False OrElse BlkTbRecID.IsErased = True Then
                                BlkTbRecID = DirectCast(TORTERIOAcTools.getObjectByHandle(TransActLoc, AcadDoc.Database, LibriBlkRef.Handle, OpenMode.ForRead), BlockReference).BlockTableRecord
                            End If
                            ' The temporary reference is removed once the definition id has been
                            ' taken from it, so only the reference created below remains.
                            LibriBlkRef.Delete()
                        End If
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist ('" & FullFileName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End If

            End If

            ' This point is reached with an erased or invalid id when both import paths failed;
            ' nothing is then inserted and retID stays Null.
            If BlkTbRecID.IsValid AndAlso BlkTbRecID.IsErased = False Then

                'Block einfügen
                Dim BlkRef As New BlockReference(InsPnt, BlkTbRecID)
                ' Scale and rotation (in radians, e.g. PI / 2 for a quarter turn) are set before
                ' the attributes are built. BlockTransform, which positions each attribute, is
                ' derived from them.
                BlkRef.ScaleFactors = ScaleXYZ
                BlkRef.Rotation = Rotation
                ' A missing or erased layer falls back to the drawing's current layer.
                If LayerObjID.IsValid AndAlso LayerObjID.IsErased = False Then
                    BlkRef.LayerId = LayerObjID
                Else
                    BlkRef.LayerId = AcadDoc.Database.Clayer
                End If

                If Space Is Nothing Then
                    Space = TORTERIOAcTools.getModelSpace(TransActLoc, AcadDoc.Database, OpenMode.ForWrite)
                End If
                ' The reference gets its id and owner here, before its attributes are created and
                ' before it is registered with the transaction.
                retID = Space.AppendEntity(BlkRef)

                ' Each attribute definition of the block yields an attribute reference with the
                ' definition's default value, transformed to this insertion.
                If IncludeAttRefs = True Then
                    Dim BtRec2 As BlockTableRecord = TransActLoc.GetObject(BlkTbRecID, OpenMode.ForRead, True, True)
                    For Each BtRecID2 As ObjectId In BtRec2
                        Dim BtRecAtt2 As Entity = TransActLoc.GetObject(BtRecID2, OpenMode.ForRead, True, True)
                        ' The type names are compared, so only exact, non-constant AttributeDefinition
                        ' objects are copied, never derived types.
                        If BtRecAtt2.GetType().ToString = GetType(AttributeDefinition).ToString AndAlso Not DirectCast(BtRecAtt2, AttributeDefinition).Constant Then
                            Dim newAD As AttributeDefinition = BtRecAtt2
                            Dim newAF As AttributeReference = New AttributeReference
                            newAF.SetAttributeFromBlock(newAD, BlkRef.BlockTransform)
                            BlkRef.AttributeCollection.AppendAttribute(newAF)
                            TransActLoc.AddNewlyCreatedDBObject(newAF, True)
                        End If
                    Next
                End If

                'Änderung zur AddNewlyCreated in einem beliebigen Layout
                TransActLoc.AddNewlyCreatedDBObject(BlkRef, True)

                ' Only a local transaction is committed here; a caller's transaction is left for
                ' the caller to commit.
                If TrAct Is Nothing Then
                    TransActLoc.Commit()
                End If

            End If

        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not initiate TransAction", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        End If
        Finally
            ' The Finally block also runs on an exception, so a local transaction is disposed
            ' without Commit, which discards its changes, and the lock is released.
            If TrAct Is Nothing AndAlso Not TransActLoc Is Nothing Then
                TransActLoc.Dispose()
                TransActLoc = Nothing
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
        End Try

        ' Without an insertion, retID keeps the default ObjectId.Null, which callers can test with
        ' IsNull or IsValid.
        BlockRefInsertNewName = retID

    End Function

#End Region

End Class
End Namespace
