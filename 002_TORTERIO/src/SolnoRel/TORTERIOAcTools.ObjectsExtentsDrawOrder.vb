' Computes the geometric extents of AutoCAD text attributes, entities and block references,
' resolves handles and object ids to database objects, reorders entities in a draw order table,
' and switches highlighting. getStringBorder builds a rectangle around an attribute's text, and
' getBlockRefExtents merges these rectangles into the block definition's extents while the block's
' transform is temporarily undone. Draw-order requests from the first setObjectDrawOrder overload
' collect in shared id collections and a shared document reference. They are applied either at
' once with DoNow or when the editor next becomes quiescent, through DrawOrder_DoNow, and the
' shared state is then cleared. Most methods log or swallow exceptions and return a default
' result.
#Region "Imports"

Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.SolnoRel.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOCommonTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOInputResults


#End Region

Namespace SolnoRel

	Partial Public Class TORTERIOAcTools
	#Region "TORTERIOAcTools / Eigenschaften"

#End Region

	#Region "TORTERIOAcTools / Funktionen (Global)"
	#Region "TORTERIOAcTools / Funktionen (Global) / Allgemeine Funktionen für die Arbeit in AutoCad"

		''' <summary>
		''' Returns a closed rectangle polyline that follows the text's own rotation, not an
		''' axis-aligned box. It returns Nothing for a null attribute, for text that is empty or
		''' only whitespace, and on error. The caller owns the polyline, which is not in the
		''' database; getBlockRefExtents disposes it after use.
		''' </summary>
		Public Shared Function getStringBorder(ByRef AttRefObj As AttributeReference) As Curve

			getStringBorder = Nothing

			Dim _attributeref As AttributeReference = AttRefObj
			Dim blnAttIsClone As Boolean = False
			Try
				Dim dblRotation As Double
				Dim objExt As Extents3d
				Dim dblWidth As Double

				If IsNothing(_attributeref) = True Then Exit Function
				If _attributeref.TextString.Trim().Length = 0 Then Exit Function

				'Aktives Attribut ggf. clonen , falls Datenbank nicht überschreibbar oder Element nicht änderbar
				If _attributeref.IsWriteEnabled = False Then
					_attributeref = _attributeref.Clone
					blnAttIsClone = True
				End If

				'intialize
				dblRotation = _attributeref.Rotation

				'Rotation prüfen und ggf. Attribut so drehen, dass Objekt horizontal ist
				If Not (dblRotation = 0) Then _attributeref.TransformBy(Matrix3d.Rotation(-dblRotation, New Vector3d(0, 0, 1), _attributeref.Position))

				' The extents are read only after the text has been rotated about its Position by
				' minus its rotation, so they are tight around horizontal text. For example, text
				' at 30 degrees is measured at 0 degrees and the box is turned back by 30 degrees
				' afterwards.
				objExt = _attributeref.GeometricExtents

				'correctur of false attribute-extensions for alignedmode
				dblWidth = objExt.MaxPoint.X - objExt.MinPoint.X
				' Applies only when the mode is not left and Position and AlignmentPoint share X
				' within 0.0001. The extents are then shifted left by half the width for center
				' and mid, or by the full width for right. Example: X from 10 to 20 gives a width
				' of 10, so TextCenter yields 5 to 15 and TextRight yields 0 to 10; other modes
				' are left as measured.
				If _attributeref.HorizontalMode <> 0 Then
					If Abs(_attributeref.Position.X - _attributeref.AlignmentPoint.X) < 0.0001 Then
						Select Case _attributeref.HorizontalMode
							Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid
								objExt = New Extents3d(
								New Point3d(objExt.MinPoint.X - (dblWidth / 2), objExt.MinPoint.Y, objExt.MinPoint.Z),
								New Point3d(objExt.MaxPoint.X - (dblWidth / 2), objExt.MaxPoint.Y, objExt.MaxPoint.Z)
								)
							Case TextHorizontalMode.TextRight
								objExt = New Extents3d(
								New Point3d(objExt.MinPoint.X - (dblWidth), objExt.MinPoint.Y, objExt.MinPoint.Z),
								New Point3d(objExt.MaxPoint.X - (dblWidth), objExt.MaxPoint.Y, objExt.MaxPoint.Z)
								)
						End Select
					End If
				End If

				' The vertices run counter-clockwise from the minimum corner, with zero bulge and
				' zero widths; Closed adds the edge from the last vertex back to the first.
				Dim _polyline As New Polyline()
				_polyline.AddVertexAt(0, New Point2d(objExt.MinPoint.X, objExt.MinPoint.Y), 0, 0, 0)
				_polyline.AddVertexAt(1, New Point2d(objExt.MaxPoint.X, objExt.MinPoint.Y), 0, 0, 0)
				_polyline.AddVertexAt(2, New Point2d(objExt.MaxPoint.X, objExt.MaxPoint.Y), 0, 0, 0)
				_polyline.AddVertexAt(3, New Point2d(objExt.MinPoint.X, objExt.MaxPoint.Y), 0, 0, 0)
				_polyline.Closed = True

				'Plinie und Originalattribut (sowie ggf Clone-Attribut) auf natürliche Textrotation drehen
				If Not (dblRotation = 0) Then
					' The same pivot is used as for the forward rotation, because rotating about
					' Position leaves Position in place. The polyline therefore lands exactly on
					' the rotated text, and a write-enabled original attribute returns to its
					' starting orientation.
					_polyline.TransformBy(Matrix3d.Rotation(dblRotation, New Vector3d(0, 0, 1), _attributeref.Position))
					_attributeref.TransformBy(Matrix3d.Rotation(dblRotation, New Vector3d(0, 0, 1), _attributeref.Position))
				End If

				'Rückgabewert zusammenbauen
				Return _polyline

			Catch ex As Exception
				' After an error the function returns the Nothing assigned at its start.
				TORTERIOMessaging.MessageAdd2("Error during calculation of AttributeReference-Border", ex, MsgTypes.Err, False, Nothing)
			Finally
				'Clone wieder verwerfen - das Original hat sich wieder selbst so gedreht, dass es noch seine ursprüngliche Richtung hat
				If blnAttIsClone Then _attributeref.Dispose()
			End Try

		End Function

		''' <summary>
		''' Picks the point AutoCAD places the text by: Position for baseline text that is left,
		''' aligned or fit, and AlignmentPoint for every other combination. For example, TextCenter
		''' on the baseline or TextLeft with TextTop both set AlignmentPoint. A null object is
		''' ignored.
		''' </summary>
		Public Shared Sub setPositionPoint(ByRef Obj As DBText, ByVal Pnt As Point3d)
			If IsNothing(Obj) Then Exit Sub
			If Obj.VerticalMode = TextVerticalMode.TextBase AndAlso ((Obj.HorizontalMode = TextHorizontalMode.TextLeft OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign) OrElse _
			Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
				Obj.Position = Pnt
			Else
				Obj.AlignmentPoint = Pnt
			End If
		End Sub
		''' <summary>
		''' Same Position/AlignmentPoint rule as the DBText overload, applied to an attribute
		''' definition.
		''' </summary>
		Public Shared Sub setPositionPoint(ByRef Obj As AttributeDefinition, ByVal Pnt As Point3d)
			If IsNothing(Obj) Then Exit Sub
			If Obj.VerticalMode = TextVerticalMode.TextBase AndAlso ((Obj.HorizontalMode = TextHorizontalMode.TextLeft OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign) OrElse _
			Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
				Obj.Position = Pnt
			Else
				Obj.AlignmentPoint = Pnt
			End If
		End Sub
		''' <summary>
		''' Same rule again, for an attribute reference inside a block.
		''' </summary>
		Public Shared Sub setPositionPoint(ByRef Obj As AttributeReference, ByVal Pnt As Point3d)
			If IsNothing(Obj) Then Exit Sub
			If Obj.VerticalMode = TextVerticalMode.TextBase AndAlso ((Obj.HorizontalMode = TextHorizontalMode.TextLeft OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign) OrElse _
			Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
				Obj.Position = Pnt
			Else
				Obj.AlignmentPoint = Pnt
			End If
		End Sub


		''' <summary>
		''' Forwards the entity's COM object to the interop overload, so both overloads share one
		''' bounding-box path. A null entity, or a failure that is logged as Info, gives False.
		''' </summary>
		Shared Function getObjectExtents(ByRef Ent As Entity, ByRef RetPntMin As Point3d, ByRef RetPntMax As Point3d) As Boolean
			getObjectExtents = False
			Try
				If IsNothing(Ent) = False AndAlso Not Ent Is Nothing Then
					Return getObjectExtents(CType(Ent.AcadObject, Autodesk.AutoCAD.Interop.Common.AcadEntity), RetPntMin, RetPntMax)
				End If
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, MsgTypes.Info, False, Nothing)
			End Try
		End Function
		''' <summary>
		''' Returns True and fills both points only when a bounding box was obtained; on False the
		''' ByRef points keep whatever the caller passed in.
		''' </summary>
		Shared Function getObjectExtents(ByRef Ent As Autodesk.AutoCAD.Interop.Common.AcadEntity, ByRef RetPntMin As Point3d, ByRef RetPntMax As Point3d) As Boolean
			getObjectExtents = False
			Try
				If IsNothing(Ent) = False AndAlso Not Ent Is Nothing Then
					Dim objPntMin As Object = Nothing
					Dim objPntMax As Object = Nothing
					' GetBoundingBox hands back each corner as an Object that holds a
					' three-element Double array (X, Y, Z), which is cast before use.
					Ent.GetBoundingBox(objPntMin, objPntMax)
					Dim dblPntMin() As Double = CType(objPntMin, Double())
					Dim dblPntMax() As Double = CType(objPntMax, Double())
					' A box whose minimum lies above 1e70 and whose maximum lies below -1e70 on
					' all three axes is inverted. It is treated as having no extents and returns
					' False without touching the output points.
					If dblPntMin(0) > 1.0E+70 AndAlso _
					dblPntMin(1) > 1.0E+70 AndAlso _
					dblPntMin(2) > 1.0E+70 AndAlso _
					dblPntMax(0) < -1.0E+70 AndAlso _
					dblPntMax(1) < -1.0E+70 AndAlso _
					dblPntMax(2) < -1.0E+70 Then
						Return False
					End If
					RetPntMin = New Point3d(dblPntMin)
					RetPntMax = New Point3d(dblPntMax)
					getObjectExtents = True
				End If
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, MsgTypes.Info, False, Nothing)
			End Try
		End Function

        ''' <summary>
        ''' Passes the entity to AcadVersionSpecific and returns its result unchanged.
        ''' </summary>
        Public Shared Function getAcadOrigExtents3D(ByRef Ent As Entity) As Extents3d
            Return AcadVersionSpecific.getAcadOrigGeomExtents3D(Ent)
        End Function

		''' <summary>
		''' Takes the attribute-aware route only if the flag is set, the block has attributes, and
		''' it is new or modified and open for write. Every other case uses the COM bounding box.
		''' The return value is True only when the output points were set.
		''' </summary>
		Shared Function getBlockRefExtents(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal doAttRefAlignmentWorkaround As Boolean, ByRef RetPntMin As Point3d, ByRef RetPntMax As Point3d, Optional isErrorCritical As Boolean = True) As Boolean
			getBlockRefExtents = False

			Try
				If doAttRefAlignmentWorkaround AndAlso Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
					If (BlRef.IsNewObject OrElse BlRef.IsModified) AndAlso BlRef.IsWriteEnabled Then

						' The saved transform is undone before measuring so that the definition
						' extents and the attribute borders share the block's own coordinate
						' system. The union is mapped back with the same matrix. If a later step
						' fails, the block transform is still compared with the saved one and
						' reapplied after the inner Catch, so the block is not left in definition
						' space.
						Dim oldtransform = BlRef.BlockTransform
						Dim objExt As Extents3d
						Dim objId As ObjectId
						Dim attref As AttributeReference
						Dim _attborder As Curve
						Try

							'Transformation zurück drehen, da sonst die Attribute nicht gezeichnet werden
							BlRef.TransformBy(oldtransform.Inverse)

							' The definition's extents start the union, and each attribute border
							' is added to them.
							objExt = BlockDefExtents2(TrAct, BlRef.BlockTableRecord, False, isErrorCritical)

							For Each objId In BlRef.AttributeCollection
								' Attributes are opened through the database's top transaction
								' rather than TrAct. Their IsWriteEnabled state decides whether
								' getStringBorder works on a clone.
								attref = DirectCast(BlRef.Database.TransactionManager.TopTransaction.GetObject(objId, OpenMode.ForRead, False, True), AttributeReference)
								_attborder = getStringBorder(attref)
								' Blank attributes produce no border and add nothing; each border
								' is disposed once its extents are merged because it is never
								' added to the database.
								If Not _attborder Is Nothing Then
									objExt.AddExtents(_attborder.GeometricExtents)
									_attborder.Dispose()
								End If
								_attborder = Nothing
							Next

							' Maps the union back into world coordinates with the block's original
							' transform.
							objExt.TransformBy(oldtransform)
							RetPntMin = objExt.MinPoint
							RetPntMax = objExt.MaxPoint
							getBlockRefExtents = True
						Catch ex As Exception
							TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, MsgTypes.Err, False, Nothing)
						End Try
						'Transformation wieder aufbringen
						If Not BlRef.BlockTransform.IsEqualTo(oldtransform) Then BlRef.TransformBy(oldtransform)
					Else
						' New or modified blocks that are not write-enabled cannot be transformed,
						' so they fall back to the bounding box.
						getBlockRefExtents = getObjectExtents(CType(BlRef, Entity), RetPntMin, RetPntMax)
					End If
				Else
					getBlockRefExtents = getObjectExtents(CType(BlRef, Entity), RetPntMin, RetPntMax)
				End If
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, MsgTypes.Err, False, Nothing)
			End Try
		End Function

		Shared Function getBlockRefExtentsWithoutAttReferences(ByRef BlRef As BlockReference, ByRef RetPntMin As Point3d, ByRef RetPntMax As Point3d) As Boolean
			'This function works around an AutoCAD bug in which the position of the alignment point of an AttReference
			'is not calculated properly. For this purpose, a copy of the selected BlockReference is made which has no
			'AttReference objects in its AttributeCollection; a new geometric extent is calculated on that. After this
			'getBlockRefExtents is to be called, which will attempt to calculate and incorporate the AttReference 
			'geometric extents. If only the original geometric extents are desired, this function may be used alone.
			'(Fonction que nous avons créé pour corriger un bug le l'autocad )

			getBlockRefExtentsWithoutAttReferences = False

			Dim CopyBlRef As BlockReference = Nothing
			Try

				' The temporary copy uses the same block table record and the same transform but
				' is never added to the database and has no attributes. Its GeometricExtents
				' therefore cover only the definition geometry, and Finally disposes it.
				CopyBlRef = New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
                CopyBlRef.BlockTransform = BlRef.BlockTransform

				Dim ext As Extents3d = CopyBlRef.GeometricExtents
				RetPntMin = ext.MinPoint
				RetPntMax = ext.MaxPoint

				getBlockRefExtentsWithoutAttReferences = True
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, MsgTypes.Err, False, Nothing)
			Finally
				If Not CopyBlRef Is Nothing Then
					CopyBlRef.Dispose()
					CopyBlRef = Nothing
				End If
			End Try
		End Function

	#End Region
	#Region "TORTERIOAcTools / Funktionen (Global) / Funktionen zum suchen von Objekten in den Datenbanken"

		''' <summary>
		''' Prefixes "&amp;h" so the text is read as hexadecimal, for example "1F" becomes 31. A
		''' string that cannot be converted is skipped by On Error Resume Next, and the default
		''' ObjectId is returned.
		''' </summary>
		Shared Function getObjectIDByHandle(ByRef AcadDocDB As Database, ByVal HandleStr As String) As ObjectId
			On Error Resume Next
			getObjectIDByHandle = getObjectIDByHandle(AcadDocDB, CType("&h" & HandleStr, Long))
			On Error GoTo 0
		End Function
		''' <summary>
		''' An unknown handle leaves the result at ObjectId.Null, and any exception is swallowed
		''' with the same result.
		''' </summary>
		Shared Function getObjectIDByHandle(ByRef AcadDocDB As Database, ByVal HandleLng As Long) As ObjectId
			getObjectIDByHandle = ObjectId.Null
			Try
				Dim objhandel = New Handle(HandleLng)
				Dim objid = ObjectId.Null
				If AcadDocDB.TryGetObjectId(objhandel, objid) Then getObjectIDByHandle = objid
			Catch ex As Exception
			End Try
		End Function

		''' <summary>
		''' When no transaction is passed, a temporary one is started and disposed in Finally
		''' without a commit; a passed transaction stays open for the caller. Only valid, non-erased
		''' ids are opened, and an error returns Nothing.
		''' </summary>
		<Obsolete("Invalid usage of TransAction for BricsCAD")> _
		Shared Function getObjectByHandle(ByRef ActiveTransAction As Transaction, ByRef AcadDocDB As Database, ByVal HandleStr As String, ByVal OpenMode As OpenMode) As DBObject
			getObjectByHandle = Nothing
			Dim TrAct As Transaction = Nothing
			Try
				If IsNothing(ActiveTransAction) Then
					TrAct = AcadDocDB.TransactionManager.StartTransaction()
				Else
					TrAct = ActiveTransAction
				End If

				Dim ObjID = getObjectIDByHandle(AcadDocDB, HandleStr)

				If ObjID.IsValid AndAlso ObjID.IsErased = False Then getObjectByHandle = TrAct.GetObject(ObjID, OpenMode)
			Catch ex As Exception
			Finally
				If IsNothing(ActiveTransAction) AndAlso Not IsNothing(TrAct) Then
					TrAct.Dispose() : TrAct = Nothing
				End If
			End Try
		End Function
		''' <summary>
		''' Requires a transaction; a Nothing transaction throws inside the Try and the result is
		''' Nothing.
		''' </summary>
		Shared Function getObjectByHandle(ByRef ActiveTransAction As Transaction, ByRef AcadDocDB As Database, ByVal HandleLng As Long, ByVal OpenMode As OpenMode) As DBObject
			getObjectByHandle = Nothing
			Try
				Dim ObjID = getObjectIDByHandle(AcadDocDB, HandleLng)

				If ObjID.IsValid AndAlso ObjID.IsErased = False Then getObjectByHandle = ActiveTransAction.GetObject(ObjID, OpenMode)
			Catch ex As Exception
				getObjectByHandle = Nothing
			Finally
			End Try
		End Function

		''' <summary>
		''' Opens with openErased and forceOpenOnLockedLayer both True, so erased objects and
		''' objects on locked layers are returned. It uses the same temporary-transaction pattern as
		''' the handle lookup.
		''' </summary>
		<Obsolete("Invalid usage of TransAction for BricsCAD")> _
		Shared Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjectID As ObjectId, ByVal OpenMode As OpenMode) As DBObject
			getObjectByObjectID = Nothing

			If Not ObjectID.IsValid Then Exit Function

			Dim ActiveTransAction As Transaction = Nothing
			Try
				If IsNothing(TrAct) Then
					ActiveTransAction = ObjectID.Database.TransactionManager.StartTransaction()
				Else
					ActiveTransAction = TrAct
				End If

				getObjectByObjectID = ActiveTransAction.GetObject(ObjectID, OpenMode, True, True)
			Catch ex As Exception
			Finally
				If IsNothing(TrAct) AndAlso Not IsNothing(ActiveTransAction) Then
					ActiveTransAction.Dispose() : ActiveTransAction = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' A DBObject that is not an Entity fails the implicit cast, which On Error Resume Next
		''' skips, so the result stays Nothing.
		''' </summary>
		Shared Function getEntityByObjectID(ByRef TrAct As Transaction, ByVal ObjectID As ObjectId, ByVal OpenMode As OpenMode) As Entity
			getEntityByObjectID = Nothing

			On Error Resume Next
			If ObjectID.IsValid Then getEntityByObjectID = getObjectByObjectID(TrAct, ObjectID, OpenMode)
			On Error GoTo 0
		End Function

		''' <summary>
		''' Returns the entry's ObjectId, or the default ObjectId when the dictionary is null, empty
		''' or lacks the key.
		''' </summary>
		Public Shared Function getDBDictSubelement(ByVal DBDict As DBDictionary, ByVal Key As String) As ObjectId
			getDBDictSubelement = Nothing

			If IsNothing(DBDict) OrElse DBDict.Count <= 0 Then Exit Function

			If CType(DBDict, IDictionary).Contains(Key) Then getDBDictSubelement = DBDict.GetAt(Key)
		End Function

	#End Region
	#Region "TORTERIOAcTools / Funktionen (Global) / setObjectDrawOrder"

		''' <summary>
		''' Queues the id for bottom or top and, on the first queued id, attaches DrawOrder_DoNow to
		''' the editor's quiescent event. For example, three calls with DoNow False queue three ids
		''' under one handler. When the editor goes idle, all three are moved in one transaction and
		''' the queue is cleared. The function always returns True.
		''' </summary>
		Shared Function setObjectDrawOrder(ByRef AcadDoc As Document, ByRef ObjID As ObjectId, Optional ByVal ToBottom As Boolean = True, Optional ByVal DoNow As Boolean = False, Optional ByVal LockDocument As Boolean = True) As Boolean
			On Error Resume Next
			setObjectDrawOrder = True

			'Items zur Liste hinzufügen
			If IsNothing(pDrawOrderMoveUp_EntColl) Then pDrawOrderMoveUp_EntColl = New ObjectIdCollection()
			If IsNothing(pDrawOrderMoveDown_EntColl) Then pDrawOrderMoveDown_EntColl = New ObjectIdCollection()
			' Invalid or erased ids are not queued, so the ObjectId.Null passed by DrawOrder_DoNow
			' only triggers the flush.
			If ObjID.IsValid AndAlso ObjID.IsErased = False Then
				If ToBottom Then
					pDrawOrderMoveDown_EntColl.Add(ObjID)
				Else
					pDrawOrderMoveUp_EntColl.Add(ObjID)
				End If
			End If

			'prüfen ob DoNow-Event-Handler aufgehängt ist
			If IsNothing(pAcadDoc) Then
				' The handler is attached only while no document is stored. Later calls that pass
				' another document still flush into the stored one.
				If pDrawOrderMoveUp_EntColl.Count > 0 OrElse pDrawOrderMoveDown_EntColl.Count > 0 Then
					pAcadDoc = AcadDoc
					AddHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
				End If
			End If

			'Gleich ausführen wenn der Event-Handler noch nicht aufgerufen wurde
			If DoNow AndAlso IsNothing(pAcadDoc) = False Then
				If pDrawOrderMoveUp_EntColl.Count > 0 OrElse pDrawOrderMoveDown_EntColl.Count > 0 Then
					Dim _acadDocLock As DocumentLock
					_acadDocLock = Nothing
					' The lock is taken only when requested; DrawOrder_DoNow always requests it
					' because the event fires outside any command.
					If LockDocument Then _acadDocLock = pAcadDoc.LockDocument

					Dim TrAc = pAcadDoc.Database.TransactionManager.StartTransaction
					' Always works on the model space of the stored document's database.
					Dim tmBlkRec = getModelSpace(TrAc, pAcadDoc.Database, OpenMode.ForRead)
					If Not tmBlkRec Is Nothing Then
						If tmBlkRec.DrawOrderTableId.IsValid Then
							Dim objDraworder As DrawOrderTable = DirectCast(TrAc.GetObject(tmBlkRec.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
							If Not objDraworder Is Nothing Then
								' Bottom moves run before top moves, so an id queued in both
								' directions ends on top.
								If pDrawOrderMoveDown_EntColl.Count > 0 Then
									objDraworder.MoveToBottom(pDrawOrderMoveDown_EntColl)
								End If
								If pDrawOrderMoveUp_EntColl.Count > 0 Then
									objDraworder.MoveToTop(pDrawOrderMoveUp_EntColl)
								End If
								objDraworder = Nothing
							End If
						End If
					End If

					' Under On Error Resume Next a failed step falls through, so the commit and
					' the lock release are still reached.
					If Not IsNothing(TrAc) Then
						TrAc.Commit()
						TrAc.Dispose()
						TrAc = Nothing
					End If
					If Not IsNothing(_acadDocLock) Then
						_acadDocLock.Dispose()
						_acadDocLock = Nothing
					End If
				End If
			End If

			' Any DoNow call clears the queues and removes the handler, even if nothing was
			' applied, so the next request starts fresh collections.
			If DoNow Then
				pDrawOrderMoveDown_EntColl.Dispose() : pDrawOrderMoveDown_EntColl = Nothing
				pDrawOrderMoveUp_EntColl.Dispose() : pDrawOrderMoveUp_EntColl = Nothing
				If Not IsNothing(pAcadDoc) Then RemoveHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
				pAcadDoc = Nothing
			End If
			On Error GoTo 0
		End Function
		''' <summary>
		''' Detaches itself before flushing so that one quiescent event applies the queue exactly
		''' once.
		''' </summary>
		Shared Sub DrawOrder_DoNow(ByVal sender As Object, ByVal e As EventArgs)
			If IsNothing(pAcadDoc) Then Exit Sub
			RemoveHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
			setObjectDrawOrder(pAcadDoc, ObjectId.Null, False, True, True)
			pAcadDoc = Nothing
		End Sub

		''' <summary>
		''' Moves the whole collection at once within the given space record instead of queuing it.
		''' A null document or an empty collection does nothing. Records without a draw order table
		''' are skipped, and the result is always True.
		''' </summary>
		Shared Function setObjectDrawOrder(ByRef AcadDoc As Document, ByRef ActiveSpaceID As ObjectId, ByRef ObjIDs As ObjectIdCollection, ByVal ToBottom As Boolean, ByVal LockDocument As Boolean) As Boolean
			setObjectDrawOrder = True
			Dim _acadDocLock As DocumentLock = Nothing
			Dim TrAc As Transaction = Nothing
			Try
				If Not IsNothing(AcadDoc) AndAlso Not IsNothing(ObjIDs) AndAlso ObjIDs.Count > 0 Then
					If LockDocument Then
						_acadDocLock = AcadDoc.LockDocument()
					End If
					TrAc = AcadDoc.Database.TransactionManager.StartTransaction
					Dim tmBlkRec As BlockTableRecord = DirectCast(TrAc.GetObject(ActiveSpaceID, OpenMode.ForRead), BlockTableRecord)
					If Not tmBlkRec Is Nothing Then
						Dim objDraworder As DrawOrderTable = Nothing
						If tmBlkRec.DrawOrderTableId.IsValid Then
							objDraworder = DirectCast(TrAc.GetObject(tmBlkRec.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
						Else
							'bei Blöcken kann es keine Drawordertable geben!
						End If
						If Not objDraworder Is Nothing Then
							' A failed move is logged here but the transaction is still committed
							' below.
							Try
								If ToBottom Then
									objDraworder.MoveToBottom(ObjIDs)
								Else
									objDraworder.MoveToTop(ObjIDs)
								End If
							Catch ex As Exception
								TORTERIOMessaging.MessageAdd2("Error running DrawOrder", ex, MsgTypes.Err, False, Nothing)
							End Try

							objDraworder = Nothing
						End If
					End If
					If Not TrAc Is Nothing Then
						TrAc.Commit()
					End If
				End If
			Catch ex As Exception
				TORTERIOMessaging.MessageAdd2("Unknown error running DrawOrder", ex, MsgTypes.Err, False, Nothing)
			Finally
				If Not TrAc Is Nothing Then
					TrAc.Dispose()
					TrAc = Nothing
				End If
				If Not _acadDocLock Is Nothing Then
					_acadDocLock.Dispose()
					_acadDocLock = Nothing
				End If
			End Try
		End Function
	#End Region
	#Region "TORTERIOAcTools / Funktionen (Global) / Funktionen zur Highlightdarstellung von Objekten"

		''' <summary>
		''' Opens the entity for read through getEntityByObjectID. An id that yields no entity
		''' returns True without any change; False comes only from an exception.
		''' </summary>
		Shared Function setObjectHighlight(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByVal HighLight As Boolean) As Boolean
			setObjectHighlight = True
			Try
				Dim Ent As Entity = getEntityByObjectID(TrAct, ObjID, OpenMode.ForRead)
				If Not IsNothing(Ent) Then
					setObjectHighlight = setObjectHighlight(Ent, HighLight)
				End If
			Catch ex As Exception
				setObjectHighlight = False
			End Try
		End Function

		''' <summary>
		''' Returns whatever AcadVersionSpecific.setObjectHighlight reports for the entity.
		''' </summary>
		Shared Function setObjectHighlight(ByRef Ent As Entity, ByVal HighLight As Boolean) As Boolean
            Return AcadVersionSpecific.setObjectHighlight(Ent, HighLight)
		End Function

	#End Region
	#End Region
	End Class

End Namespace
