' Part of the host stand-in, written from the project's calls: the symbol tables of a drawing (blocks,
' layers, text styles, linetypes) and their records. Names are compared without regard to case.

Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend Records As New List(Of Long)

        Friend MustOverride ReadOnly Property RecordType As Type

        ''' <summary>The live record of that name, else an erased one, else Nothing.</summary>
        Friend Function FindRecord(name As String) As SymbolTableRecord
            If name Is Nothing Then Return Nothing
            Dim erasedOne As SymbolTableRecord = Nothing
            For Each h In Records
                Dim r = TryCast(Db.Find(h), SymbolTableRecord)
                If r IsNot Nothing AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    If Not r.IsErased Then Return r
                    If erasedOne Is Nothing Then erasedOne = r
                End If
            Next
            Return erasedOne
        End Function

        Public Function Has(name As String) As Boolean
            Dim r = FindRecord(name)
            Return r IsNot Nothing AndAlso Not r.IsErased
        End Function

        Public Function Has(id As ObjectId) As Boolean
            Return Not id.IsNull AndAlso id.Database Is Db AndAlso Records.Contains(id.HandleValue) AndAlso Not id.IsErased
        End Function

        ''' <summary>The first record of that name in the table, an erased one too (as the host's lookup does:
        ''' a record erased and added again under the name is found erased first).</summary>
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Records.Select(Function(h) TryCast(Db.Find(h), SymbolTableRecord)).FirstOrDefault(
                    Function(x) x IsNot Nothing AndAlso String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If r Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, name)
                Return r.ObjectId
            End Get
        End Property

        ''' <summary>Adds a new record (the table must be open for write); its name must be new.</summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
            If Not RecordType.IsInstanceOfType(record) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, record.GetType().Name)
            If String.IsNullOrEmpty(record.Name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "record without a name")
            If Has(record.Name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, record.Name)
            AssertWrite()
            record.MakeResident(Db, Me)
            Records.Add(record.HandleValue)
            Dim layer = TryCast(record, LayerTableRecord)
            If layer IsNot Nothing Then layer.TakeDatabaseDefaults(Db)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As SymbolTableEnumerator
            Dim ids As New List(Of ObjectId)
            For Each h In Records
                Dim r = Db.Find(h)
                If r IsNot Nothing AndAlso Not r.IsErased Then ids.Add(New ObjectId(Db, h))
            Next
            Return New SymbolTableEnumerator(ids)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Sub AddChildOnLoad(child As DBObject, key As String)
            If Not RecordType.IsInstanceOfType(child) Then MyBase.AddChildOnLoad(child, key)
            Records.Add(child.HandleValue)
        End Sub

        Friend Overrides Sub RemoveChild(handle As Long)
            Records.Remove(handle)
        End Sub

        Friend Overrides Function Children() As IEnumerable(Of DBObject)
            Return Records.Select(Function(h) Db.Find(h)).Where(Function(o) o IsNot Nothing).ToList()
        End Function
    End Class

    ''' <summary>Runs over the ids of a table's records.</summary>
    Public NotInheritable Class SymbolTableEnumerator
        Implements IEnumerator, IDisposable

        Private ReadOnly _ids As List(Of ObjectId)
        Private _pos As Integer = -1

        Friend Sub New(ids As List(Of ObjectId))
            _ids = ids
        End Sub

        Public ReadOnly Property Current As ObjectId
            Get
                Return _ids(_pos)
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _pos += 1
            Return _pos < _ids.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _pos = -1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private _name As String = ""

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                ' Only a duplicate among live records is refused here. The host also refuses a
                ' name containing characters that symbol names may not hold, such as < > / \ or |,
                ' with an invalid-input error.
                AssertWrite()
                Dim table = TryCast(If(Db Is Nothing, Nothing, Db.Find(OwnerHandle)), SymbolTable)
                If table IsNot Nothing AndAlso Not Db.Loading Then
                    Dim other = table.FindRecord(value)
                    If other IsNot Nothing AndAlso other IsNot Me AndAlso Not other.IsErased Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, value)
                End If
                _name = value
            End Set
        End Property
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
        Friend Overrides ReadOnly Property RecordType As Type
            Get
                Return GetType(BlockTableRecord)
            End Get
        End Property
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
        Friend Overrides ReadOnly Property RecordType As Type
            Get
                Return GetType(LayerTableRecord)
            End Get
        End Property
    End Class

    Public NotInheritable Class TextStyleTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
        Friend Overrides ReadOnly Property RecordType As Type
            Get
                Return GetType(TextStyleTableRecord)
            End Get
        End Property
    End Class

    Public NotInheritable Class LinetypeTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
        Friend Overrides ReadOnly Property RecordType As Type
            Get
                Return GetType(LinetypeTableRecord)
            End Get
        End Property
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property

        Private _locked, _frozen, _off As Boolean
        Private _plottable As Boolean = True
        Private _color As Autodesk.AutoCAD.Colors.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, 7)
        Private _lineWeight As LineWeight = CType(-3, LineWeight)
        Private _linetype As Long
        Private _transparency As Transparency = New Transparency(CByte(255))

        Public Property IsLocked As Boolean
            Get
                Return _locked
            End Get
            Set(value As Boolean)
                AssertWrite()
                _locked = value
            End Set
        End Property

        Public Property IsFrozen As Boolean
            Get
                Return _frozen
            End Get
            Set(value As Boolean)
                AssertWrite()
                _frozen = value
            End Set
        End Property

        Public Property IsOff As Boolean
            Get
                Return _off
            End Get
            Set(value As Boolean)
                AssertWrite()
                _off = value
            End Set
        End Property

        Public Property IsPlottable As Boolean
            Get
                Return _plottable
            End Get
            Set(value As Boolean)
                AssertWrite()
                _plottable = value
            End Set
        End Property

        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                AssertWrite()
                _color = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                AssertWrite()
                _lineWeight = value
            End Set
        End Property

        <Saved("Linetype", GetType(LinetypeTableRecord))>
        Public Property LinetypeObjectId As ObjectId
            Get
                If Db Is Nothing OrElse _linetype = 0 Then Return ObjectId.Null
                Return New ObjectId(Db, _linetype)
            End Get
            Set(value As ObjectId)
                AssertWrite()
                _linetype = value.HandleValue
            End Set
        End Property

        Public Property Transparency As Transparency
            Get
                Return _transparency
            End Get
            Set(value As Transparency)
                AssertWrite()
                _transparency = value
            End Set
        End Property

        ''' <summary>A layer without a linetype gets Continuous.</summary>
        Friend Sub TakeDatabaseDefaults(db As Database)
            If _linetype <> 0 AndAlso TypeOf db.Find(_linetype) Is LinetypeTableRecord Then Return
            Dim lt = TryCast(db.Find(db.LinetypeTableId.HandleValue), SymbolTable)
            Dim rec = If(lt Is Nothing, Nothing, lt.FindRecord("Continuous"))
            If rec IsNot Nothing Then _linetype = rec.HandleValue
        End Sub
    End Class

    Public NotInheritable Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "STYLE"
            End Get
        End Property
    End Class

    Public NotInheritable Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LTYPE"
            End Get
        End Property
    End Class

End Namespace
