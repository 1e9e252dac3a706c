' Part of the host stand-in, written from the project's calls: more of the editor: angles and corners
' answered from the host's input like the other prompts (an angle as a number of degrees, counter-clockwise
' from the drawing's ANGBASE, or as a point whose direction from the base point gives it), selections by
' crossing window and by fence over the current space (exact for the entities' lines and arcs, by extents
' for entities without lines; the window's corners are taken in the UCS and the window is the rectangle
' of their world X and Y), and the editor's events: SelectionAdded after each selection made, and
' EnteringQuiescentState when the host has finished a command. The stand-in's prompts never take objects
' out of a selection, so SelectionRemoved is never raised.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Class SelectionAddedEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

    Public Delegate Sub SelectionAddedEventHandler(sender As Object, e As SelectionAddedEventArgs)

    Public Class SelectionRemovedEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

    Public Delegate Sub SelectionRemovedEventHandler(sender As Object, e As SelectionRemovedEventArgs)

    Public Class PromptAngleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowZero As Boolean = True
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
    End Class

    Public Class PromptCornerOptions
        Inherits PromptOptions

        Public Sub New(message As String, basePoint As Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
        End Sub

        Public Property BasePoint As Point3d
        Public Property AllowNone As Boolean
        Public Property UseDashedLine As Boolean
    End Class

    Partial Public NotInheritable Class Editor

        Private _commandDepth As Integer

        Public Event SelectionAdded As SelectionAddedEventHandler
        Public Event SelectionRemoved As SelectionRemovedEventHandler
        Public Event EnteringQuiescentState As EventHandler

        ''' <summary>True while no command runs.</summary>
        Public ReadOnly Property IsQuiescent As Boolean
            Get
                Return _commandDepth = 0
            End Get
        End Property

        Friend Sub CommandStarting()
            _commandDepth += 1
        End Sub

        Friend Sub CommandFinished()
            If _commandDepth > 0 Then _commandDepth -= 1
            If _commandDepth = 0 Then RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseSelectionAdded()
            RaiseEvent SelectionAdded(Me, New SelectionAddedEventArgs())
        End Sub

        ' ---- angles and corners ----

        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Do
                Dim answer As String = Nothing
                Select Case Ask(options.Message, answer)
                    Case AnswerKind.Cancel : Return New PromptDoubleResult(PromptStatus.Cancel, 0)
                    Case AnswerKind.Empty
                        If options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, options.DefaultValue)
                        Return New PromptDoubleResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Cancel), 0)
                End Select
                Dim angle As Double
                Dim p As Point3d
                Dim deg As Double
                If options.UseBasePoint AndAlso ParsePoint(answer, p) Then
                    Dim b = options.BasePoint
                    If p.X = b.X AndAlso p.Y = b.Y Then
                        Complain("The two points are the same.")
                        Continue Do
                    End If
                    angle = Entity.NormalizeAngle(Math.Atan2(p.Y - b.Y, p.X - b.X) - _document.Database.Angbase)
                ElseIf ParseNumber(answer, deg) Then
                    ' A typed angle is always read as degrees and returned without normalizing.
                    ' AutoCAD reads it in the drawing's angular units (AUNITS) and direction
                    ' (ANGDIR). Only the two-point answer above is measured from ANGBASE and
                    ' normalized.
                    angle = deg * Math.PI / 180
                Else
                    Complain("Requires valid numeric angle or second point.")
                    Continue Do
                End If
                If angle = 0 AndAlso Not options.AllowZero Then
                    Complain("Value must not be zero.")
                    Continue Do
                End If
                Return New PromptDoubleResult(PromptStatus.OK, angle)
            Loop
        End Function

        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Do
                Dim answer As String = Nothing
                Select Case Ask(options.Message, answer)
                    Case AnswerKind.Cancel : Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
                    Case AnswerKind.Empty
                        Return New PromptPointResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Cancel), Point3d.Origin)
                End Select
                Dim p As Point3d
                If ParsePoint(answer, p) Then Return New PromptPointResult(PromptStatus.OK, p)
                Complain("Point required.")
            Loop
        End Function

        ' ---- selections by window and fence ----

        Private Function SelectionFrom(candidates As IEnumerable(Of Entity), filter As SelectionFilter) As PromptSelectionResult
            Dim ids = candidates.Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).Select(Function(e) e.ObjectId).ToList()
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            RaiseSelectionAdded()
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d) As PromptSelectionResult
            Return SelectCrossingWindow(pt1, pt2, Nothing)
        End Function

        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Dim a = pt1.TransformBy(_ucs), b = pt2.TransformBy(_ucs)
            Dim x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y)
            Dim sides = RectangleSides(x0, y0, x1, y1)
            Dim inside = Function(p As Point3d) p.X >= x0 AndAlso p.X <= x1 AndAlso p.Y >= y0 AndAlso p.Y <= y1
            ' Candidates are every live entity of the current space, whether or not it is on
            ' screen. AutoCAD's SelectCrossingWindow only finds objects visible in the current
            ' view.
            Dim hits = LayoutEntities(True).Where(
                Function(e)
                    Dim pieces = e.IntersectPieces()
                    If pieces.Count = 0 Then
                        Dim ext As Extents3d
                        If Not e.TryGetExtents(ext) Then Return False
                        Return ext.MinPoint.X <= x1 AndAlso ext.MaxPoint.X >= x0 AndAlso ext.MinPoint.Y <= y1 AndAlso ext.MaxPoint.Y >= y0
                    End If
                    If pieces.Any(Function(s) inside(s.P1) OrElse inside(s.P2)) Then Return True
                    Return Meets(pieces, sides)
                End Function)
            Return SelectionFrom(hits.ToList(), filter)
        End Function

        Public Function SelectFence(fence As Point3dCollection) As PromptSelectionResult
            Return SelectFence(fence, Nothing)
        End Function

        Public Function SelectFence(fence As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            If fence Is Nothing Then Throw New ArgumentNullException(NameOf(fence))
            Dim pts = fence.Cast(Of Point3d)().Select(Function(p) p.TransformBy(_ucs)).ToList()
            Dim legs As New List(Of CurveSeg)
            For i = 1 To pts.Count - 1
                legs.Add(CurveSeg.Line(pts(i - 1), pts(i)))
            Next
            ' As with the window, objects outside the current view are found here too, unlike
            ' AutoCAD's SelectFence.
            Dim hits = LayoutEntities(True).Where(
                Function(e)
                    Dim pieces = e.IntersectPieces()
                    If pieces.Count = 0 Then
                        Dim ext As Extents3d
                        If Not e.TryGetExtents(ext) Then Return False
                        pieces = RectangleSides(ext.MinPoint.X, ext.MinPoint.Y, ext.MaxPoint.X, ext.MaxPoint.Y)
                    End If
                    Return Meets(pieces, legs)
                End Function)
            Return SelectionFrom(hits.ToList(), filter)
        End Function

        Private Shared Function RectangleSides(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As List(Of CurveSeg)
            Dim c = {New Point3d(x0, y0, 0), New Point3d(x1, y0, 0), New Point3d(x1, y1, 0), New Point3d(x0, y1, 0)}
            Return Enumerable.Range(0, 4).Select(Function(i) CurveSeg.Line(c(i), c((i + 1) Mod 4))).ToList()
        End Function

        Private Shared Function Meets(pieces As List(Of CurveSeg), others As List(Of CurveSeg)) As Boolean
            Dim tol = CurveSeg.ToleranceFor(pieces.Concat(others))
            For Each s In pieces
                For Each o In others
                    If s.MeetFractions(o, tol, False, False, False, False).Count > 0 Then Return True
                Next
            Next
            Return False
        End Function
    End Class

End Namespace
