' Part of the host stand-in, written from the project's calls: the draw order of a layout's block. Each
' model or paper space gets its table when first asked for it (other blocks have none). The order is the
' block's order of entities, changed by the moves made here; entities added later lie on top. In the
' drawing file and LIST the table shows the whole order of its space, bottom first, as handles:
'   DrawOrderTable Owner=*Model_Space Order=2B,2A

Imports System.Globalization
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public NotInheritable Class DrawOrderTable
        Inherits DBObject

        Private _order As New List(Of Long)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "SORTENTSTABLE"
            End Get
        End Property

        Friend Sub New()
        End Sub

        Private Function Space() As BlockTableRecord
            Return TryCast(If(Db Is Nothing, Nothing, Db.Find(OwnerHandle)), BlockTableRecord)
        End Function

        ''' <summary>The handles of the space's live entities in draw order, bottom first.</summary>
        Friend Function FullOrder() As List(Of Long)
            Dim space = Me.Space()
            If space Is Nothing Then Return New List(Of Long)
            Dim live = space.LiveEntities().Select(Function(e) e.HandleValue).ToList()
            Dim res = _order.Where(Function(h) live.Contains(h)).ToList()
            res.AddRange(live.Where(Function(h) Not res.Contains(h)))
            Return res
        End Function

        <Saved("Order")>
        Friend Property OrderText As String
            Get
                Return String.Join(",", FullOrder().Select(Function(h) h.ToString("X", CultureInfo.InvariantCulture)))
            End Get
            Set(value As String)
                AssertWrite()
                _order = If(value, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Long.Parse(x.Trim(), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)).ToList()
            End Set
        End Property

        Private Function MovingHandles(ids As ObjectIdCollection) As List(Of Long)
            If ids Is Nothing Then Throw New ArgumentNullException(NameOf(ids))
            Dim live = FullOrder()
            Dim res As New List(Of Long)
            For Each id As ObjectId In ids
                If id.Database IsNot Db OrElse Not live.Contains(id.HandleValue) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "the object is not in this space: " & id.Handle.ToString())
                If Not res.Contains(id.HandleValue) Then res.Add(id.HandleValue)
            Next
            Return res
        End Function

        Public Sub MoveToBottom(objectIds As ObjectIdCollection)
            Dim moving = MovingHandles(objectIds)
            AssertWrite()
            Dim rest = FullOrder().Where(Function(h) Not moving.Contains(h)).ToList()
            _order = moving.Concat(rest).ToList()
        End Sub

        Public Sub MoveToTop(objectIds As ObjectIdCollection)
            Dim moving = MovingHandles(objectIds)
            AssertWrite()
            Dim rest = FullOrder().Where(Function(h) Not moving.Contains(h)).ToList()
            _order = rest.Concat(moving).ToList()
        End Sub

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            _order = _order.Select(map).Where(Function(h) h <> 0).ToList()
        End Sub
    End Class

End Namespace
