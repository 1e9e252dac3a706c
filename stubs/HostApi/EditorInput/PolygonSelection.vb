' Part of the host stand-in, written from the project's calls: selection by crossing polygon over the
' current space: the entities inside the polygon or crossing its edges (exact for their lines and arcs, by
' extents for entities without lines). The polygon's points are taken in the UCS; it is closed from its last
' point back to its first.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Partial Public NotInheritable Class Editor

        Public Function SelectCrossingPolygon(polygon As Point3dCollection) As PromptSelectionResult
            Return SelectCrossingPolygon(polygon, Nothing)
        End Function

        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            If polygon Is Nothing Then Throw New ArgumentNullException(NameOf(polygon))
            Dim pts = polygon.Cast(Of Point3d)().Select(Function(p) p.TransformBy(_ucs)).ToList()
            If pts.Count < 3 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Dim edges = Enumerable.Range(0, pts.Count).Select(Function(i) CurveSeg.Line(pts(i), pts((i + 1) Mod pts.Count))).ToList()
            Dim inside = Function(p As Point3d) As Boolean
                             Dim result = False
                             For i = 0 To pts.Count - 1
                                 Dim a = pts(i), b = pts((i + 1) Mod pts.Count)
                                 If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < a.X + (p.Y - a.Y) / (b.Y - a.Y) * (b.X - a.X) Then result = Not result
                             Next
                             Return result
                         End Function
            Dim hits = LayoutEntities(True).Where(
                Function(e)
                    Dim pieces = e.IntersectPieces()
                    If pieces.Count = 0 Then
                        Dim ext As Extents3d
                        If Not e.TryGetExtents(ext) Then Return False
                        pieces = RectangleSides(ext.MinPoint.X, ext.MinPoint.Y, ext.MaxPoint.X, ext.MaxPoint.Y)
                    End If
                    If pieces.Any(Function(s) inside(s.P1) OrElse inside(s.P2)) Then Return True
                    Return Meets(pieces, edges)
                End Function)
            Return SelectionFrom(hits.ToList(), filter)
        End Function
    End Class

End Namespace
