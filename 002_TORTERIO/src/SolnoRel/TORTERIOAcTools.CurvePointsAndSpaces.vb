' Resolves model space, the current space and block definitions for AutoCAD drawings, collects
' block references by name (including the anonymous representations of dynamic blocks), highlights
' entities, and turns curves into ordered point collections. Most methods work through a
' Transaction supplied by the caller, and getModelSpaceID alone starts and disposes its own. The
' ObjectId overloads of CurveToPoints open the curve and hand it to the Curve overloads, and the
' distance overload delegates to the count overload when OptimizeStartEnd is set.
' CurveToPoints_SegArcsOnly explodes a curve to keep sampled points on its arcs, and falls back to
' CurveToPoints_SegArcsOnly_noExplode, which uses plain distance sampling for types other than
' Polyline and Polyline2d. Errors are mostly swallowed, so callers get Nothing, ObjectId.Null, an
' empty string, or an empty or partial collection instead of an exception.
Imports System.Exception
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.SolnoRel.TORTERIOAcDbTools
Imports TORTERIO.TORTERIOAcadPlugin._MyPlugin
Imports TORTERIO.TORTERIOStringLib.TORTERIOStringTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace SolnoRel
Partial Public Class TORTERIOAcTools

    ''' <summary>
    ''' Applies the highlight flag to each entity in ObjIDs through the Entity overload. The result
    ''' is overwritten for each entity, so it reflects the last entity reached. It stays True for an
    ''' empty array and becomes False on any exception, e.g. when ObjIDs is Nothing.
    ''' </summary>
    Public Shared Function setObjectHighlight(
                            ByRef TrAct As Transaction,
                            ByRef ObjIDs() As ObjectId,
                            HighLight As Boolean
                            ) As Boolean
        setObjectHighlight = True
        Try
            If ObjIDs.Length > 0 Then
                For Each ObjID As ObjectId In ObjIDs
                    ' Ids that do not resolve to an entity are skipped without changing the
                    ' result.
                    Dim acEnt = getEntityByObjectID(TrAct, ObjID, OpenMode.ForRead)
                    If Not acEnt Is Nothing Then
                        setObjectHighlight = setObjectHighlight(acEnt, HighLight)
                    End If
                Next
            End If

        Catch ex As System.Exception
            setObjectHighlight = False
        End Try

    End Function
    ''' <summary>
    ''' gets the current modelSpace BlockTableRecordID
    ''' </summary>
    ''' <param name="AcadDocDB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getModelSpaceID(ByRef AcadDocDB As Database) As ObjectId
        ' Null is returned for a Nothing database or when the lookup fails.
        getModelSpaceID = ObjectId.Null
        If AcadDocDB Is Nothing Then Exit Function
        Dim AcTrans As Transaction = Nothing
        Try
            ' A private transaction is opened only to read the block table, and it is disposed
            ' without committing because nothing is modified.
            AcTrans = AcadDocDB.TransactionManager.StartTransaction
            Dim AcBlockTbl As BlockTable = CType(AcTrans.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False), BlockTable)
            ' The SymbolTable indexer looks the record up by name; an absent name throws, and the
            ' exception is swallowed, leaving ObjectId.Null.
            getModelSpaceID = CType(AcBlockTbl, SymbolTable)("*MODEL_SPACE")
        Catch ex As System.Exception
            'ignore
        Finally
            ' Dispose runs on success and on failure alike and ends the uncommitted transaction.
            If Not AcTrans Is Nothing Then
                AcTrans.Dispose()
                AcTrans = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' gets the current MoodelSpace BlockTableRecord
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="OpenMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getModelSpace(
                            ByRef TrAct As Transaction,
                            ByRef AcadDocDB As Database,
                            ByVal OpenMode As OpenMode
                            ) As BlockTableRecord
        ' Uses the caller's transaction. The block table is opened read-only, while the model
        ' space record is opened in the requested mode, e.g. ForWrite to append entities. Any
        ' failure yields Nothing.
        getModelSpace = Nothing

        Try
            ' OpenMode.ForRead resolves to the ForRead constant even though the parameter has the
            ' same name, so the table is opened for reading whatever mode was requested.
            Dim acBlk_Tbl As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False)
            getModelSpace = TrAct.GetObject(acBlk_Tbl("*MODEL_SPACE"), OpenMode, False)
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function getActiveSpace(
                            ByRef TrAct As Transaction,
                            ByRef AcadDocDB As Database,
                            ByVal OpenMode As OpenMode
                            ) As BlockTableRecord
        ' CurrentSpaceId is model space or the active layout's paper space, so this can differ
        ' from getModelSpace when a layout is active. A failed open yields Nothing.
        getActiveSpace = Nothing

        Try
            getActiveSpace = TrAct.GetObject(AcadDocDB.CurrentSpaceId, OpenMode, False)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' returns the name of a BlockReference 
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="EvalDynamicMaster">true - if dynamic Block return theRefferenceBandName
    ''' else - return the nameint varible of the instance</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBlockName(
                            ByRef TrAct As Transaction,
                            ByRef BlRef As BlockReference,
                            Optional EvalDynamicMaster As Boolean = True
                            ) As String
        ' Returns an empty string for missing arguments, a missing definition or any error.
        ' Otherwise it returns the name of the record chosen by getBlockDef, so with
        ' EvalDynamicMaster a dynamic reference reports its dynamic definition's name rather than
        ' its anonymous representation's name.
        getBlockName = ""
        If TrAct Is Nothing OrElse BlRef Is Nothing Then Exit Function

        Try
            Dim maxBlockDef As BlockTableRecord = getBlockDef(TrAct, BlRef, OpenMode.ForRead, EvalDynamicMaster)
            If Not maxBlockDef Is Nothing Then
                getBlockName = maxBlockDef.Name
            End If
        Catch ex As System.Exception
            getBlockName = ""
        End Try
    End Function


    ''' <summary>
    ''' returns the BlockTableRecord (Blockdefinition) 
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="OpenMode"></param>
    ''' <param name="EvalDynamicMaster"></param>
    ''' <returns>Nothing - if not existent</returns>
    ''' <remarks></remarks>
    Public Shared Function getBlockDef(
                            ByRef TrAct As Transaction,
                            ByRef BlRef As BlockReference,
                            ByRef OpenMode As OpenMode,
                            Optional EvalDynamicMaster As Boolean = True
                            ) As BlockTableRecord
        ' Nothing is returned for missing arguments or on any failure.
        getBlockDef = Nothing
        If TrAct Is Nothing OrElse BlRef Is Nothing Then Exit Function

        Try
            Dim maxBlockDef As BlockTableRecord = Nothing
            ' For a dynamic reference, BlockTableRecord points to the anonymous representation in
            ' use, while DynamicBlockTableRecord points to the definition that owns the
            ' parameters; EvalDynamicMaster selects the latter. Both lookups pass openErased True,
            ' so an erased definition is still returned.
            If EvalDynamicMaster AndAlso BlRef.IsDynamicBlock Then
                maxBlockDef = TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode, True)
            Else
                maxBlockDef = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode, True)
            End If
            If Not maxBlockDef Is Nothing Then
                getBlockDef = maxBlockDef
            End If
        Catch ex As Exception
            getBlockDef = Nothing
        End Try
    End Function

    Public Shared Function getBlockRefsByName(
                            ByRef TrAct As Transaction,
                            ByRef AcadDocDB As Database,
                            ByVal BlName As String
                            ) As ObjectIdCollection
        ' Starts from an empty collection. This is what callers get when the name is not in the
        ' block table or an error occurs before any ids are found.
        getBlockRefsByName = New ObjectIdCollection
        Dim BlNameLoc As String = BlName.Trim
        Try

            ' Accepts a file name as input: e.g. " Door.dwg " is trimmed and stripped to "Door",
            ' and the suffix test ignores case.
            If BlNameLoc.ToUpper.EndsWith(".DWG") Then
                BlNameLoc = Left(BlNameLoc, BlNameLoc.Length - 4)
            End If

            ' The last argument forces the table open even on locked layers.
            Dim BlDefTbl As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True)
            If CType(BlDefTbl, SymbolTable).Has(BlNameLoc) Then
                Dim maxBlockDef As BlockTableRecord = TrAct.GetObject(BlDefTbl(BlNameLoc), OpenMode.ForWrite)
                ' GetBlockReferenceIds(True, True) returns direct references only and forces
                ' validity. It replaces the initial empty collection.
                getBlockRefsByName = maxBlockDef.GetBlockReferenceIds(True, True)

                ' References to a dynamic block point at anonymous representation records, so
                ' those records must be searched separately and their references appended.
                If maxBlockDef.IsDynamicBlock Then
                    For Each _DynBlDefID In CType(BlDefTbl, SymbolTable)
                        Dim DynBlDef As BlockTableRecord = TrAct.GetObject(_DynBlDefID, OpenMode.ForWrite)
                        ' Only anonymous records can be representations, and they are identified
                        ' through their XData rather than by name.
                        If DynBlDef.IsAnonymous Then
                            If Not DynBlDef.XData Is Nothing Then
                                Dim rlb As ResultBuffer = DynBlDef.XData
                                Dim Xvals As TypedValue() = rlb.AsArray

                                Dim Xval_lbound As Integer = Xvals.GetUpperBound(0)
                                For i = 0 To Xval_lbound
                                    ' Within the XData, the value two positions after the
                                    ' "AcDbBlockRepBTag" application name is compared, as
                                    ' hexadecimal text, with the dynamic definition's handle. A
                                    ' match means this anonymous record represents that
                                    ' definition.
                                    If Xvals(i).TypeCode = DxfCode.ExtendedDataRegAppName AndAlso Xvals(i).Value.ToString = "AcDbBlockRepBTag" Then
                                        If Xvals(i + 2).TypeCode = DxfCode.ExtendedDataHandle AndAlso Hex(maxBlockDef.Handle.Value) = Xvals(i + 2).Value.ToString Then
                                            Dim BlRefIDs As ObjectIdCollection = DynBlDef.GetBlockReferenceIds(True, True)
                                            If Not BlRefIDs Is Nothing AndAlso BlRefIDs.Count > 0 Then
                                                For Each BlRefID As ObjectId In BlRefIDs
                                                    getBlockRefsByName.Add(CType(BlRefID, ObjectId))
                                                Next

                                            End If
                                            BlRefIDs.Dispose()
                                            BlRefIDs = Nothing
                                        End If
                                        ' Stops after the first AcDbBlockRepBTag group whether or
                                        ' not its handle matched, so each anonymous record is
                                        ' tested once.
                                        Exit For
                                    End If

                                Next
                            End If
                        End If
                    Next


                End If
            End If
        Catch ex As Exception
            ' Any error keeps the ids collected so far as the result and is only written to the
            ' debug output.
            Debug.Print("fehler bei der listenerstellung von verwendeten blockreferences aus dem blocknamen")
        End Try

    End Function

    ''' <summary>
    ''' Generates a Point3dCollection of points in a given distance.
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="ObjID"></param>
    ''' <param name="Dist">Distance of the points on the curve</param>
    ''' <param name="OptimizeStartEnd">if true: optimizes the length of start & end segments 
    ''' on a close curve or calls method by count</param>
    ''' <param name="StartAt0">start at param 0 - if OptimizeStartEnd False</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CurveToPoints(
                            ByRef TrAct As Transaction,
                            ByRef ObjID As ObjectId,
                            ByVal Dist As Double,
                            Optional OptimizeStartEnd As Boolean = False,
                            Optional StartAt0 As Boolean = False
                            ) As Point3dCollection
        ' Opens the object with forceOpenOnLockedLayer set. If it is not a Curve or cannot be
        ' opened, the exception is swallowed and the empty collection is returned.
        CurveToPoints = New Point3dCollection
        Try
            Dim acCurve As Curve = TrAct.GetObject(ObjID, OpenMode.ForRead, False, True)
            CurveToPoints = CurveToPoints(acCurve, Dist, OptimizeStartEnd, StartAt0)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Generates a Point3dCollection of points in a given distance.
    ''' </summary>
    ''' <param name="Curve"></param>
    ''' <param name="Dist">Distance of the points on the curve</param>
    ''' <param name="OptimizeStartEnd">if true: optimizes the length of start & end segments 
    ''' on a close curve or calls method by count</param>
    ''' <param name="StartAt0">start at param 0 - if OptimizeStartEnd False</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(
                            ByRef Curve As Curve,
                            ByVal Dist As Double,
                            Optional OptimizeStartEnd As Boolean = False,
                            Optional StartAt0 As Boolean = False
                            ) As Point3dCollection
        ' Returns an empty collection when the curve is not longer than Dist.
        CurveToPoints = New Point3dCollection
        Dim _CrvLength As Double = CurveLength(Curve)
        If _CrvLength > Dist Then
            If OptimizeStartEnd Then
                ' CInt rounds L / Dist to the nearest integer, and the count overload then spreads
                ' Count + 1 points evenly. For example, L = 10 and Dist = 3 give Count 3, spacing
                ' 10 / 4 = 2.5 and points at 1.25, 3.75, 6.25 and 8.75.
                CurveToPoints = CurveToPoints(Curve, CInt(_CrvLength / Dist))
            Else
                ' The first sample sits half a step in unless StartAt0 is set. With L = 10 and
                ' Dist = 3 this gives 1.5, 4.5 and 7.5, while StartAt0 gives 0, 3, 6 and 9. The
                ' strict test means the distance L itself is never sampled.
                Dim i As Double = IIf(StartAt0, 0.0, 0.5)
                Do While i * Dist < _CrvLength
                    Try
                        ' A distance the curve rejects is skipped, leaving a gap in the sequence
                        ' instead of ending it.
                        Dim newPt As Point3d = Curve.GetPointAtDist(i * Dist)
                        CurveToPoints.Add(newPt)
                    Catch ex As Exception
                        'no work
                    End Try
                    i += 1.0R
                Loop
            End If
        End If
    End Function

    ''' <summary>
    ''' Generates a point collection of a given number.
    ''' </summary>
    ''' <param name="TransAct">Transaction</param>
    ''' <param name="ObjID">ObjectID of Curve</param>
    ''' <param name="Count"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(
                            ByRef TransAct As Transaction,
                            ByRef ObjID As ObjectId,
                            ByVal Count As Integer
                            ) As Point3dCollection
        CurveToPoints = New Point3dCollection
        Try
            ' Opens the curve through the transaction's manager with forceOpenOnLockedLayer set;
            ' errors, including a non-curve object, yield an empty collection.
            Dim acCurve As Curve = TransAct.TransactionManager.GetObject(ObjID, OpenMode.ForRead, False, True)
            CurveToPoints = CurveToPoints(acCurve, Count)
            acCurve = Nothing
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Generates a point collection of a given number.
    ''' </summary>
    ''' <param name="Curve"></param>
    ''' <param name="Count"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(
                            ByRef Curve As Curve,
                            ByVal Count As Integer,
                            Optional StartAt0 As Boolean = False
                            ) As Point3dCollection
        CurveToPoints = New Point3dCollection
        Dim i As Double = IIf(StartAt0, 0.0, 0.5)

        Dim _CrvLength As Double = CurveLength(Curve)

        ' A zero-length curve or a non-positive Count returns an empty collection.
        If _CrvLength > 0 AndAlso Count > 0 Then
            ' Both modes yield Count + 1 distances. With L = 10 and Count = 4, half-step mode uses
            ' spacing 10 / 5 = 2 and samples 1, 3, 5, 7 and 9. StartAt0 uses spacing 10 / 4 = 2.5
            ' and samples 0, 2.5, 5, 7.5 and 10, so the final sample depends on 4 * 2.5 not
            ' rounding above L.
            Dim Dist As Double = _CrvLength / (Count + 1)
            If StartAt0 Then Dist = _CrvLength / Count
            Do While i * Dist <= _CrvLength
                Try
                    Dim newPt As Point3d = Curve.GetPointAtDist(i * Dist)
                    CurveToPoints.Add(newPt)
                Catch ex As Exception
                    'no work
                End Try
                i += 1.0R
            Loop
        End If
    End Function

    ''' <summary>
    ''' creates a Collection of relevant Points with different distances on a Curve
    ''' starting at the beginning new Points will be set 
    ''' </summary>
    ''' <param name="Curve">curve</param>
    ''' <param name="Dist1">distance between startpoints</param>
    ''' <param name="Dist2">distance (lower than Dist1) between start and endpoints</param>
    ''' <returns>Point3dCollection first item Start 2nd item End...</returns>
    ''' <remarks></remarks>
    Public Shared Function CurveToPoints2(
                            ByRef Curve As Curve,
                            ByVal Dist1 As Double,
                            ByVal Dist2 As Double
                            ) As Point3dCollection
        CurveToPoints2 = New Point3dCollection
        Dim _CrvLength As Double = CurveLength(Curve)
        ' Requires 0 < Dist2 < Dist1 and a curve longer than Dist2. Otherwise a warning is queued
        ' through MessageAdd2 and the collection stays empty.
        If _CrvLength > Dist2 AndAlso Dist1 > Dist2 AndAlso Dist2 > 0 Then
            Dim i As Double = 0
            ' Each step adds a pair at i * Dist1 and i * Dist1 + Dist2, and stops once the second
            ' would exceed the length less a 0.0001 tolerance. With L = 10, Dist1 = 4 and Dist2 =
            ' 1 the distances are 0, 1, 4, 5, 8 and 9.
            Do While i * Dist1 + Dist2 <= _CrvLength - 0.0001
                Try
                    Dim newPt As Point3d = Curve.GetPointAtDist(i * Dist1)
                    CurveToPoints2.Add(newPt)
                    newPt = Curve.GetPointAtDist(i * Dist1 + Dist2)
                    CurveToPoints2.Add(newPt)
                Catch ex As Exception
                    'no work
                End Try
                i += 1.0R
            Loop
        Else
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("falsche Angaben", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
        End If
    End Function

    ''' <summary>
    ''' creates a Collection of relevant Points with different distances on a Curve
    ''' starting from the start and end of the curve new Points will be set 
    ''' </summary>
    ''' <param name="Curve">curve</param>
    ''' <param name="Dist1">distance between startpoints</param>
    ''' <param name="Dist2">distance (lower than Dist1) between start and endpoints</param>
    ''' <returns>Point3dCollection first item Start 2nd item End...</returns>
    ''' <remarks></remarks>
    Public Shared Function CurveToPoints3(
                            ByRef Curve As Curve,
                            ByVal Dist1 As Double,
                            ByVal Dist2 As Double
                            ) As Point3dCollection
        CurveToPoints3 = New Point3dCollection
        ' Signs are discarded, so only the magnitudes of the two distances matter.
        Dim _Dist1 As Double = System.Math.Abs(Dist1)
        Dim _Dist2 As Double = System.Math.Abs(Dist2)
        ' Gaps alternate between Dist1 - Dist2 and Dist2, so every two consecutive gaps together
        ' span Dist1.
        Dim _DistDiff As Double = _Dist1 - _Dist2
        Dim _CrvLength As Double = CurveLength(Curve)
        ' Dist1 > Dist2 keeps the difference positive, which the stepping loop needs in order to
        ' advance. Otherwise a warning is queued and the result stays empty.
        If _Dist1 > _Dist2 AndAlso (_CrvLength > _DistDiff OrElse _CrvLength > _Dist2) Then

            ' The number of whole Dist1 units that fit, and the leftover length, decide the offset
            ' of the first inner point.
            Dim _CntLong As Double = _CrvLength / _Dist1
            Dim _LongUse As Double = _Dist1 * Int(_CntLong)
            Dim _Rest As Double = _CrvLength - _LongUse
            Dim _SegStart As Double

            ' A leftover shorter than the difference (within 0.001) gives an offset of (rest +
            ' difference) / 2, otherwise (rest - difference) / 2. For example, L = 10, Dist1 = 3
            ' and Dist2 = 1 give difference 2, three units using 9, rest 1 and offset (1 + 2) / 2
            ' = 1.5.
            If _Rest + 0.001 < _DistDiff Then
                If Int(_CntLong) Mod 2 = 0 Then
                    _SegStart = (_Rest + _DistDiff) / 2
                Else
                    _SegStart = (_Rest + _DistDiff) / 2
                End If
            Else
                _SegStart = (_Rest - _DistDiff) / 2
            End If

            ' A negative offset is clamped to 0, in which case no separate first inner point is
            ' added.
            If _SegStart < 0 Then _SegStart = 0

            ' The start point is always the first item, whatever the offset.
            CurveToPoints3.Add(Curve.StartPoint)

            Dim _NextPointDst As Double = _SegStart
            If _SegStart > 0 Then
                Dim _NextPoint As Point3d = Curve.GetPointAtDist(_NextPointDst)
                CurveToPoints3.Add(_NextPoint)
            End If

            Dim bLong As Boolean = True

            ' Continuing the example, the loop visits 3.5, 4.5, 6.5, 7.5 and 9.5, then reaches
            ' 10.5, which is past the end and not added. The result is the distances 0, 1.5, 3.5,
            ' 4.5, 6.5, 7.5, 9.5 and 10.
            Do While _NextPointDst < _CrvLength

                If bLong Then
                    _NextPointDst += _DistDiff
                Else
                    _NextPointDst += _Dist2
                End If

                If _NextPointDst < _CrvLength Then
                    Dim _NextPoint As Point3d = Curve.GetPointAtDist(_NextPointDst)
                    CurveToPoints3.Add(_NextPoint)
                End If
                bLong = Not bLong

            Loop

            ' The end point is appended unless the collection already holds a point equal to it.
            If Not CurveToPoints3.Contains(Curve.EndPoint) Then CurveToPoints3.Add(Curve.EndPoint)

        Else
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("falsche Angaben", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
        End If
    End Function

    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints_SegArcsOnly_noExplode(
                            ByRef Curve As Curve,
                            ByVal Dist As Double
                            ) As Point3dCollection

        ' Starts as Nothing. It becomes the collected points when every vertex belongs to a
        ' Polyline or Polyline2d, and the distance-based CurveToPoints output otherwise.
        CurveToPoints_SegArcsOnly_noExplode = Nothing

        Dim _origPoints As New Point3dCollection
        Dim _newPoints As New Point3dCollection

        Try
            ' Stretch points serve as the vertex list; if they cannot be read, the loop does
            ' nothing and an empty collection is returned.
            Curve.GetStretchPoints(_origPoints)
        Catch ex As Exception
            'could not get StretchPoints
        End Try

        For i = 0 To _origPoints.Count - 1

            Dim bulge As Double = 0
            ' The bulge of segment i comes from the lightweight polyline directly, or for a
            ' Polyline2d from its COM object. Any other type discards the vertex list so the
            ' distance fallback is used.
            Select Case Curve.GetType.ToString
                Case GetType(Polyline).ToString
                    bulge = CType(Curve, Polyline).GetBulgeAt(i)
                Case GetType(Polyline2d).ToString
                    bulge = CType(Curve.AcadObject, Autodesk.AutoCAD.Interop.Common.AcadPolyline).GetBulge(i)
                Case Else
                    'Benchten wegwerfen
                    _origPoints.Dispose()
                    _origPoints = Nothing
                    Exit For
            End Select

            ' Straight segments contribute only their start vertex, while bulged segments are
            ' sampled along their length.
            If bulge = 0 Then
                _newPoints.Add(_origPoints(i))
            Else
                Dim _ParamStart As Double = 0
                ' A vertex equal to the first one, at an index above 0, is the closing vertex, so
                ' its distance is taken as the full length rather than the start.
                If i > 0 AndAlso _origPoints(i).DistanceTo(_origPoints(0)) < 0.0001 Then
                    _ParamStart = Curve.GetDistanceAtParameter(Curve.EndParam)
                Else
                    _ParamStart = Curve.GetDistAtPoint(_origPoints(i))
                End If

                Dim _ParamEnd As Double = 0
                ' On a closed curve the last vertex starts the closing segment, which runs to the
                ' full length. On an open curve the last vertex starts no segment, so the loop
                ' ends.
                If i = _origPoints.Count - 1 Then
                    If Curve.Closed Then
                        _ParamEnd = Curve.GetDistanceAtParameter(Curve.EndParam)
                    Else
                        Exit For
                    End If
                Else
                    ' The same closing-vertex check applies to the segment's end, so a segment
                    ' ending on the start point runs to the full length.
                    If i > 0 AndAlso _origPoints(i + 1).DistanceTo(_origPoints(0)) < 0.0001 Then
                        _ParamEnd = Curve.GetDistanceAtParameter(Curve.EndParam)
                    Else
                        _ParamEnd = Curve.GetDistAtPoint(_origPoints(i + 1))
                    End If
                End If

                Debug.Print("Vertex: " & i.ToString & "    Start: " & Format(_ParamStart, "#.00") & "   /   End: " & Format(_ParamEnd, "#.00"))

                ' Samples every Dist from the segment's start distance while below its end
                ' distance, leaving the end to the next vertex. For example, a bulged segment from
                ' 4 to 6.5 with Dist 1 yields 4, 5 and 6.
                Do While _ParamStart < _ParamEnd
                    Try
                        Dim newPt As Point3d = Curve.GetPointAtDist(_ParamStart)
                        _newPoints.Add(newPt)
                    Catch ex As Exception
                        Exit Do
                    End Try
                    _ParamStart += Dist
                Loop

                ' If the whole result holds a single point at this stage, the segment's end point
                ' is added as well.
                If _newPoints.Count = 1 Then
                    _newPoints.Add(Curve.GetPointAtDist(_ParamEnd))
                End If
            End If
        Next

        ' A vertex list that is not Nothing means every vertex was handled as a polyline vertex,
        ' so the collected points are returned.
        If Not _origPoints Is Nothing Then
            If Not Curve.Closed Then
                Try
                    _origPoints.Add(Curve.EndPoint)
                Catch ex As Exception
                End Try
            End If

            CurveToPoints_SegArcsOnly_noExplode = _newPoints

        Else
            ' Dist is a Double, so this resolves to the distance overload with its default
            ' half-step start.
            CurveToPoints_SegArcsOnly_noExplode = CurveToPoints(Curve, Dist)
        End If

    End Function

    ''' <summary>
    ''' generiert eine Punktemenge, welche eine Kurve reflektiert und dabei aber auch nur auf einem Arc verbleibt
    ''' </summary>
    ''' <param name="Curve"></param>
    ''' <param name="Dist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints_SegArcsOnly(
                            ByRef Curve As Curve,
                            ByVal Dist As Double
                            ) As Point3dCollection
        CurveToPoints_SegArcsOnly = New Point3dCollection

        Dim _lineName As String = GetType(Line).ToString
        Dim _ArcName As String = GetType(Arc).ToString

        ' A thousandth of Dist is the tolerance for treating two points as the same, e.g. 0.001
        ' for Dist = 1.
        Dim bearbeiten_Dist As Double = Dist / 1000

        Dim bArcTest As Boolean = False
        Dim CurveEnt As Entity = Curve
        Dim OrigExtents As Extents3d = getAcadOrigExtents3D(CurveEnt)

        Dim bUseOriginal As Boolean = False
        Dim CollType As DBObjectCollection = New DBObjectCollection

        Try
            ' Circles, arcs and splines go straight to the non-exploding variant. Other curves are
            ' exploded into sub-curves, and an empty result or an exception selects that variant
            ' too.
            If Curve.GetType.Equals(GetType(Circle)) OrElse Curve.GetType.Equals(GetType(Arc)) Then
                bUseOriginal = True
            ElseIf Curve.GetType.Equals(GetType(Spline)) Then
                bUseOriginal = True
            Else
                Curve.Explode(CollType)

                If CollType Is Nothing OrElse CollType.Count = 0 Then bUseOriginal = True
            End If

        Catch ex As System.Exception
            bUseOriginal = True
        End Try

        If bUseOriginal Then
            CurveToPoints_SegArcsOnly = CurveToPoints_SegArcsOnly_noExplode(Curve, Dist)
        Else

            Try
                Dim VertexPoints As Point3dCollection = New Point3dCollection

                ' The stretch points supply the vertex coordinates for straight pieces, indexed in
                ' step with the exploded pieces by iVIdx.
                Curve.GetStretchPoints(VertexPoints)

                If bArcTest Then
                    Dim PointCollection As Point3dCollection = New Point3dCollection
                    For Each vrPt As Point3d In VertexPoints
                        If Abs(vrPt.Z - OrigExtents.MinPoint.Z) < 0.01 Then PointCollection.Add(vrPt)
                    Next
                    If PointCollection.Count = 0 Then
                        PointCollection.Add(VertexPoints(0))
                        PointCollection.Add(VertexPoints(VertexPoints.Count - 1))
                    End If
                    VertexPoints.Dispose()
                    VertexPoints = Nothing
                    VertexPoints = PointCollection
                End If

                Dim iVIdx = 0
                For Each SubCurve As Curve In CollType
                    Dim VPt1 As Point3d = VertexPoints(0)
                    ' The end vertex of piece iVIdx is the next vertex, or the first vertex once
                    ' the index reaches the last one, which closes a closed polyline.
                    Dim VPt2 As Point3d = If(iVIdx < VertexPoints.Count - 1, VertexPoints(iVIdx + 1), VertexPoints(0))
                    Select Case SubCurve.GetType.ToString
                        ' A line adds its start vertex only when it is the very first piece, then
                        ' its end vertex, so shared vertices are not repeated.
                        Case _lineName
                            If iVIdx = 0 Then CurveToPoints_SegArcsOnly.Add(VPt1)
                            CurveToPoints_SegArcsOnly.Add(VPt2)
                        Case _ArcName
                            Dim acArc As Arc = SubCurve
                            Dim pStart As Double = 0
                            ' Distances along the arc run from 0 to its length, and the walk goes
                            ' forward by default.
                            Dim pEnd As Double = acArc.GetDistAtPoint(acArc.EndPoint)
                            Dim pDist As Double = Dist

                            If (CurveToPoints_SegArcsOnly IsNot Nothing) AndAlso (CurveToPoints_SegArcsOnly.Count > 0) Then
                                ' An arc starting at the last collected point (within the
                                ' tolerance) continues forward from its start. One starting
                                ' farther away is walked backwards from its end, since an Arc
                                ' always runs counterclockwise and may be reversed relative to the
                                ' path.
                                If acArc.StartPoint.DistanceTo(CurveToPoints_SegArcsOnly.Item(CurveToPoints_SegArcsOnly.Count - 1)) < bearbeiten_Dist Then
                                    CurveToPoints_SegArcsOnly.Add(acArc.StartPoint)
                                Else
                                    If acArc.StartPoint.DistanceTo(CurveToPoints_SegArcsOnly.Item(CurveToPoints_SegArcsOnly.Count - 1)) > bearbeiten_Dist Then
                                        pStart = pEnd
                                        pEnd = 0
                                        pDist = -1 * pDist
                                    Else
                                    End If
                                End If
                            Else
                                ' With nothing collected yet, the arc's start is compared with the
                                ' first vertex instead. The arc is reversed when its start lies
                                ' away from the last vertex.
                                If acArc.StartPoint.DistanceTo(VertexPoints(0)) < bearbeiten_Dist Then
                                    CurveToPoints_SegArcsOnly.Add(acArc.StartPoint)
                                Else
                                    If acArc.StartPoint.DistanceTo(VertexPoints(VertexPoints.Count - 1)) > bearbeiten_Dist Then
                                        pStart = pEnd
                                        pEnd = 0
                                        pDist = -1 * pDist
                                    Else

                                    End If
                                End If
                            End If
                            ' Interior samples exclude both ends. For example, an arc of length
                            ' 2.5 with Dist 1 gives 1 and 2 forward, or 1.5 and 0.5 backward,
                            ' before the far end is appended.
                            For dstPunkt As Double = (pStart + pDist) To pEnd Step pDist
                                CurveToPoints_SegArcsOnly.Add(acArc.GetPointAtDist(dstPunkt))
                            Next
                            ' The far end is the end point when walking forward and the start
                            ' point when walking backward, so the next piece continues from the
                            ' right point.
                            If pDist > 0 Then
                                CurveToPoints_SegArcsOnly.Add(acArc.EndPoint)
                            Else
                                CurveToPoints_SegArcsOnly.Add(acArc.StartPoint)
                            End If
                    End Select
                    iVIdx += 1
                Next
                ' For closed curves the first point is repeated at the end, unless the last point
                ' already lies within the tolerance of it.
                If (Curve.Closed AndAlso CurveToPoints_SegArcsOnly.Item(CurveToPoints_SegArcsOnly.Count - 1).DistanceTo(CurveToPoints_SegArcsOnly.Item(0)) > bearbeiten_Dist) Then CurveToPoints_SegArcsOnly.Add(CurveToPoints_SegArcsOnly.Item(0))
            Catch ex As Exception
                ' Any failure is reported with the curve's handle in hexadecimal and message type
                ' Kill. Points collected up to that point are kept.
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error calculating segmentation for curve &h" & Hex(Curve.Handle.Value), ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Kill, False, Nothing)
            Finally

            End Try
        End If

        ' The exploded pieces are new objects outside the database, so each one is disposed here
        ' before returning.
        If (Not CollType Is Nothing) AndAlso (CollType.Count > 0) Then
            Do While CollType.Count > 0
                CollType(0).Dispose()
                CollType.RemoveAt(0)
            Loop
        End If
    End Function

End Class
End Namespace
