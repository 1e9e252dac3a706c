' Builds 3D faces from the DGM grid inside the diagram's block definition and derives contour
' polylines from those faces. drawTriangles reads the grid, fills gaps into faces, and appends
' them on the face layer. updateDgm_Contour uses the IsValid_* flags to decide whether to rebuild
' triangles, regenerate contours or clear them. generateContours reads the faces back and picks an
' interval when none is set; it slices each face in parallel through calculateContours and joins
' the pieces per elevation through connectContours. All database work runs in the caller's
' transaction on the calling thread, and the parallel steps only build unattached geometry.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports Msg = TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Document
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcDg = Autodesk.AutoCAD.Geometry
Imports AcUi = Autodesk.AutoCAD.EditorInput

#End Region

Namespace SolnoRel
Partial Public Class TORTERIODgmRaster
#Region "Attributes"

#End Region

    ''' <summary>
    ''' Returns False if fill3DGaps yields Nothing, if the face layer name is blank, or on any
    ''' exception.
    ''' </summary>
    Private Function drawTriangles(ByRef AcadDoc As Acad, ByRef TrAct As AcDb.Transaction) As Boolean
        Dim Result As Boolean = True
        Dim DB As AcDb.Database = AcadDoc.Database
        Dim BlkDef As AcDb.BlockTableRecord = CType(TrAct.GetObject(getDgmBlockDefID(), AcDb.OpenMode.ForWrite), AcDb.BlockTableRecord)
        ' Old faces are cleared before the Try, so they are gone even when the rebuild below
        ' fails.
        clearFaces(TrAct)
        Dim GridPoints(,) As myArrayPnt
        Dim Faces(,) As my3DFace
        Dim FaceList As List(Of my3DFace)
        Dim LayerID As AcDb.ObjectId

        If Result Then
            Try
                GridPoints = readDgmGrid(TrAct, DB)
                ' VB array bounds are upper indices, so Faces gets the same index range as
                ' GridPoints in both dimensions.
                Faces = New my3DFace(GridPoints.GetUpperBound(0), GridPoints.GetUpperBound(1)) {}
                FaceList = fill3DGaps(GridPoints, Faces)
                If FaceList Is Nothing Then Result = False
                If Result Then
                    If Not String.IsNullOrWhiteSpace(pDgmFaceLayerName) Then
                        LayerID = TORTERIOAcTools.createLayer(TrAct, DB, pDgmFaceLayerName, 7, -1, 0.0, "", True, True, 0)
                        For Each Face3D As my3DFace In FaceList
                            Dim FaceColl As AcDb.DBObjectCollection = Face3D.generateFaces(1)
                            For Each Obj As AcDb.DBObject In FaceColl
                                Dim NewFace As AcDb.Face = CType(Obj, AcDb.Face)
                                NewFace.SetLayerId(LayerID, True)
                                BlkDef.AppendEntity(NewFace)
                                TrAct.AddNewlyCreatedDBObject(NewFace, True)
                                ' Faces appended to the block definition are moved by the inverse
                                ' of the block reference transform, so the reference's own
                                ' transform places them back where they were computed.
                                NewFace.TransformBy(pDgmBlockRefTransform.Inverse())
                            Next
                        Next
                    Else
                        Msg.MessageAdd2("Could not draw 3D faces, invalid layername: '" & pDgmFaceLayerName & "'", Nothing, Msg.MsgTypes.Error, False, Nothing)
                        Result = False
                    End If
                End If
            Catch ex As Exception
                Msg.MessageAdd2("function error", ex, Msg.MsgTypes.Error, False, Nothing)
                Result = False
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns IsValid_Contours, not Result. If no document is found, the flag is returned
    ''' unchanged.
    ''' </summary>
    Private Function updateDgm_Contour(ByRef TrAct As AcDb.Transaction) As Boolean
        Dim Result As Boolean = True
        Dim AcadDoc As Acad = getAcadDoc()
        If AcadDoc IsNot Nothing Then
            ' Contours are sliced from the drawn faces, so stale triangles must be rebuilt first.
            If Not IsValid_Triangle Then Result = updateDgm_Triangle(TrAct)
            If Result Then
                If pShowContour Then
                    If Not IsValid_Contours Then
                        IsValid_Contours = generateContours(TrAct, AcadDoc.Database)
                    End If
                    ' When only contours are shown, the faces are removed after use and both face
                    ' flags are reset, so showing triangles later forces a rebuild.
                    If Not pShowTriang Then
                        IsValid_Triangle = False
                        IsValid_Rectang = False
                        clearFaces(TrAct)
                    End If
                Else
                    IsValid_Contours = False
                    clearContours(TrAct)
                End If
            Else
                ' A failed triangle update marks contours invalid but leaves the existing contour
                ' entities in place.
                IsValid_Contours = False
            End If
        End If
        Return IsValid_Contours
    End Function

    Private Function generateContours(ByRef TrAct As AcDb.Transaction, ByRef DB As AcDb.Database) As Boolean
        Dim Result As Boolean = True
        Dim MaxZ As Double = Double.MinValue
        Dim MinZ As Double = Double.MaxValue
        Dim FaceColl As AcDb.DBObjectCollection = readDgmFaces(TrAct, DB)
        Dim FaceList As New List(Of AcDb.Face)
        Dim IntervalOK As Boolean

        For Each Obj As AcDb.DBObject In FaceColl
            Dim F As AcDb.Face = CType(Obj, AcDb.Face)
            FaceList.Add(F)
            ' Each face contributes the midpoint of its Z extents, so MinZ and MaxZ bound the face
            ' means rather than the extreme vertices.
            Dim MeanZ As Double = (F.GeometricExtents.MaxPoint.Z + F.GeometricExtents.MinPoint.Z) / 2
            If MeanZ > MaxZ Then MaxZ = MeanZ
            If MeanZ < MinZ Then MinZ = MeanZ
        Next

        ' A negative interval means "choose automatically". Range/20 is scaled by powers of ten
        ' into (10, 100], rounded to a whole number and scaled back. For example, range 30 gives
        ' 1.5, then 150 (exponent 2), then 15 (exponent 1). That rounds to 15 and returns to 1.5,
        ' so minor is 1.5 and major is 7.5.
        If pContourDistMajor < 0 OrElse pContourDistMinor < 0 Then
            Dim Range As Double = MaxZ - MinZ
            If Range > 0 Then
                Dim Dist As Double = Range / 20
                Dim Exponent As Integer = 0
                Do While Dist < 100
                    Dist *= 10
                    Exponent += 1
                Loop
                Do While Dist > 100
                    Dist /= 10
                    Exponent -= 1
                Loop
                Dist = Math.Round(Dist, 0) * Math.Pow(10, -Exponent)
                pContourDistMinor = Math.Round(Dist, 8)
                pContourDistMajor = pContourDistMinor * 5
            Else
                pContourDistMinor = 0.2
                pContourDistMajor = 1
            End If
        End If

        ' On an invalid interval nothing is cleared, so the previous contours stay in the block.
        IntervalOK = contIntervalValid(pContourDistMajor, pContourDistMinor)
        If IntervalOK Then
            Dim BlkDef As AcDb.BlockTableRecord = CType(TrAct.GetObject(getDgmBlockDefID(), AcDb.OpenMode.ForWrite), AcDb.BlockTableRecord)
            clearContours(TrAct)
            Dim MjrLayerID As AcDb.ObjectId = TORTERIOAcTools.createLayer(TrAct, DB, pDgmContourMjrLayerName, 170, -1, 0.0, "", True, True, 0)
            Dim MnrLayerID As AcDb.ObjectId = TORTERIOAcTools.createLayer(TrAct, DB, pDgmContourMnrLayerName, 253, -1, 0.0, "", True, True, 0)
            Dim ContourBag As New ConcurrentBag(Of AcDb.DBObject)
            Dim ParOpt As New ParallelOptions
            ParOpt.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2)
            ' Each face is sliced independently into unattached polylines. The bag collects them
            ' thread-safely in no fixed order.
            Parallel.ForEach(FaceList, Sub(F As AcDb.Face)
                                           For Each Obj As AcDb.DBObject In calculateContours(F)
                                               ContourBag.Add(Obj)
                                           Next
                                       End Sub)
            Dim ContourColl As New AcDb.DBObjectCollection
            If ContourBag IsNot Nothing AndAlso ContourBag.Count > 0 Then
                ContourColl = connectContours(ContourBag)
                If ContourColl IsNot Nothing AndAlso ContourColl.Count > 0 Then
                    For Each Contour As AcDb.Polyline In ContourColl
                        BlkDef.AppendEntity(Contour)
                        TrAct.AddNewlyCreatedDBObject(Contour, True)
                        ' Elevation is scaled by 10000 and rounded so that float noise does not
                        ' break the Mod test. With major 1, elevation 3.0 gives 30000 Mod 10000 =
                        ' 0, which is major. Elevation 3.2 gives remainder 2000, which is minor.
                        If Math.Round(Contour.Elevation * 10000, 8) Mod (pContourDistMajor * 10000) = 0 Then
                            Contour.SetLayerId(MjrLayerID, True)
                        Else
                            Contour.SetLayerId(MnrLayerID, True)
                        End If
                    Next
                End If
            End If
        Else
            Msg.MessageAdd2("Major contour interval (" & CStr(pContourDistMajor) & ") is not a multiple of minor contour interval (" & CStr(pContourDistMinor) & ")", Nothing, Msg.MsgTypes.Error, False, Nothing)
            Result = False
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns an empty collection when no vertex can be read or when the face is flat. Otherwise
    ''' it returns one polyline per minor level that meets the face.
    ''' </summary>
    Private Function calculateContours(Face As AcDb.Face) As AcDb.DBObjectCollection
        Dim Result As New AcDb.DBObjectCollection
        Dim IsOK As Boolean = True
        Dim MaxZ As Double = Double.MinValue
        Dim MinZ As Double = Double.MaxValue
        Dim Vertices As New AcDg.Point3dCollection

        For VtxIdx As Integer = 0 To 3
            Try
                Dim Vtx As AcDg.Point3d = Face.GetVertexAt(CShort(VtxIdx))
                ' Vertices are rounded to 4 decimals so that coincident corners compare equal. A
                ' face whose last two corners match becomes a triangle.
                Dim RndVtx As New AcDg.Point3d(Math.Round(Vtx.X, 4), Math.Round(Vtx.Y, 4), Math.Round(Vtx.Z, 4))
                If Not Vertices.Contains(RndVtx) Then Vertices.Add(RndVtx)
            Catch ex As Exception
            End Try
        Next

        For Each Pnt As AcDg.Point3d In Vertices
            If Pnt.Z > MaxZ Then MaxZ = Math.Round(Pnt.Z, 8)
            If Pnt.Z < MinZ Then MinZ = Math.Round(Pnt.Z, 8)
        Next

        If MaxZ = Double.MinValue OrElse MinZ = Double.MaxValue Then IsOK = False
        If MinZ = MaxZ Then IsOK = False

        If IsOK Then
            ' Slicing starts one interval below floor(MinZ/minor). For MinZ 10.3, MaxZ 11.1 and
            ' minor 0.5, the levels are 9.5, 10.0, 10.5 and 11.0. The first two meet no edge and
            ' are disposed. A level equal to MaxZ is never sliced.
            Dim Level As Double = Math.Round((Math.Floor(MinZ / pContourDistMinor) - 1) * pContourDistMinor, 8)
            Dim Edges As New AcDb.DBObjectCollection
            ' The edges form a closed loop over the distinct vertices in the order GetVertexAt
            ' gave them.
            For i As Integer = 0 To Vertices.Count - 1
                If i = Vertices.Count - 1 Then
                    Edges.Add(New AcDb.Line(Vertices(i), Vertices(0)))
                Else
                    Edges.Add(New AcDb.Line(Vertices(i), Vertices(i + 1)))
                End If
            Next

            Do While Level < MaxZ
                Dim Contour As New AcDb.Polyline
                ' Points are taken as 2D in a horizontal plane at Level. The finished polyline is
                ' then lifted to Level by the displacement further down.
                Dim LevelPlane As New AcDg.Plane(New AcDg.Point3d(0, 0, Level), AcDg.Vector3d.ZAxis)
                Dim PntCount As Integer = 0
                Dim VertexOnLevel As Boolean = False

                For Each Edge As AcDb.Line In Edges
                    Dim Reversed As Boolean = False
                    Dim StartPnt As AcDg.Point3d = Edge.StartPoint
                    Dim EndPnt As AcDg.Point3d = Edge.EndPoint
                    Dim StartZ As Double = Math.Round(StartPnt.Z, 8)
                    Dim EndZ As Double = Math.Round(EndPnt.Z, 8)
                    Dim EdgeMaxZ As Double = Double.MinValue
                    Dim EdgeMinZ As Double = Double.MaxValue
                    ' Reversed marks an edge whose start is higher, so the interpolation ratio
                    ' must be measured from the other end.
                    EdgeMaxZ = EndZ
                    EdgeMinZ = EndZ
                    If StartZ > EdgeMaxZ Then
                        EdgeMaxZ = StartZ
                        Reversed = True
                    End If
                    If StartZ < EdgeMinZ Then EdgeMinZ = StartZ
                    EdgeMaxZ = Math.Round(EdgeMaxZ, 8)
                    EdgeMinZ = Math.Round(EdgeMinZ, 8)

                    If EdgeMaxZ >= Level AndAlso EdgeMinZ <= Level Then
                        Dim Ratio As Double = 1
                        ' A horizontal edge lying exactly on Level replaces whatever was collected
                        ' and ends the scan for this level.
                        If EdgeMaxZ = EdgeMinZ Then
                            Contour.Dispose()
                            Contour = New AcDb.Polyline
                            Contour.AddVertexAt(Contour.NumberOfVertices, StartPnt.Convert2d(LevelPlane), 0, 0, 0)
                            Contour.AddVertexAt(Contour.NumberOfVertices, EndPnt.Convert2d(LevelPlane), 0, 0, 0)
                            PntCount = 2
                            Exit For
                        End If
                        ' A vertex on the level belongs to two edges; VertexOnLevel keeps it from
                        ' being added twice.
                        If StartZ = Level Then
                            If Not VertexOnLevel Then
                                Contour.AddVertexAt(Contour.NumberOfVertices, StartPnt.Convert2d(LevelPlane), 0, 0, 0)
                                VertexOnLevel = True
                            End If
                        ElseIf EndZ = Level Then
                            If Not VertexOnLevel Then
                                Contour.AddVertexAt(Contour.NumberOfVertices, EndPnt.Convert2d(LevelPlane), 0, 0, 0)
                                VertexOnLevel = True
                            End If
                        Else
                            ' For an edge rising from Z 10 to 12, level 10.5 gives ratio 0.25, a
                            ' quarter of the way from the start. If the edge falls from 12 to 10,
                            ' Reversed turns this into 0.75.
                            Ratio = (Level - EdgeMinZ) / (EdgeMaxZ - EdgeMinZ)
                            If Reversed Then Ratio = 1 - Ratio
                            Contour.AddVertexAt(Contour.NumberOfVertices, Edge.GetPointAtParameter((Edge.EndParam - Edge.StartParam) * Ratio).Convert2d(LevelPlane), 0, 0, 0)
                        End If
                        PntCount += 1
                    End If
                    ' Two vertices complete the crossing segment of a convex face, so the
                    ' remaining edges are skipped.
                    If Contour IsNot Nothing AndAlso Contour.NumberOfVertices = 2 Then
                        Exit For
                    End If
                Next

                Try
                    ' A level that only touches one vertex still yields a one-vertex polyline.
                    ' connectContours later drops it because its start equals its end.
                    If PntCount > 0 Then
                        Contour.TransformBy(AcDg.Matrix3d.Displacement(New AcDg.Vector3d(0, 0, Level)))
                        Result.Add(Contour)
                    Else
                        Contour.Dispose()
                    End If
                Catch ex As Exception
                    Msg.MessageAdd2("Error while calculating contours", Nothing, Msg.MsgTypes.Error, False, Nothing)
                End Try
                ' Rounding each step keeps repeated addition from drifting off the interval grid.
                Level = Math.Round(Level + pContourDistMinor, 8)
            Loop
            ' Only the temporary edges are disposed. The returned polylines belong to the caller.
            For Each Edge As AcDb.Line In Edges
                Edge.Dispose()
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Groups open segments by ZLevel and joins each group through joinContourLines. Grouping
    ''' relies on exact equality of the Double keys.
    ''' </summary>
    Private Function connectContours(ByRef ContourLineColl As ConcurrentBag(Of AcDb.DBObject)) As AcDb.DBObjectCollection
        Dim Result As New AcDb.DBObjectCollection
        Dim ConnectedBag As New ConcurrentBag(Of AcDb.DBObject)
        Dim LevelDict As New Dictionary(Of Double, List(Of MyContourLine))
        Dim ParOpt As ParallelOptions

        For Each Contour As AcDb.Polyline In ContourLineColl
            ' A segment that throws while being wrapped is skipped silently.
            Try
                ' Polylines whose start and end coincide are left out, including single-vertex
                ' ones and zero-length ones.
                If Not Contour.StartPoint.IsEqualTo(Contour.EndPoint) Then
                    Dim ContourLine As New MyContourLine(Contour)
                    If Not LevelDict.ContainsKey(ContourLine.ZLevel) Then LevelDict.Add(ContourLine.ZLevel, New List(Of MyContourLine))
                    LevelDict(ContourLine.ZLevel).Add(ContourLine)
                End If
            Catch ex As Exception
                Debug.Print("")
            End Try
        Next

        Dim LevelCount As Integer = 0
        ParOpt = New ParallelOptions
        ParOpt.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2)
        ' Levels do not share segments, so they are joined in parallel. The combined output order
        ' is not deterministic.
        Parallel.ForEach(LevelDict, ParOpt, Sub(LevelPair As KeyValuePair(Of Double, List(Of MyContourLine)))
                                                For Each Obj As AcDb.DBObject In joinContourLines(LevelPair.Value)
                                                    ConnectedBag.Add(Obj)
                                                Next
                                                Threading.Interlocked.Increment(LevelCount)
                                            End Sub)

        For Each Obj As AcDb.DBObject In ConnectedBag
            Result.Add(Obj)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Both intervals are rounded to 8 decimals and scaled by 10^6 before the Mod test. Major 1
    ''' with minor 0.2 gives 1000000 Mod 200000 = 0, which is valid. Minor 0.3 leaves 100000, which
    ''' is invalid. A zero minor gives NaN, which also fails.
    ''' </summary>
    Private Function contIntervalValid(MjrInterval As Double, MnrInterval As Double) As Boolean
        Return Math.Round(MjrInterval, 8) * 1000000.0 Mod (Math.Round(MnrInterval, 8) * 1000000.0) = 0
    End Function

End Class
End Namespace
