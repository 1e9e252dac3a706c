' Part of the host stand-in, written from the project's calls: dictionaries (the named objects dictionary
' and the layout dictionary, among others) and layouts.

Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure DBDictionaryEntry
        Private ReadOnly _key As String
        Private ReadOnly _value As ObjectId

        Friend Sub New(key As String, value As ObjectId)
            _key = key
            _value = value
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Public ReadOnly Property Value As ObjectId
            Get
                Return _value
            End Get
        End Property
    End Structure

    ''' <summary>Objects by name; the keys are compared without regard to case and run in sorted order.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend Entries As New List(Of KeyValuePair(Of String, Long))

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "DICTIONARY"
            End Get
        End Property

        Private Function IndexOfKey(key As String) As Integer
            Return Entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function LiveIndexOfKey(key As String) As Integer
            Dim i = IndexOfKey(key)
            If i >= 0 Then
                Dim o = Db.Find(Entries(i).Value)
                If o Is Nothing OrElse o.IsErased Then Return -1
            End If
            Return i
        End Function

        Public Function Contains(key As String) As Boolean
            Return LiveIndexOfKey(key) >= 0
        End Function

        Public Function GetAt(key As String) As ObjectId
            Dim i = LiveIndexOfKey(key)
            If i < 0 Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, key)
            Return New ObjectId(Db, Entries(i).Value)
        End Function

        ''' <summary>Puts an object under the key (the dictionary must be open for write); a new object becomes resident.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If String.IsNullOrEmpty(key) Then Throw New Runtime.Exception(ErrorStatus.InvalidKey)
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            AssertWrite()
            If value.Database Is Nothing Then value.MakeResident(Db, Me)
            Dim i = IndexOfKey(key)
            If i >= 0 Then Entries.RemoveAt(i)
            Insert(key, value.HandleValue)
            Return value.ObjectId
        End Function

        Private Sub Insert(key As String, handle As Long)
            Dim pos = Entries.FindIndex(Function(e) String.Compare(e.Key, key, StringComparison.OrdinalIgnoreCase) > 0)
            Dim entry As New KeyValuePair(Of String, Long)(key, handle)
            If pos < 0 Then Entries.Add(entry) Else Entries.Insert(pos, entry)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return LiveEntries().Count
            End Get
        End Property

        Private Function LiveEntries() As List(Of DBDictionaryEntry)
            Dim list As New List(Of DBDictionaryEntry)
            For Each e In Entries
                Dim o = Db.Find(e.Value)
                If o IsNot Nothing AndAlso Not o.IsErased Then list.Add(New DBDictionaryEntry(e.Key, New ObjectId(Db, e.Value)))
            Next
            Return list
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return LiveEntries().GetEnumerator()
        End Function

        Friend Function KeyOf(handle As Long) As String
            For Each e In Entries
                If e.Value = handle Then Return e.Key
            Next
            Return Nothing
        End Function

        Friend Overrides Sub AddChildOnLoad(child As DBObject, key As String)
            If String.IsNullOrEmpty(key) Then Throw New Runtime.Exception(ErrorStatus.InvalidKey, "an entry of a dictionary needs a Key")
            Insert(key, child.HandleValue)
        End Sub

        Friend Overrides Sub RemoveChild(handle As Long)
            Entries.RemoveAll(Function(e) e.Value = handle)
        End Sub

        Friend Overrides Function Children() As IEnumerable(Of DBObject)
            Return Entries.Select(Function(e) Db.Find(e.Value)).Where(Function(o) o IsNot Nothing).ToList()
        End Function
    End Class

    ''' <summary>A layout ("Model" or a paper layout): its name, its block and its place among the tabs (and its plot settings).</summary>
    Public Class Layout
        Inherits PlotSettings

        Private _name As String = ""
        Private _block As Long
        Private _tabOrder As Integer

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYOUT"
            End Get
        End Property

        Public Property LayoutName As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWrite()
                Dim dict = TryCast(If(Db Is Nothing, Nothing, Db.Find(OwnerHandle)), DBDictionary)
                ' The layout dictionary is keyed by the layout names.
                If dict IsNot Nothing AndAlso Not Db.Loading AndAlso dict.KeyOf(HandleValue) IsNot Nothing Then
                    If dict.Contains(value) AndAlso dict.GetAt(value).HandleValue <> HandleValue Then Throw New Runtime.Exception(ErrorStatus.DuplicateKey, value)
                    dict.RecordForUndo()
                    dict.RemoveChild(HandleValue)
                    dict.AddChildOnLoad(Me, value)
                End If
                _name = value
            End Set
        End Property

        <Saved("Block", GetType(BlockTableRecord))>
        Public Property BlockTableRecordId As ObjectId
            Get
                If Db Is Nothing OrElse _block = 0 Then Return ObjectId.Null
                Return New ObjectId(Db, _block)
            End Get
            Friend Set(value As ObjectId)
                AssertWrite()
                _block = value.HandleValue
            End Set
        End Property

        ''' <summary>
        ''' AutoCAD's Layout exposes TabOrder as a public property that can be read and set, but
        ''' this stub makes it Friend. Code outside the stub can't reach it, so a new layout's tab
        ''' order comes only from AddToLayoutDictionary, which gives one more than the highest
        ''' there, or 0 when no layout is found.
        ''' </summary>
        <Saved>
        Friend Property TabOrder As Integer
            Get
                Return _tabOrder
            End Get
            Set(value As Integer)
                AssertWrite()
                _tabOrder = value
            End Set
        End Property

        Public Overrides ReadOnly Property ModelType As Boolean
            Get
                Dim b = TryCast(If(Db Is Nothing, Nothing, Db.Find(_block)), BlockTableRecord)
                Return b IsNot Nothing AndAlso String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Friend Sub SetNameDirect(value As String)
            _name = value
        End Sub

        Friend Sub SetBlockDirect(block As Long, tabOrder As Integer)
            _block = block
            _tabOrder = tabOrder
        End Sub

        ''' <summary>Puts the new layout into the drawing's layout dictionary under its name, with the block as its paper space.</summary>
        Public Sub AddToLayoutDictionary(database As Database, blockTableRecordId As ObjectId)
            If database Is Nothing Then Throw New ArgumentNullException(NameOf(database))
            If Db IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.AlreadyInDb)
            If String.IsNullOrEmpty(_name) Then Throw New Runtime.Exception(ErrorStatus.InvalidKey, "the layout has no name")
            If Not TypeOf database.Find(blockTableRecordId.HandleValue) Is BlockTableRecord OrElse blockTableRecordId.Database IsNot database Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a block of the drawing")
            Dim dict = CType(database.Find(database.LayoutDictionaryId.HandleValue), DBDictionary)
            If dict.Contains(_name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateKey, _name)
            Dim tabs = dict.Cast(Of DBDictionaryEntry)().Select(Function(e) TryCast(database.Find(e.Value.HandleValue), Layout)).Where(Function(l) l IsNot Nothing).Select(Function(l) l._tabOrder)
            dict.RecordForUndo()
            MakeResident(database, dict)
            _block = blockTableRecordId.HandleValue
            _tabOrder = If(tabs.Any(), tabs.Max() + 1, 0)
            dict.AddChildOnLoad(Me, _name)
        End Sub
    End Class

End Namespace
