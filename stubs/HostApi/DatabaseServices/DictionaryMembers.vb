' Part of the host stand-in, written from the project's calls: a dictionary of the drawing model seen as a
' .NET dictionary (the project asks it through IDictionary): keys are the entry names, values their ids.

Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class DBDictionary
        Implements IDictionary

        Private Function LiveKeys() As List(Of String)
            Return Entries.Where(Function(e) Contains(e.Key)).Select(Function(e) e.Key).ToList()
        End Function

        Private Function DictContains(key As Object) As Boolean Implements IDictionary.Contains
            Return TypeOf key Is String AndAlso Contains(CStr(key))
        End Function

        Private Property DictItem(key As Object) As Object Implements IDictionary.Item
            Get
                If Not DictContains(key) Then Return Nothing
                Return GetAt(CStr(key))
            End Get
            Set(value As Object)
                DictAdd(key, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike IDictionary.Add in Hashtable and Dictionary, this Add makes no duplicate-key
        ''' check and hands the key straight to SetAt.
        ''' </summary>
        Private Sub DictAdd(key As Object, value As Object) Implements IDictionary.Add
            Dim o = TryCast(value, DBObject)
            If o Is Nothing AndAlso TypeOf value Is ObjectId Then o = CType(value, ObjectId).Database.Find(CType(value, ObjectId).HandleValue)
            If o Is Nothing Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "a dictionary holds objects of the drawing")
            SetAt(CStr(key), o)
        End Sub

        Private Sub DictRemove(key As Object) Implements IDictionary.Remove
            If Not DictContains(key) Then Return
            AssertWrite()
            Dim k = CStr(key)
            Entries.RemoveAll(Function(e) String.Equals(e.Key, k, StringComparison.OrdinalIgnoreCase))
        End Sub

        Private Sub DictClear() Implements IDictionary.Clear
            AssertWrite()
            Entries.Clear()
        End Sub

        Private ReadOnly Property DictKeys As ICollection Implements IDictionary.Keys
            Get
                Return LiveKeys()
            End Get
        End Property

        Private ReadOnly Property DictValues As ICollection Implements IDictionary.Values
            Get
                Return LiveKeys().Select(Function(k) GetAt(k)).ToList()
            End Get
        End Property

        Private ReadOnly Property DictIsReadOnly As Boolean Implements IDictionary.IsReadOnly
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property DictIsFixedSize As Boolean Implements IDictionary.IsFixedSize
            Get
                Return False
            End Get
        End Property

        Private Function DictEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
            Dim h As New Hashtable(StringComparer.OrdinalIgnoreCase)
            For Each k In LiveKeys()
                h(k) = GetAt(k)
            Next
            Return h.GetEnumerator()
        End Function

        Private ReadOnly Property DictCount As Integer Implements ICollection.Count
            Get
                Return Count
            End Get
        End Property

        Private ReadOnly Property DictSyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property DictIsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private Sub DictCopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            For Each k In LiveKeys()
                array.SetValue(New DictionaryEntry(k, GetAt(k)), index)
                index += 1
            Next
        End Sub
    End Class

End Namespace
