' Part of the host stand-in (the host's COM API), written from the project's calls: blocks and layers as
' COM objects (AcadBlocks, AcadBlock, AcadModelSpace, AcadLayers, AcadLayer) and the drawing's database
' and layout (AcadDatabase, AcadLayout), over the symbol tables of the drawing model.

Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>The blocks of a drawing: model space, paper space and the block definitions.</summary>
    Public Class AcadBlocks
        Implements IEnumerable

        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        ''' <summary>The block of that name.</summary>
        Public Function Item(Index As Object) As AcadBlock
            Dim rec = Table(_db, _db.BlockTableId).FindRecord(CStr(Index))
            If rec Is Nothing OrElse rec.IsErased Then Throw Fail("No block named " & CStr(Index) & ".")
            Return CType(Wrap(rec), AcadBlock)
        End Function

        ''' <summary>A new block definition with the given base point (a block of that name is returned as it is).</summary>
        Public Function Add(InsertionPoint As Object, Name As String) As AcadBlock
            Dim existing = _db.Block(Name)
            If existing IsNot Nothing AndAlso Not existing.IsErased Then Return CType(Wrap(existing), AcadBlock)
            Dim origin = ToPoint(InsertionPoint)
            Dim btr As New BlockTableRecord()
            btr.Name = Name
            btr.Origin = origin
            Dim bt = Table(_db, _db.BlockTableId)
            Change(bt, Sub() bt.Add(btr))
            Return CType(Wrap(btr), AcadBlock)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Blocks(_db).Select(Function(b) Wrap(b)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A block: its entities, and the calls that add new ones to it.</summary>
    Public Class AcadBlock
        Inherits AcadObject
        Implements IEnumerable

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Friend ReadOnly Property Btr As BlockTableRecord
            Get
                Return CType(Obj, BlockTableRecord)
            End Get
        End Property

        Public Property Name As String
            Get
                Return Btr.Name
            End Get
            Set(value As String)
                Change(Btr, Sub() Btr.Name = value)
            End Set
        End Property

        ''' <summary>The units the block is drawn in (the block's Units in the drawing model).</summary>
        Public Property Units As AcInsertUnits
            Get
                Return CType(CInt(Btr.Units), AcInsertUnits)
            End Get
            Set(value As AcInsertUnits)
                If value < AcInsertUnits.acInsertUnitsUnitless Then Throw Fail("Unknown insert units " & CInt(value) & ".")
                Change(Btr, Sub() Btr.Units = CType(CInt(value), UnitsValue), checkLock:=False)
            End Set
        End Property

        ''' <summary>Erases the block definition with its entities; refused for a layout's block and a block still inserted.</summary>
        Public Overrides Sub Delete()
            If Btr.IsLayout Then Throw Fail("The block of a layout cannot be deleted.")
            If Btr.GetBlockReferenceIds(True, False).Count > 0 Then Throw Fail("The block " & Btr.Name & " is still inserted.")
            MyBase.Delete()
        End Sub

        ''' <summary>The entities of the block, in drawing order.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Btr.LiveEntities().Select(Function(e) Wrap(e)).ToList().GetEnumerator()
        End Function

        ''' <summary>Appends a new entity to this block, as a COM call does.</summary>
        Private Function Append(Of T As Entity)(e As T) As T
            Change(Btr, Sub() Btr.AppendEntity(e), checkLock:=False)
            Return e
        End Function

        ''' <summary>
        ''' Inserts a block: Name is a block of the drawing, or a drawing file (a path, or a name ending in
        ''' .dwg), whose model space then becomes the block named after the file. The reference gets an
        ''' attribute with the default value for each attribute definition of the block.
        ''' </summary>
        Public Function InsertBlock(InsertionPoint As Object, Name As String, Xscale As Double, Yscale As Double, Zscale As Double, Rotation As Double) As AcadBlockReference
            Dim db = Btr.Database
            Dim position = ToPoint(InsertionPoint)
            Dim def As BlockTableRecord
            If Name.Contains("\") OrElse Name.Contains("/") OrElse Name.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then
                Dim fileName = Name.Split("\"c, "/"c).Last()
                Dim blockName = If(fileName.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase), fileName.Substring(0, fileName.Length - 4), fileName)
                Dim source As New Database(False, True)
                Try
                    source.ReadDwgFile(Path.GetFullPath(Name), FileShare.Read, True, "")
                    def = CType(db.Find(db.Insert(blockName, source, False).HandleValue), BlockTableRecord)
                Catch ex As Runtime.Exception
                    Throw Fail(ex.Message, ex)
                Finally
                    source.Dispose()
                End Try
            Else
                def = db.Block(Name)
                If def Is Nothing OrElse def.IsErased OrElse def.IsLayout Then Throw Fail("No block named " & Name & ".")
            End If
            Dim br = Append(New BlockReference(position, def.ObjectId) With {
                .ScaleFactors = New Scale3d(Xscale, Yscale, Zscale),
                .Rotation = Rotation})
            For Each ad In def.LiveEntities().OfType(Of AttributeDefinition)()
                If ad.Constant Then Continue For
                Dim ar As New AttributeReference()
                ar.SetAttributeFromBlock(ad, br.BlockTransform)
                br.AttributeCollection.AppendAttribute(ar)
            Next
            Return CType(Wrap(br), AcadBlockReference)
        End Function

        Public Function AddPoint(Point As Object) As AcadPoint
            Return CType(Wrap(Append(New DBPoint(ToPoint(Point)))), AcadPoint)
        End Function

        ''' <summary>
        ''' A new hatch without boundary (AppendOuterLoop gives it one) with the pattern of that name
        ''' (SOLID fills). The stand-in's hatches do not follow their boundary entities, associative or not.
        ''' </summary>
        Public Function AddHatch(PatternType As Integer, PatternName As String, Associativity As Boolean) As AcadHatch
            If PatternType < AcPatternType.acHatchPatternTypeUserDefined OrElse PatternType > AcPatternType.acHatchPatternTypeCustomDefined Then Throw Fail("Unknown pattern type " & PatternType & ".")
            Dim h As New Hatch()
            h.PatternName = PatternName
            Return CType(Wrap(Append(h)), AcadHatch)
        End Function

        ''' <summary>A left-aligned text with its insertion point at the given point.</summary>
        Public Function AddText(TextString As String, InsertionPoint As Object, Height As Double) As AcadText
            Dim t As New DBText()
            t.Position = ToPoint(InsertionPoint)
            t.Height = Height
            t.TextString = TextString
            Return CType(Wrap(Append(t)), AcadText)
        End Function
    End Class

    Public Interface IAcadModelSpace
        Function InsertBlock(InsertionPoint As Object, Name As String, Xscale As Double, Yscale As Double, Zscale As Double, Rotation As Double) As AcadBlockReference
    End Interface

    ''' <summary>The model space block.</summary>
    Public Class AcadModelSpace
        Inherits AcadBlock
        Implements IAcadModelSpace

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private Function IAcadModelSpace_InsertBlock(InsertionPoint As Object, Name As String, Xscale As Double, Yscale As Double, Zscale As Double, Rotation As Double) As AcadBlockReference Implements IAcadModelSpace.InsertBlock
            Return InsertBlock(InsertionPoint, Name, Xscale, Yscale, Zscale, Rotation)
        End Function
    End Class

    ''' <summary>The layers of a drawing.</summary>
    Public Class AcadLayers

        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        ''' <summary>The layer of that name.</summary>
        Public Function Item(Index As Object) As AcadLayer
            Dim rec = Table(_db, _db.LayerTableId).FindRecord(CStr(Index))
            If rec Is Nothing OrElse rec.IsErased Then Throw Fail("No layer named " & CStr(Index) & ".")
            Return CType(Wrap(rec), AcadLayer)
        End Function

        ''' <summary>A new layer (colour 7, Continuous); a layer of that name is returned as it is.</summary>
        Public Function Add(Name As String) As AcadLayer
            Dim tb = Table(_db, _db.LayerTableId)
            Dim rec = tb.FindRecord(Name)
            If rec IsNot Nothing AndAlso Not rec.IsErased Then Return CType(Wrap(rec), AcadLayer)
            Dim layer As New LayerTableRecord()
            layer.Name = Name
            Change(tb, Sub() tb.Add(layer))
            Return CType(Wrap(layer), AcadLayer)
        End Function
    End Class

    ''' <summary>A layer.</summary>
    Public Class AcadLayer
        Inherits AcadObject

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Private ReadOnly Property Rec As LayerTableRecord
            Get
                Return CType(Obj, LayerTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Rec.Name
            End Get
        End Property

        ''' <summary>The layer's colour index (a true colour gives the nearest index).</summary>
        Public Property color As AcColor
            Get
                Return CType(CInt(Rec.Color.ColorIndex), AcColor)
            End Get
            Set(value As AcColor)
                If value < 1 OrElse value > 255 Then Throw Fail("A layer's colour is an index from 1 to 255.")
                Change(Rec, Sub() Rec.Color = Global.Autodesk.AutoCAD.Colors.Color.FromColorIndex(Global.Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(value)))
            End Set
        End Property

        ''' <summary>The name of the layer's linetype; the linetype must be in the drawing.</summary>
        Public Property Linetype As String
            Get
                Dim lt = TryCast(Rec.Database.Find(Rec.LinetypeObjectId.HandleValue), SymbolTableRecord)
                Return If(lt Is Nothing, "", lt.Name)
            End Get
            Set(value As String)
                Dim db = Rec.Database
                Dim lt = Table(db, db.LinetypeTableId).FindRecord(value)
                If lt Is Nothing OrElse lt.IsErased Then Throw Fail("No linetype named " & value & ".")
                Change(Rec, Sub() Rec.LinetypeObjectId = lt.ObjectId)
            End Set
        End Property

        Public Property Lineweight As AcLineWeight
            Get
                Return CType(CInt(Rec.LineWeight), AcLineWeight)
            End Get
            Set(value As AcLineWeight)
                Change(Rec, Sub() Rec.LineWeight = CType(CInt(value), LineWeight))
            End Set
        End Property
    End Class

    ''' <summary>The drawing's database as a COM object.</summary>
    Public Class AcadDatabase

        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Public ReadOnly Property ModelSpace As AcadModelSpace
            Get
                Return CType(Wrap(_db.Block(BlockTableRecord.ModelSpace)), AcadModelSpace)
            End Get
        End Property
    End Class

    ''' <summary>A layout (model or paper).</summary>
    Public Class AcadLayout
        Inherits AcadObject

        Friend Sub New(o As DBObject)
            MyBase.New(o)
        End Sub

        Public ReadOnly Property ModelType As Boolean
            Get
                Return CType(Obj, Layout).ModelType
            End Get
        End Property
    End Class

End Namespace
