' Part of the host stand-in, written from the project's calls: object ids, handles, open modes and the
' id and object collections of the drawing model. An ObjectId is a database together with a handle.

Imports System.Globalization
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    ''' <summary>An object's handle: its number in the drawing, written in hex.</summary>
    Public Structure Handle
        Private ReadOnly _value As Long

        Public Sub New(value As Long)
            _value = value
        End Sub

        Public ReadOnly Property Value As Long
            Get
                Return _value
            End Get
        End Property

        ''' <summary>True for the handle 1.</summary>
        Public ReadOnly Property IsOne As Boolean
            Get
                Return _value = 1
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _value.ToString("X", CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Handle AndAlso CType(obj, Handle)._value = _value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _value.GetHashCode()
        End Function

        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a._value = b._value
        End Operator

        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a._value <> b._value
        End Operator
    End Structure

    ''' <summary>The class of an object as the host reports it (DxfName as in DXF files, e.g. INSERT, ATTDEF).</summary>
    Public NotInheritable Class RXClass
        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub

        Public ReadOnly Property DxfName As String
    End Class

    ''' <summary>Refers to an object of a database by its handle; the default value is the null id.</summary>
    Public Structure ObjectId
        Implements IComparable(Of ObjectId)

        Friend ReadOnly Db As Database
        Friend ReadOnly HandleValue As Long

        Friend Sub New(db As Database, handle As Long)
            If handle = 0 Then db = Nothing
            Me.Db = db
            HandleValue = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Db Is Nothing OrElse HandleValue = 0
            End Get
        End Property

        ''' <summary>True when the id names an object of a live database (erased objects included).</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not IsNull AndAlso Not Db.IsDisposed AndAlso Db.Objects.ContainsKey(HandleValue)
            End Get
        End Property

        ''' <summary>True when the object is erased, or gone (removed by an undone transaction).</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                If IsNull Then Return False
                Dim o = Db.Find(HandleValue)
                Return o Is Nothing OrElse o.IsErasedOrOwnerErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Dim o = If(IsNull, Nothing, Db.Find(HandleValue))
                If o Is Nothing Then Return Nothing
                Return New RXClass(o.DxfName)
            End Get
        End Property

        ''' <summary>The host's native pointer of the object; here the handle stands for it (views take it back).</summary>
        Public ReadOnly Property OldIdPtr As IntPtr
            Get
                Return New IntPtr(HandleValue)
            End Get
        End Property

        ''' <summary>Opens the object in the top transaction of its database.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            If IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Dim tr = Db.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoActiveTransactions)
            Return tr.GetObject(Me, mode)
        End Function

        Public Overrides Function ToString() As String
            ' The id prints as its handle in decimal inside parentheses. The host prints its
            ' native pointer value there, so this text also differs from the Handle's hex text.
            Return "(" & HandleValue.ToString(CultureInfo.InvariantCulture) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId) = Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HandleValue.GetHashCode()
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            If a.IsNull OrElse b.IsNull Then Return a.IsNull = b.IsNull
            Return a.Db Is b.Db AndAlso a.HandleValue = b.HandleValue
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' Ids are ordered by handle alone, and the database is ignored. The host's ObjectId orders
        ''' by its native pointer instead.
        ''' </summary>
        Private Function CompareTo(other As ObjectId) As Integer Implements IComparable(Of ObjectId).CompareTo
            Return HandleValue.CompareTo(other.HandleValue)
        End Function
    End Structure

    ''' <summary>An ordered list of object ids.</summary>
    Public Class ObjectIdCollection
        Implements ICollection, IDisposable

        Private ReadOnly _items As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As ObjectId())
            If ids IsNot Nothing Then _items.AddRange(ids)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return _items
            End Get
        End Property

        Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Default Public Property Item(index As Integer) As ObjectId
            Get
                Return _items(index)
            End Get
            Set(value As ObjectId)
                _items(index) = value
            End Set
        End Property

        Public Function Add(id As ObjectId) As Integer
            _items.Add(id)
            Return _items.Count - 1
        End Function

        Public Function Contains(id As ObjectId) As Boolean
            Return _items.Contains(id)
        End Function

        Public Function IndexOf(id As ObjectId) As Integer
            Return _items.IndexOf(id)
        End Function

        Public Sub Remove(id As ObjectId)
            _items.Remove(id)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        ''' <summary>The list holds no resources; disposing it changes nothing.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An ordered list of objects.</summary>
    Public Class DBObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _items As New List(Of DBObject)

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As DBObject
            Get
                Return _items(index)
            End Get
            Set(value As DBObject)
                _items(index) = value
            End Set
        End Property

        Public Function Add(obj As DBObject) As Integer
            _items.Add(obj)
            Return _items.Count - 1
        End Function

        Public Sub Insert(index As Integer, obj As DBObject)
            _items.Insert(index, obj)
        End Sub

        Public Function Contains(obj As DBObject) As Boolean
            Return _items.Contains(obj)
        End Function

        Public Sub Remove(obj As DBObject)
            _items.Remove(obj)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        ''' <summary>
        ''' Disposing does nothing in this stub. In the host, the collection is a disposable wrapper
        ''' that releases its native array here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
