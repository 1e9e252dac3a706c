' Part of the host stand-in, written from the project's calls: what the editor reports while the cursor
' moves over the drawing (PointMonitor with the entities under the cursor, Rollover with the one the host
' highlights) and the paths to those entities. The host program has no cursor; HostStandIn.Host.HoverAt
' stands for moving it to a point: the entities of the current space that pass within the pick box of the
' point (by their lines and arcs, or by their extents where they have none) are under the cursor, the
' topmost (last drawn) one is highlighted. Document.BeginDocumentClose is raised before a document closes.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>The path to an entity through the blocks it is nested in (outermost first).</summary>
    Public Structure FullSubentityPath
        Private ReadOnly _ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            _ids = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return If(_ids Is Nothing, Array.Empty(Of ObjectId)(), CType(_ids.Clone(), ObjectId()))
        End Function
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Class InputPointContext
        Private ReadOnly _picked As FullSubentityPath()

        Friend Sub New(point As Point3d, picked As FullSubentityPath())
            Me.ComputedPoint = point
            _picked = picked
        End Sub

        Public ReadOnly Property ComputedPoint As Point3d

        Public Function GetPickedEntities() As FullSubentityPath()
            Return CType(_picked.Clone(), FullSubentityPath())
        End Function
    End Class

    Public Class PointMonitorEventArgs
        Inherits EventArgs

        Friend Sub New(context As InputPointContext)
            Me.Context = context
        End Sub

        Public ReadOnly Property Context As InputPointContext
    End Class

    Public Delegate Sub PointMonitorEventHandler(sender As Object, e As PointMonitorEventArgs)

    Public Class RolloverEventArgs
        Inherits EventArgs

        Friend Sub New(highlighted As FullSubentityPath)
            Me.Highlighted = highlighted
        End Sub

        Public ReadOnly Property Highlighted As FullSubentityPath
    End Class

    Public Delegate Sub RolloverEventHandler(sender As Object, e As RolloverEventArgs)

    Partial Public NotInheritable Class Editor

        Public Event PointMonitor As PointMonitorEventHandler
        Public Event Rollover As RolloverEventHandler

        ''' <summary>The cursor is at the point (UCS): PointMonitor with what is under it, then Rollover with the topmost.</summary>
        Friend Sub CursorAt(point As Point3d, aperture As Double)
            Dim w = point.TransformBy(_ucs)
            Dim box = CurveSeg.ToleranceFor({CurveSeg.Line(w, w)})
            Dim r = Math.Max(aperture, box)
            Dim hits As New List(Of Entity)
            For Each e In LayoutEntities(True)
                Dim pieces = e.IntersectPieces()
                Dim near As Boolean
                If pieces.Count = 0 Then
                    Dim ext As Extents3d
                    near = e.TryGetExtents(ext) AndAlso w.X >= ext.MinPoint.X - r AndAlso w.X <= ext.MaxPoint.X + r AndAlso w.Y >= ext.MinPoint.Y - r AndAlso w.Y <= ext.MaxPoint.Y + r
                Else
                    near = pieces.Any(Function(s) CurveSeg.Dist2d(s.PointAt(s.ClosestFraction(w)), w) <= r)
                End If
                If near Then hits.Add(e)
            Next
            Dim paths = hits.Select(Function(e) New FullSubentityPath({e.ObjectId})).ToArray()
            RaiseEvent PointMonitor(Me, New PointMonitorEventArgs(New InputPointContext(point, paths)))
            RaiseEvent Rollover(Me, New RolloverEventArgs(If(paths.Length = 0, New FullSubentityPath(Array.Empty(Of ObjectId)()), paths(paths.Length - 1))))
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentBeginCloseEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

    Public Delegate Sub DocumentBeginCloseEventHandler(sender As Object, e As DocumentBeginCloseEventArgs)

    Partial Public NotInheritable Class Document

        Public Event BeginDocumentClose As DocumentBeginCloseEventHandler

        Friend Sub RaiseBeginDocumentClose()
            RaiseEvent BeginDocumentClose(Me, New DocumentBeginCloseEventArgs())
        End Sub
    End Class

End Namespace
