' Provides geometry helpers for AutoCAD curves (length, tangent angle, closed state, projection,
' splitting, spline sampling) and helpers that build filtered selection sets. getSplitCurves is
' the longest path: it explodes or clones the curve, chains the pieces into one Polyline2d through
' getPline2DFromCurves and getBulge, adds that polyline to model space in the caller's
' transaction, splits it at the given points and erases it again. The selection functions turn
' their arguments into DXF group-code filters and either select across the whole drawing or prompt
' the user. Each selection function returns Nothing on cancel, on an empty result or on an
' exception.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
Partial Public Class TORTERIOAcTools
    ''' <summary>
    ''' The distance at the end parameter equals the full length of the curve. Any error is
    ''' swallowed, so the function then returns the Double default of 0.
    ''' </summary>
    Public Shared Function CurveLength(ByRef Curve As Autodesk.AutoCAD.DatabaseServices.Curve) As Double
        ' returns Length of a Curve (Line, Polyline, ...)
        Dim Perimeter As Double = 0
        On Error Resume Next
        Perimeter = Curve.GetDistanceAtParameter(Curve.EndParam)
        If Err.Number = 0 Then CurveLength = Perimeter
        On Error GoTo 0
    End Function
    Public Shared Function CurvePointAngle(ByRef Curve As Curve, ByRef Pnt As Point3d) As Double
        ' returns Angle of Tangent-Vector on Curve at Point3d
        Dim Angle As Double = 0
        Try
            ' GetFirstDerivative with a Point3d gives the tangent vector at that point, so Pnt is
            ' expected to lie on the curve.
            Dim vTgt As Vector3d = Curve.GetFirstDerivative(Pnt)
            ' The angle is measured in a plane built with the parameterless Plane constructor. If
            ' the derivative call throws, the catch keeps Angle at 0, so 0 is also the result on
            ' failure.
            Angle = vTgt.AngleOnPlane(New Plane)
        Catch ex As Exception
            '---found a LightweightPline without normal-vector-propertie
        End Try
        Return Angle
    End Function
    ''' <summary>
    ''' Returns 0 for open or Nothing, 1 when the Closed flag is set, and 2 when the flag is off but
    ''' the first and last stretch points lie within Tolerance. For example, a polyline with four
    ''' vertices whose last vertex sits on its first returns 2. More than two stretch points are
    ''' required, so a two-point curve such as a Line never returns 2.
    ''' </summary>
    Public Shared Function CurveClosedType(ByRef Curve As Curve, Tolerance As Double) As Integer
        ' Any error, for example from GetStretchPoints, is skipped, and the function returns
        ' whatever iRetVal held at that moment.
        On Error Resume Next
        Dim iRetVal As Integer = 0
        If Not Curve Is Nothing Then
            If Curve.Closed Then
                iRetVal = 1
            Else
                Dim pcol As New Point3dCollection
                Curve.GetStretchPoints(pcol)
                If Not pcol Is Nothing AndAlso pcol.Count > 2 Then
                    Dim pntStart As Point3d = pcol(0)
                    Dim pntEnd As Point3d = pcol(pcol.Count - 1)
                    If pntStart.DistanceTo(pntEnd) <= Tolerance Then iRetVal = 2
                End If
            End If
        End If
        CurveClosedType = iRetVal
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Entities that are not curves, and Nothing, give Nothing. A failed projection is reported
    ''' through the messaging helper and also returns Nothing.
    ''' </summary>
    Public Shared Function CurveProject(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, Plane As Plane, Direction As Autodesk.AutoCAD.Geometry.Vector3d) As Autodesk.AutoCAD.DatabaseServices.Curve
        CurveProject = Nothing
        If Not Ent Is Nothing Then
            Dim CrvObj As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(Ent, Autodesk.AutoCAD.DatabaseServices.Curve)
            If (Not CrvObj Is Nothing) Then
                ' Only an exact lightweight Polyline is converted to a Polyline2d before
                ' projecting; derived types go through unchanged. ConvertTo(False) builds a new
                ' object and leaves the original in place.
                If CrvObj.GetType().Equals(GetType(Autodesk.AutoCAD.DatabaseServices.Polyline)) Then CrvObj = DirectCast(CrvObj, Polyline).ConvertTo(False)
                Dim ProjCurve As Autodesk.AutoCAD.DatabaseServices.Curve = Nothing
                Try
                    ProjCurve = CrvObj.GetProjectedCurve(Plane, Direction)
                    If Not ProjCurve Is Nothing Then CurveProject = ProjCurve
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Fehler beim Projizieren eines Elements", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End Try
            End If
        End If
    End Function
    Public Shared Function CurveProject(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As Autodesk.AutoCAD.DatabaseServices.Curve
        ' Projects onto a plane from the parameterless Plane constructor, along the positive Z
        ' direction.
        Return CurveProject(Ent, New Plane(), New Vector3d(0, 0, 1))
    End Function
    Public Shared Function getSplitCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Curve As Curve, Pnts As Point3dCollection, Tolerance As Double, SplineSegDist As Double) As DBObjectCollection
        ' Uses the document's database and otherwise behaves the same as the Database overload.
        Return getSplitCurves(TrAct, AcadDoc.Database, Curve, Pnts, Tolerance, SplineSegDist)
    End Function
    ''' <summary>
    ''' Needs an open transaction, because the temporary polyline is appended through TrAct. The
    ''' returned pieces come from GetSplitCurves, so the caller owns and must dispose them. Nothing,
    ''' a null Pnts or an empty Pnts gives an empty collection.
    ''' </summary>
    Public Shared Function getSplitCurves(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Curve As Curve, Pnts As Point3dCollection, Tolerance As Double, SplineSegDist As Double) As DBObjectCollection
        getSplitCurves = New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
        Dim ColCurves As New DBObjectCollection
        If Not Curve Is Nothing AndAlso Not Pnts Is Nothing AndAlso Pnts.Count > 0 Then
            Try
                Dim LwPlineSeg As Polyline2d = Nothing
                If Curve.GetType().Equals(GetType(Autodesk.AutoCAD.DatabaseServices.Spline)) Then
                Else
                    Try
                        If Curve.GetType().Equals(GetType(Autodesk.AutoCAD.DatabaseServices.Line)) Then
                            ' Lines and arcs are cloned, as is a curve that cannot be exploded, so
                            ' the Finally block below disposes the copies and not the caller's curve.
                            ColCurves.Add(CType(Curve.Clone(), Autodesk.AutoCAD.DatabaseServices.Line))
                        ElseIf Curve.GetType().Equals(GetType(Autodesk.AutoCAD.DatabaseServices.Arc)) Then
                            ColCurves.Add(CType(Curve.Clone(), Autodesk.AutoCAD.DatabaseServices.Arc))
                        Else
                            ' Exploding breaks polylines and similar curves into Line and Arc
                            ' pieces, which getPline2DFromCurves can chain and give bulges.
                            Curve.Explode(ColCurves)
                        End If
                    Catch ex As Exception
                        ' When Explode throws, the whole curve is cloned as one piece. getBulge
                        ' then treats it as straight unless it is an Arc.
                        ColCurves.Add(CType(Curve.Clone(), Curve))
                    End Try
                End If

                If Not ColCurves Is Nothing AndAlso Not ColCurves.Count <= 0 OrElse Not LwPlineSeg Is Nothing Then
                    ' Joins the pieces end to end, within Tolerance, into a single Polyline2d that
                    ' runs through every vertex.
                    If LwPlineSeg Is Nothing Then LwPlineSeg = getPline2DFromCurves(ColCurves, Tolerance)

                    If Not LwPlineSeg Is Nothing Then
                        Try
                            ' The temporary polyline is added to model space and registered with
                            ' the transaction. The Finally block below erases it, so it does not
                            ' stay in the drawing.
                            Dim BTR As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                            Dim EntObj As ObjectId
                            EntObj = BTR.AppendEntity(LwPlineSeg)
                            TrAct.AddNewlyCreatedDBObject(LwPlineSeg, True)

                            Dim pntStartVektorCrv As Point3d = LwPlineSeg.StartPoint
                            Dim pntEndVektorCrv As Point3d = LwPlineSeg.EndPoint

                            ' Split points that coincide in 2D, within 1e-6, with a polyline end
                            ' are dropped. Only the last and then the first entry are tested, so
                            ' Pnts should be ordered along the curve. RemoveAt changes the
                            ' caller's collection. Example: a line from (0,0) to (10,0) with
                            ' points (0,0), (5,0), (10,0) loses (10,0) and (0,0), and the split at
                            ' (5,0) yields two pieces.
                            If TORTERIOMathTools.getDistance2D(Pnts(Pnts.Count - 1), pntEndVektorCrv) < 0.000001 Then
                                Pnts.RemoveAt(Pnts.Count - 1)
                            ElseIf TORTERIOMathTools.getDistance2D(Pnts(Pnts.Count - 1), pntStartVektorCrv) < 0.000001 Then
                                Pnts.RemoveAt(Pnts.Count - 1)
                            End If
                            ' If the previous step removed the only point, Pnts(0) throws here.
                            ' The fallback below then loops over nothing, so the result stays
                            ' empty.
                            If TORTERIOMathTools.getDistance2D(Pnts(0), pntStartVektorCrv) < 0.000001 Then
                                Pnts.RemoveAt(0)
                            ElseIf TORTERIOMathTools.getDistance2D(Pnts(0), pntEndVektorCrv) < 0.000001 Then
                                Pnts.RemoveAt(0)
                            End If
                            getSplitCurves = LwPlineSeg.GetSplitCurves(Pnts)
                        Catch ex As Exception
                            Try
                                ' The fallback snaps each point to its closest point on the
                                ' polyline and keeps only those that are not exactly at the start
                                ' or the end. Pnts is walked from last to first, so PntsAct holds
                                ' the points in reverse order.
                                Dim PntsAct As New Point3dCollection
                                For iCnt As Integer = Pnts.Count - 1 To 0 Step -1
                                    Dim pntCheck As Point3d = Pnts.Item(iCnt)
                                    Try
                                        Dim pntOnCrv As Point3d = LwPlineSeg.GetClosestPointTo(pntCheck, False)
                                        If pntOnCrv.DistanceTo(LwPlineSeg.StartPoint) > 0 AndAlso pntOnCrv.DistanceTo(LwPlineSeg.EndPoint) > 0 Then PntsAct.Add(pntOnCrv)
                                    Catch exIn As Exception
                                    End Try
                                Next
                                If PntsAct.Count > 0 Then
                                    Dim tmpColl As DBObjectCollection = LwPlineSeg.GetSplitCurves(PntsAct)
                                    If Not tmpColl Is Nothing AndAlso tmpColl.Count > 0 Then
                                        For Each tmpObj As DBObject In tmpColl
                                            ' The first piece is added and every later one is
                                            ' inserted at the front. The result therefore holds
                                            ' the pieces in the reverse of the order
                                            ' GetSplitCurves returned them.
                                            If getSplitCurves.Count = 0 Then getSplitCurves.Add(tmpObj) Else getSplitCurves.Insert(0, tmpObj)
                                        Next
                                    End If
                                End If
                            Catch ex1 As Exception
                            End Try
                        Finally
                            ' Runs on success and on failure, so the temporary polyline never
                            ' stays in model space. The pieces already split off are separate
                            ' objects and are not affected.
                            LwPlineSeg.Erase()
                        End Try
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Umrechnung komplexe Polylinie auf Standard-Polylinie", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Finally
                If Not ColCurves Is Nothing Then
                    ' Disposes the clones or exploded pieces. The caller's own curve is never
                    ' added to ColCurves, so it stays untouched.
                    While ColCurves.Count > 0
                        ColCurves(0).Dispose()
                        ColCurves.RemoveAt(0)
                    End While
                End If
            End Try
        End If
    End Function
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function getLwPLineFromSpline(ByRef Spline As Spline, SegDist As Double) As Polyline
        getLwPLineFromSpline = Nothing
        If Not Spline Is Nothing AndAlso SegDist > 0 Then
            Dim SegPnts As Point3dCollection = CurveToPoints(Spline, SegDist, False, True)
            If Not SegPnts Is Nothing AndAlso SegPnts.Count > 0 Then
                Dim pntColl As New Point3dCollection
                If SegPnts(0) <> Spline.StartPoint Then pntColl.Add(Spline.StartPoint)
                For Each pnt As Point3d In SegPnts : pntColl.Add(pnt) : Next
                pntColl.RemoveAt(pntColl.Count - 1)
                If SegPnts(SegPnts.Count - 1) <> Spline.EndPoint Then pntColl.Add(Spline.EndPoint)
                ' The constructor argument is only a capacity hint; vertices are appended one by
                ' one below.
                Dim PlineApiSeg As New Polyline(pntColl.Count - 1)
                For Each pnt As Point3d In pntColl
                    ' Only X and Y are kept, and each vertex gets zero bulge and zero widths, so
                    ' the result is flat and made of straight segments.
                    PlineApiSeg.AddVertexAt(PlineApiSeg.NumberOfVertices, New Point2d(pnt.X, pnt.Y), 0, 0, 0)
                Next
                getLwPLineFromSpline = PlineApiSeg
            End If
        Else
            ' A missing spline or a non-positive SegDist is reported as a hint, and the function
            ' returns Nothing.
            If Spline Is Nothing Then
                TORTERIOMessaging.MessageAdd2("Spline kann nicht segmentiert werden, kein Spline übergeben", Nothing, TORTERIOMessaging.MsgTypes.Hint, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Spline kann nicht segmentiert werden, Segmentierungsdistanz " & SegDist.ToString & " ungültig", Nothing, TORTERIOMessaging.MsgTypes.Hint, False, Nothing)
            End If
        End If
    End Function
    ''' <summary>
    ''' Chains curves into one ordered vertex list. colPnt always holds one more point than colObj,
    ''' and colPnt(i) is the point where colObj(i) starts in chain order. Each curve after the first
    ''' is tried once, against the chain's front and then its back. A curve that touches neither end
    ''' at that moment is dropped. For example, A (0,0)-(1,0), C (2,0)-(3,0), B (1,0)-(2,0) gives
    ''' the chain 0, 1, 2 and leaves C out.
    ''' </summary>
    Public Shared Function getPline2DFromCurves(ByRef Curves As DBObjectCollection, Tolerance As Double) As Polyline2d
        getPline2DFromCurves = Nothing
        If Not Curves Is Nothing AndAlso Curves.Count > 0 Then
            Dim colObj As New DBObjectCollection
            Dim colPnt As New Point3dCollection
            Dim crv_act As Curve

            ' The first curve seeds the chain in its own direction and, unlike the later ones, is
            ' not checked for Nothing or disposal.
            crv_act = CType(Curves(0), Curve)
            colPnt.Add(crv_act.StartPoint)
            colPnt.Add(crv_act.EndPoint)
            colObj.Add(crv_act)

            For i As Integer = 1 To Curves.Count - 1
                crv_act = CType(Curves(i), Curve)
                If Not crv_act Is Nothing AndAlso Not crv_act.IsDisposed Then
                    If crv_act.StartPoint.DistanceTo(colPnt(0)) < Tolerance Then
                        colObj.Insert(0, crv_act)
                        ' When the curve is put in front of the chain, its far end becomes the new
                        ' chain start, so the curve runs backwards relative to its own direction.
                        colPnt.Insert(0, crv_act.EndPoint)
                    ElseIf crv_act.EndPoint.DistanceTo(colPnt(0)) < Tolerance Then
                        colObj.Insert(0, crv_act)
                        colPnt.Insert(0, crv_act.StartPoint)
                    ElseIf crv_act.StartPoint.DistanceTo(colPnt(colPnt.Count - 1)) < Tolerance Then
                        colObj.Add(crv_act)
                        colPnt.Add(crv_act.EndPoint)
                    ElseIf crv_act.EndPoint.DistanceTo(colPnt(colPnt.Count - 1)) < Tolerance Then
                        colObj.Add(crv_act)
                        colPnt.Add(crv_act.StartPoint)
                    End If
                End If
                crv_act = Nothing
            Next i


            ' Each segment gets one bulge, taken from the curve and the point where the chain
            ' enters it. The final 0 belongs to the last vertex, which starts no segment.
            Dim ColBulges As New DoubleCollection(colPnt.Count)
            For i As Integer = 0 To colObj.Count - 1
                ColBulges.Add(getBulge(colObj(i), colPnt(i), Tolerance))
            Next
            ColBulges.Add(0)

            Try
                ' Builds an open simple 2D polyline with zero elevation and zero widths. If
                ' construction throws, the function returns Nothing.
                Dim LwPlineHatch As New Polyline2d(Poly2dType.SimplePoly, colPnt, 0, False, 0, 0, ColBulges)
                If Not LwPlineHatch Is Nothing Then getPline2DFromCurves = LwPlineHatch
            Catch ex As Exception
                getPline2DFromCurves = Nothing
            End Try
        End If
    End Function
    ''' <summary>
    ''' The bulge is tan(sweep/4) for arcs; every other type gives 0, which means a straight
    ''' segment. Example: an arc from 0 to pi/2 gives tan(pi/8), about 0.4142, or -0.4142 when the
    ''' chain enters it at its end point, which means clockwise travel.
    ''' </summary>
    Public Shared Function getBulge(ByRef DBObj As DBObject, StartPnt As Point3d, Tolerance As Double) As Double
        getBulge = 0
        If DBObj.GetType().ToString = GetType(Arc).ToString Then
            Dim ArcObj As Arc = DirectCast(DBObj, Arc)
            Dim sweepAngle As Double = (ArcObj.EndAngle - ArcObj.StartAngle)
            ' Arc angles are counterclockwise. A wrap past zero, such as 350 to 10 degrees, gives
            ' -340, and adding 2*pi restores the 20-degree sweep.
            If sweepAngle < 0 Then sweepAngle += 2 * Math.PI
            getBulge = Math.Tan(sweepAngle / 4)
            If ArcObj.EndPoint.DistanceTo(StartPnt) < Tolerance Then getBulge = -getBulge
            ' The passed arc is disposed here, so callers must not use it afterwards.
            ArcObj.Dispose()
        End If
    End Function
    ''' <summary>
    ''' Removes only consecutive points within Tolerance of the last kept point and returns a new
    ''' collection. Example with tolerance 0.01: (0,0), (0.005,0), (1,0), (0,0) becomes (0,0),
    ''' (1,0), (0,0), and RemoveLastIfEqualsStart then makes it (0,0), (1,0).
    ''' </summary>
    Public Shared Function cleanDuplicatePoints(ByRef PntColl As Point3dCollection, Tolerance As Double, RemoveLastIfEqualsStart As Boolean) As Point3dCollection
        cleanDuplicatePoints = New Point3dCollection
        If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
            For Each Pnt As Point3d In PntColl
                If cleanDuplicatePoints.Count = 0 OrElse Pnt.DistanceTo(cleanDuplicatePoints.Item(cleanDuplicatePoints.Count - 1)) > Tolerance Then cleanDuplicatePoints.Add(Pnt)
            Next
        End If
        ' The check indexes the result without testing its count, so a non-empty input is required
        ' when the flag is True. A single point equals itself and is removed, which leaves an
        ' empty result.
        If RemoveLastIfEqualsStart AndAlso cleanDuplicatePoints.Item(cleanDuplicatePoints.Count - 1).DistanceTo(cleanDuplicatePoints.Item(0)) <= Tolerance Then
            cleanDuplicatePoints.RemoveAt(cleanDuplicatePoints.Count - 1)
        End If
    End Function
    ''' <summary>
    ''' Group code 410 filters by layout name and group code 8 by layer. SelectAll searches the
    ''' whole drawing; GetSelection prompts the user, using MsgText as the prompt when one is given.
    ''' </summary>
    Public Shared Function getSelectionSet(ByRef Editor As Autodesk.AutoCAD.EditorInput.Editor, LayerName As String, ModelSpaceOnly As Boolean, SelectManual As Boolean, MsgText As String) As SelectionSet
        getSelectionSet = Nothing
        Try
            Dim pRes As PromptSelectionResult
            Dim FilterList As New ResultBuffer
            If ModelSpaceOnly Then FilterList.Add(New TypedValue(410, "Model"))
            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then FilterList.Add(New TypedValue(8, LayerName))
            Dim pPrSelOptions As New PromptSelectionOptions
            If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then pPrSelOptions.MessageForAdding = MsgText

            ' When no filter entry was added, the unfiltered overloads are used.
            If FilterList.AsArray.GetLength(0) > 0 Then
                Dim fttSetA1 As New SelectionFilter(FilterList.AsArray)
                If Not SelectManual Then
                    pRes = Editor.SelectAll(fttSetA1)
                Else
                    pRes = Editor.GetSelection(pPrSelOptions, fttSetA1)
                End If
            Else
                If Not SelectManual Then pRes = Editor.SelectAll() Else pRes = Editor.GetSelection(pPrSelOptions)
            End If
            ' Any status other than OK, such as a cancel or an empty selection, leaves the result
            ' as Nothing.
            If Not pRes Is Nothing AndAlso pRes.Status = PromptStatus.OK Then getSelectionSet = pRes.Value
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Selects objects crossed by the fence line through Pnts, with the same layout and layer
    ''' filters as getSelectionSet.
    ''' </summary>
    Public Shared Function getSelectionSet_Fence(ByRef AcadEditor As Autodesk.AutoCAD.EditorInput.Editor, LayerName As String, ModelSpaceOnly As Boolean, Pnts As Point3dCollection) As SelectionSet
        getSelectionSet_Fence = Nothing
        Try
            Dim pRes As PromptSelectionResult
            Dim FilterList As New ResultBuffer
            If ModelSpaceOnly Then FilterList.Add(New TypedValue(410, "Model"))
            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then FilterList.Add(New TypedValue(8, LayerName))
            Dim pPrSelOptions As New PromptSelectionOptions

            If FilterList.AsArray.GetLength(0) > 0 Then
                Dim fttSetA1 As New SelectionFilter(FilterList.AsArray)
                pRes = AcadEditor.SelectFence(Pnts, fttSetA1)
            Else
                pRes = AcadEditor.SelectFence(Pnts)
            End If
            If Not pRes Is Nothing AndAlso pRes.Status = PromptStatus.OK Then getSelectionSet_Fence = pRes.Value
        Catch ex As Exception

        End Try
    End Function
    Public Shared Function getSelectionSet_ByObjectType(ByRef Editor As Autodesk.AutoCAD.EditorInput.Editor, ObjectName As String, LayerName As String, ModelSpaceOnly As Boolean, SelectManual As Boolean, MsgText As String) As SelectionSet
        getSelectionSet_ByObjectType = Nothing
        Try
            Dim pRes As PromptSelectionResult
            Dim FilterList As New ResultBuffer
            If ModelSpaceOnly Then FilterList.Add(New TypedValue(410, "Model"))
            ' Group code 0 filters by the entity type name.
            If Not ObjectName Is Nothing AndAlso ObjectName.Trim.Length > 0 Then FilterList.Add(New TypedValue(0, ObjectName))
            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then FilterList.Add(New TypedValue(8, LayerName))
            Dim pPrSelOptions As New PromptSelectionOptions
            If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then pPrSelOptions.MessageForAdding = MsgText

            If FilterList.AsArray.GetLength(0) > 0 Then
                Dim fttSetA1 As New SelectionFilter(FilterList.AsArray)
                If Not SelectManual Then
                    pRes = Editor.SelectAll(fttSetA1)
                Else
                    ' Called right before the interactive prompt; the SelectAll path does not call
                    ' it.
                    TORTERIOAcConn.AcSetFocus()
                    pRes = Editor.GetSelection(pPrSelOptions, fttSetA1)
                End If
            Else
                If Not SelectManual Then pRes = Editor.SelectAll() Else pRes = Editor.GetSelection(pPrSelOptions)
            End If

            If Not pRes Is Nothing AndAlso pRes.Status = PromptStatus.OK Then getSelectionSet_ByObjectType = pRes.Value

        Catch ex As Exception

        End Try
    End Function
    Public Shared Function getSelectionSet_ByBlockNames(ByRef Editor As Autodesk.AutoCAD.EditorInput.Editor, BlockNames As String, LayerName As String, ModelSpaceOnly As Boolean, SelectManual As Boolean, MsgText As String) As SelectionSet
        getSelectionSet_ByBlockNames = Nothing
        Try
            Dim pRes As PromptSelectionResult
            Dim FilterList As New ResultBuffer
            ' The filter always starts with INSERT, so only block references are selected and the
            ' filtered calls are always used.
            FilterList.Add(New TypedValue(0, "INSERT"))
            If ModelSpaceOnly Then FilterList.Add(New TypedValue(410, "Model"))

            'Blockname
            Dim tmpVal As String = BlockNames
            If Not tmpVal Is Nothing AndAlso tmpVal.Trim.Length > 0 Then
                ' A ".dwg" suffix is removed in any letter case, and the name is uppercased. For
                ' example, "Tree.dwg" becomes "TREE".
                If tmpVal.ToUpper.IndexOf(".DWG") >= 0 Then tmpVal = tmpVal.ToUpper.Replace(".DWG", "")
                ' A name of "*" adds no name filter, and a layer of "*" below likewise adds no
                ' layer filter.
                If tmpVal <> "*" Then FilterList.Add(New TypedValue(2, tmpVal))
            End If

            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then
                If LayerName.Trim() <> "*" Then FilterList.Add(New TypedValue(8, LayerName))
            End If
            Dim ssFilter As New SelectionFilter(FilterList.AsArray)
            If Not SelectManual Then
                pRes = Editor.SelectAll(ssFilter)
            Else
                TORTERIOAcConn.AcSetFocus()
                Dim pPrSelOptions As New PromptSelectionOptions
                If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then pPrSelOptions.MessageForAdding = MsgText
                pRes = Editor.GetSelection(pPrSelOptions, ssFilter)
            End If
            If Not pRes Is Nothing AndAlso pRes.Status = PromptStatus.OK Then getSelectionSet_ByBlockNames = pRes.Value
        Catch ex As Exception
            ' The error message goes only to the debug output, and the function returns Nothing.
            Debug.Print(ex.Message)
        End Try
    End Function
End Class
End Namespace
