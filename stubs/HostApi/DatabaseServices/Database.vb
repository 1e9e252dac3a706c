' Part of the host stand-in, written from the project's calls: the drawing database. It keeps every object
' by handle, owns the symbol tables and dictionaries, and reads and writes drawings in the stand-in's plain
' text format (see DrawingFile.vb).

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    ''' <summary>The version a drawing is saved in; the stand-in writes one format for all and names the version in its first line.</summary>
    Public Enum DwgVersion
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        Current = 31
    End Enum

    Public Class DatabaseIOEventArgs
        Inherits EventArgs

        Friend Sub New(fileName As String)
            Me.FileName = fileName
        End Sub

        Public ReadOnly Property FileName As String
    End Class

    Public Delegate Sub DatabaseIOEventHandler(sender As Object, e As DatabaseIOEventArgs)

    Public NotInheritable Class HostApplicationServices
        Private Sub New()
        End Sub

        ''' <summary>The database commands work on: the active document's, unless code sets another.</summary>
        Public Shared Property WorkingDatabase As Database
    End Class

    Public NotInheritable Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend NextHandle As Long = 1
        ' While a drawing is read (or defaults are built) objects change without open checks or undo records.
        Friend Loading As Boolean
        Private _isDisposed As Boolean

        Private ReadOnly _transactionManager As TransactionManager
        Private _clayer As Long
        Private _insbase As Point3d
        Private _filename As String = ""

        Public Event BeginSave As DatabaseIOEventHandler

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            _transactionManager = New TransactionManager(Me)
            If buildDefaultDrawing Then
                Loading = True
                Try
                    EnsureDefaults()
                    EnsureLayouts()
                Finally
                    Loading = False
                End Try
            End If
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _transactionManager
            End Get
        End Property

        ''' <summary>The file the drawing was read from or last saved to.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property

        ' ---- objects by handle ----

        Friend Function Find(handle As Long) As DBObject
            Dim o As DBObject = Nothing
            If handle <> 0 Then Objects.TryGetValue(handle, o)
            Return o
        End Function

        ''' <summary>Makes an object resident under the given handle (0: the next free one).</summary>
        Friend Sub AddObject(o As DBObject, handle As Long)
            If handle = 0 Then
                handle = NextHandle
            ElseIf Objects.ContainsKey(handle) Then
                Throw New Runtime.Exception(ErrorStatus.DuplicateKey, "handle " & handle.ToString("X"))
            End If
            NextHandle = Math.Max(NextHandle, handle + 1)
            o.Db = Me
            o.HandleValue = handle
            Objects(handle) = o
            If Not Loading Then
                Dim tr = _transactionManager.TopTransaction
                If tr Is Nothing Then o.OpenOutsideTransaction = True Else tr.RecordAdded(o)
            End If
        End Sub

        Friend Sub RemoveObject(o As DBObject)
            Objects.Remove(o.HandleValue)
            o.Db = Nothing
            o.HandleValue = 0
            o.OwnerHandle = 0
        End Sub

        Public Function TryGetObjectId(objectHandle As Handle, ByRef id As ObjectId) As Boolean
            If Objects.ContainsKey(objectHandle.Value) Then
                id = New ObjectId(Me, objectHandle.Value)
                Return True
            End If
            id = ObjectId.Null
            Return False
        End Function

        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim id As ObjectId
            If TryGetObjectId(objHandle, id) Then Return id
            Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "handle " & objHandle.ToString())
        End Function

        ' ---- tables and dictionaries ----

        Private ReadOnly _firstOfCache As New Dictionary(Of Type, Long)

        ''' <summary>The object of that type with the lowest handle (the tables: there is one of each).</summary>
        Private Function FirstOf(Of T As DBObject)() As T
            Dim h As Long
            If _firstOfCache.TryGetValue(GetType(T), h) AndAlso TypeOf Find(h) Is T Then Return CType(Find(h), T)
            Dim best As T = Nothing
            For Each o In Objects.Values
                If TypeOf o Is T AndAlso (best Is Nothing OrElse o.HandleValue < best.HandleValue) Then best = CType(o, T)
            Next
            If best IsNot Nothing Then _firstOfCache(GetType(T)) = best.HandleValue
            Return best
        End Function

        Private Function IdOf(o As DBObject) As ObjectId
            Return If(o Is Nothing, ObjectId.Null, o.ObjectId)
        End Function

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return IdOf(FirstOf(Of BlockTable)())
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return IdOf(FirstOf(Of LayerTable)())
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return IdOf(FirstOf(Of TextStyleTable)())
            End Get
        End Property

        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return IdOf(FirstOf(Of LinetypeTable)())
            End Get
        End Property

        Friend Function NamedObjects() As DBDictionary
            For Each o In Objects.Values.OrderBy(Function(x) x.HandleValue)
                If TypeOf o Is DBDictionary AndAlso o.OwnerHandle = 0 Then Return CType(o, DBDictionary)
            Next
            Return Nothing
        End Function

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return IdOf(NamedObjects())
            End Get
        End Property

        ''' <summary>The entry ACAD_LAYOUT of the named objects dictionary.</summary>
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Dim nod = NamedObjects()
                If nod Is Nothing OrElse Not nod.Contains("ACAD_LAYOUT") Then Return ObjectId.Null
                Return nod.GetAt("ACAD_LAYOUT")
            End Get
        End Property

        Friend Function Block(name As String) As BlockTableRecord
            Dim bt = FirstOf(Of BlockTable)()
            Return If(bt Is Nothing, Nothing, TryCast(bt.FindRecord(name), BlockTableRecord))
        End Function

        ''' <summary>The block new entities go to: model space (the stand-in always works in model space).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return IdOf(Block(BlockTableRecord.ModelSpace))
            End Get
        End Property

        ' ---- header values (system variables kept in the drawing) ----

        ''' <summary>The current layer.</summary>
        <Saved(Nothing, GetType(LayerTableRecord))>
        Public Property Clayer As ObjectId
            Get
                If _clayer = 0 Then Return ObjectId.Null
                Return New ObjectId(Me, _clayer)
            End Get
            Set(value As ObjectId)
                If Not TypeOf Find(value.HandleValue) Is LayerTableRecord Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a layer")
                _clayer = value.HandleValue
            End Set
        End Property

        ''' <summary>The base point of the drawing when it is inserted as a block.</summary>
        Public Property Insbase As Point3d
            Get
                Return _insbase
            End Get
            Set(value As Point3d)
                _insbase = value
            End Set
        End Property

        ' ---- defaults ----

        Private Function NewResident(Of T As {DBObject, New})(owner As DBObject) As T
            Dim o As New T()
            AddObject(o, 0)
            o.OwnerHandle = If(owner Is Nothing, 0, owner.HandleValue)
            Return o
        End Function

        Private Function EnsureTable(Of T As {SymbolTable, New})() As T
            Dim table = FirstOf(Of T)()
            If table Is Nothing Then table = NewResident(Of T)(Nothing)
            Return table
        End Function

        Private Sub EnsureRecord(Of T As {SymbolTableRecord, New})(table As SymbolTable, name As String)
            If table.FindRecord(name) IsNot Nothing Then Return
            Dim r = NewResident(Of T)(table)
            r.Name = name
            table.Records.Add(r.HandleValue)
        End Sub

        ''' <summary>Creates the four tables and the named objects dictionary where they are missing.</summary>
        Friend Sub EnsureTablesAndNod()
            EnsureTable(Of BlockTable)()
            EnsureTable(Of LayerTable)()
            EnsureTable(Of TextStyleTable)()
            EnsureTable(Of LinetypeTable)()
            If NamedObjects() Is Nothing Then NewResident(Of DBDictionary)(Nothing)
        End Sub

        ''' <summary>Creates the tables, dictionaries and records every drawing has, where they are missing.</summary>
        Friend Sub EnsureDefaults()
            EnsureTablesAndNod()
            Dim bt = EnsureTable(Of BlockTable)()
            Dim lt = EnsureTable(Of LayerTable)()
            Dim st = EnsureTable(Of TextStyleTable)()
            Dim ltt = EnsureTable(Of LinetypeTable)()
            Dim nod = NamedObjects()
            If Not nod.Entries.Any(Function(e) String.Equals(e.Key, "ACAD_LAYOUT", StringComparison.OrdinalIgnoreCase)) Then
                Dim ld = NewResident(Of DBDictionary)(nod)
                nod.AddChildOnLoad(ld, "ACAD_LAYOUT")
            End If
            EnsureRecord(Of LinetypeTableRecord)(ltt, "ByBlock")
            EnsureRecord(Of LinetypeTableRecord)(ltt, "ByLayer")
            EnsureRecord(Of LinetypeTableRecord)(ltt, "Continuous")
            EnsureRecord(Of LayerTableRecord)(lt, "0")
            EnsureRecord(Of TextStyleTableRecord)(st, "Standard")
            EnsureRecord(Of BlockTableRecord)(bt, BlockTableRecord.ModelSpace)
            EnsureRecord(Of BlockTableRecord)(bt, BlockTableRecord.PaperSpace)
            For Each h In lt.Records
                Dim layer = TryCast(Find(h), LayerTableRecord)
                If layer IsNot Nothing Then layer.TakeDatabaseDefaults(Me)
            Next
        End Sub

        ''' <summary>Creates the layouts "Model" and "Layout1" where no layout shows model or paper space; sets a missing current layer.</summary>
        Friend Sub EnsureLayouts()
            Dim dict = CType(Find(LayoutDictionaryId.HandleValue), DBDictionary)
            Dim layouts = Objects.Values.OfType(Of Layout)().ToList()
            Dim ms = Block(BlockTableRecord.ModelSpace), ps = Block(BlockTableRecord.PaperSpace)
            If Not layouts.Any(Function(l) l.BlockTableRecordId.HandleValue = ms.HandleValue) Then
                AddLayout(dict, "Model", ms, 0)
            End If
            If Not layouts.Any(Function(l) l.BlockTableRecordId.HandleValue = ps.HandleValue) Then
                AddLayout(dict, If(dict.Contains("Layout1"), "Layout" & (layouts.Count + 1), "Layout1"), ps, 1)
            End If
            If Not TypeOf Find(_clayer) Is LayerTableRecord Then
                _clayer = CType(Find(LayerTableId.HandleValue), SymbolTable).FindRecord("0").HandleValue
            End If
        End Sub

        Private Sub AddLayout(dict As DBDictionary, name As String, block As BlockTableRecord, tab As Integer)
            Dim l = NewResident(Of Layout)(dict)
            l.LayoutName = name
            l.BlockTableRecordId = block.ObjectId
            l.TabOrder = tab
            dict.AddChildOnLoad(l, name)
        End Sub

        ' ---- files ----

        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            ReadFile(fileName)
        End Sub

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ReadFile(fileName)
        End Sub

        Private Sub ReadFile(fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, fileName)
            DrawingFile.Read(Me, fileName)
            _filename = IO.Path.GetFullPath(fileName)
        End Sub

        ''' <summary>The whole file is read at once, so there is nothing left to finish.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>Raises BeginSave, then writes the drawing to the file.</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            RaiseEvent BeginSave(Me, New DatabaseIOEventArgs(fileName))
            DrawingFile.Write(Me, fileName, version)
            _filename = IO.Path.GetFullPath(fileName)
        End Sub

        ''' <summary>Empties the database before a file is read into it.</summary>
        Friend Sub Clear()
            For Each o In Objects.Values.ToList()
                o.Db = Nothing
            Next
            Objects.Clear()
            _firstOfCache.Clear()
            NextHandle = 1
            _clayer = 0
            _insbase = Point3d.Origin
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _isDisposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _isDisposed = True
        End Sub
    End Class

End Namespace
