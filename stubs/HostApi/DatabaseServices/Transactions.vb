' Part of the host stand-in, written from the project's calls: transactions. A transaction opens objects,
' records each object's state before its first change, and on Abort (or Dispose without Commit) puts every
' changed object back and removes the objects it added. Nested transactions hand their records to the
' enclosing one on Commit.

Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class TransactionManager

        Private ReadOnly _db As Database
        Friend ReadOnly Active As New List(Of Transaction)
        ' The active transactions of all databases (an object may be opened in another database's transaction).
        Friend Shared ReadOnly AllActive As New List(Of Transaction)

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me, _db)
            Active.Add(t)
            AllActive.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Active.Count = 0, Nothing, Active(Active.Count - 1))
            End Get
        End Property

        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return Active.Count
            End Get
        End Property

        ''' <summary>Opens the object in the top transaction.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            Dim t = TopTransaction
            If t Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoActiveTransactions)
            Return t.GetObject(id, mode, openErased, forceOpenOnLockedLayer)
        End Function

        Friend Shared Function IsOpenForWrite(o As DBObject) As Boolean
            Return WriteOwner(o) IsNot Nothing
        End Function

        ''' <summary>The transaction that records changes of an object open for write: the top one of the manager that opened it.</summary>
        Friend Shared Function WriteOwner(o As DBObject) As Transaction
            For i = AllActive.Count - 1 To 0 Step -1
                If AllActive(i).WriteOpened.Contains(o) Then Return AllActive(i).TransactionManager.TopTransaction
            Next
            Return Nothing
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly _manager As TransactionManager
        Private ReadOnly _db As Database
        Private _ended As Boolean

        ' State of each object before this transaction first changed it, in the order of the first changes.
        Friend ReadOnly Before As New Dictionary(Of DBObject, Object())
        Friend ReadOnly BeforeOrder As New List(Of DBObject)
        ' Objects this transaction made resident.
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly WriteOpened As New HashSet(Of DBObject)
        ' Objects opened through this transaction (for read or write).
        Friend ReadOnly Opened As New HashSet(Of DBObject)

        Friend Sub New(manager As TransactionManager, db As Database)
            _manager = manager
            _db = db
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _manager
            End Get
        End Property

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function

        ''' <summary>Opens the object; for write it is refused on a locked layer unless forced.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            CheckActive()
            If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Dim o = id.Database.Find(id.HandleValue)
            If o Is Nothing Then Throw New Runtime.Exception(ErrorStatus.WasErased, "no object with handle " & id.Handle.ToString())
            If o.IsErasedOrOwnerErased AndAlso Not openErased Then Throw New Runtime.Exception(ErrorStatus.WasErased)
            Opened.Add(o)
            If mode = OpenMode.ForWrite AndAlso Not o.IsWriteEnabled Then
                If Not forceOpenOnLockedLayer Then o.CheckLockedLayer()
                WriteOpened.Add(o)
            End If
            Return o
        End Function

        ''' <summary>Registers an object that was just made resident (by AppendEntity, Add, SetAt …) with this transaction.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            CheckActive()
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
            If obj.Database Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            If add Then
                WriteOpened.Add(obj)
            Else
                WriteOpened.Remove(obj)
            End If
        End Sub

        Public Sub Commit()
            CheckActive()
            EndInnerTransactions()
            _manager.Active.Remove(Me)
            TransactionManager.AllActive.Remove(Me)
            _ended = True
            Dim parent = _manager.TopTransaction
            If parent IsNot Nothing Then
                For Each o In BeforeOrder
                    If Not parent.Before.ContainsKey(o) Then
                        parent.Before(o) = Before(o)
                        parent.BeforeOrder.Add(o)
                    End If
                Next
                parent.Added.AddRange(Added)
                parent.WriteOpened.UnionWith(WriteOpened)
                parent.Opened.UnionWith(Opened)
            Else
                ' The outermost commit: each changed object reports its change to its database.
                For Each o In BeforeOrder
                    If o.Database IsNot Nothing Then o.Database.RaiseObjectModified(o)
                Next
            End If
        End Sub

        Public Sub Abort()
            If _ended Then Return
            EndInnerTransactions()
            _manager.Active.Remove(Me)
            TransactionManager.AllActive.Remove(Me)
            _ended = True
            ' Put the objects back in the reverse order of their first changes, then drop the new ones.
            For i = BeforeOrder.Count - 1 To 0 Step -1
                BeforeOrder(i).RestoreState(Before(BeforeOrder(i)))
            Next
            For i = Added.Count - 1 To 0 Step -1
                Dim o = Added(i)
                Dim owner = _db.Find(o.OwnerHandle)
                If owner IsNot Nothing Then owner.RemoveChild(o.HandleValue)
                o.Db.RemoveObject(o)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _ended Then Abort()
        End Sub

        Friend Sub RecordBeforeChange(o As DBObject)
            If Before.ContainsKey(o) OrElse Added.Contains(o) Then Return
            Before(o) = o.CaptureState()
            BeforeOrder.Add(o)
        End Sub

        Friend Sub RecordAdded(o As DBObject)
            Added.Add(o)
            WriteOpened.Add(o)
        End Sub

        Private Sub CheckActive()
            If _ended Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the transaction has ended")
        End Sub

        ' Ending a transaction ends (aborts) those started inside it that are still open.
        Private Sub EndInnerTransactions()
            Dim i = _manager.Active.IndexOf(Me)
            While _manager.Active.Count > i + 1
                _manager.Active(_manager.Active.Count - 1).Abort()
            End While
        End Sub
    End Class

End Namespace
