' Part of the host stand-in's geometry, written from the project's calls: the shared body of its ordered, growable
' collections (points, numbers, plane curves); each collection names its item type and keeps only what is its own.

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>
    ''' Wraps a List(Of T) shared by the typed collections and passes indexing, adding, inserting,
    ''' searching and removal straight to it, with Add returning the new item's index. The IList
    ''' members take Object, cast it to T and forward to the typed members. For a value of another
    ''' type, Contains returns False, IndexOf returns -1 and Remove does nothing, instead of casting
    ''' it.
    ''' </summary>
    Public MustInherit Class GeometryCollection(Of T)
        Implements IList, IEnumerable(Of T)

        Private ReadOnly _items As List(Of T)

        Protected Sub New()
            _items = New List(Of T)()
        End Sub

        Protected Sub New(capacity As Integer)
            _items = New List(Of T)(Math.Max(0, capacity))
        End Sub

        Protected Sub New(values As T())
            _items = If(values Is Nothing, New List(Of T)(), New List(Of T)(values))
        End Sub

        Default Public Property Item(index As Integer) As T
            Get
                Return _items(index)
            End Get
            Set(value As T)
                _items(index) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>Appends the value and returns its index.</summary>
        Public Function Add(value As T) As Integer
            _items.Add(value)
            Return _items.Count - 1
        End Function

        Public Sub Insert(index As Integer, value As T)
            _items.Insert(index, value)
        End Sub

        Public Function IndexOf(value As T) As Integer
            Return _items.IndexOf(value)
        End Function

        Public Function Contains(value As T) As Boolean
            Return _items.Contains(value)
        End Function

        Public Sub Remove(value As T)
            _items.Remove(value)
        End Sub

        Public Sub RemoveAt(index As Integer) Implements IList.RemoveAt
            _items.RemoveAt(index)
        End Sub

        Public Sub Clear() Implements IList.Clear
            _items.Clear()
        End Sub

        Public Sub CopyTo(array As T(), index As Integer)
            _items.CopyTo(array, index)
        End Sub

        Public Function ToArray() As T()
            Return _items.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

#Region "IList (so the collection goes where a plain list is taken)"

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Property IList_Item(index As Integer) As Object Implements IList.Item
            Get
                Return _items(index)
            End Get
            Set(value As Object)
                _items(index) = CType(value, T)
            End Set
        End Property

        Private ReadOnly Property IList_IsReadOnly As Boolean Implements IList.IsReadOnly
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IList_IsFixedSize As Boolean Implements IList.IsFixedSize
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ICollection_SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property ICollection_IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private Function IList_Add(value As Object) As Integer Implements IList.Add
            Return Add(CType(value, T))
        End Function

        Private Function IList_Contains(value As Object) As Boolean Implements IList.Contains
            Return TypeOf value Is T AndAlso Contains(CType(value, T))
        End Function

        Private Function IList_IndexOf(value As Object) As Integer Implements IList.IndexOf
            If Not TypeOf value Is T Then Return -1
            Return IndexOf(CType(value, T))
        End Function

        Private Sub IList_Insert(index As Integer, value As Object) Implements IList.Insert
            Insert(index, CType(value, T))
        End Sub

        Private Sub IList_Remove(value As Object) Implements IList.Remove
            If TypeOf value Is T Then Remove(CType(value, T))
        End Sub

        Private Sub ICollection_CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

#End Region

    End Class

End Namespace
