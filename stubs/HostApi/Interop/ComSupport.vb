' Part of the host stand-in (the host's COM API), written from the project's calls: what the COM wrappers
' share. Every COM object is a thin wrapper over an object of the drawing model (one wrapper per object,
' kept as long as the object lives). A COM call changes the model at once, as at the host: outside a
' transaction the object is opened for write just for that change; inside one the change is recorded in
' the top transaction like any other. As at the host, an entity on a locked layer is not changed.
' Copies (CopyObjects, Explode) and inserted drawing files go through the model's DatabaseCopier and
' Database.Insert.
' Errors reach the caller as COMException. Points are arrays of three doubles (passed as Object).

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Interop.Common

    Friend Module ComSupport

        Private ReadOnly Wrappers As New ConditionalWeakTable(Of DBObject, AcadObject)

        ''' <summary>The COM wrapper of a model object (always the same one for the same object).</summary>
        Friend Function Wrap(o As DBObject) As AcadObject
            If o Is Nothing Then Return Nothing
            Return Wrappers.GetValue(o, AddressOf NewWrapper)
        End Function

        Private Function NewWrapper(o As DBObject) As AcadObject
            Select Case True
                Case TypeOf o Is BlockReference : Return New AcadBlockReference(o)
                Case TypeOf o Is AttributeReference : Return New AcadAttributeReference(o)
                Case TypeOf o Is AttributeDefinition : Return New AcadAttribute(o)
                Case TypeOf o Is DBText : Return New AcadText(o)
                Case TypeOf o Is DBPoint : Return New AcadPoint(o)
                Case TypeOf o Is Polyline : Return New AcadLWPolyline(o)
                Case TypeOf o Is Polyline2d : Return New AcadPolyline(o)
                Case TypeOf o Is Circle : Return New AcadCircle(o)
                Case TypeOf o Is Hatch : Return New AcadHatch(o)
                Case TypeOf o Is Entity : Return New AcadEntity(o)
                Case TypeOf o Is BlockTableRecord
                    If String.Equals(CType(o, BlockTableRecord).Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then Return New AcadModelSpace(o)
                    Return New AcadBlock(o)
                Case TypeOf o Is LayerTableRecord : Return New AcadLayer(o)
                Case TypeOf o Is Layout : Return New AcadLayout(o)
                Case Else : Return New AcadObject(o)
            End Select
        End Function

        Friend Function Fail(message As String, Optional inner As System.Exception = Nothing) As COMException
            Return New COMException(message, inner)
        End Function

        ''' <summary>
        ''' Runs a change of a model object as a COM call makes it: the object is opened for write for the
        ''' change (an entity on a locked layer is refused unless checkLock is False), and model errors
        ''' come back as COMException.
        ''' </summary>
        Friend Sub Change(o As DBObject, action As Action, Optional checkLock As Boolean = True)
            If o.Database Is Nothing Then Throw Fail("The object is not in a drawing.")
            Dim was = o.OpenOutsideTransaction
            Try
                If Not o.IsWriteEnabled Then
                    If checkLock Then o.CheckLockedLayer()
                    o.OpenOutsideTransaction = True
                End If
                action()
            Catch ex As Runtime.Exception
                Throw Fail(ex.Message, ex)
            Finally
                o.OpenOutsideTransaction = was
            End Try
        End Sub

        ' ---- points ----

        ''' <summary>A point given as an array of two or three numbers (or as a Point3d).</summary>
        Friend Function ToPoint(value As Object) As Point3d
            If TypeOf value Is Point3d Then Return CType(value, Point3d)
            Dim a = TryCast(value, Array)
            If a Is Nothing OrElse a.Length < 2 OrElse a.Length > 3 Then Throw Fail("A point is an array of three numbers.")
            Return New Point3d(Convert.ToDouble(a.GetValue(a.GetLowerBound(0))),
                               Convert.ToDouble(a.GetValue(a.GetLowerBound(0) + 1)),
                               If(a.Length = 3, Convert.ToDouble(a.GetValue(a.GetLowerBound(0) + 2)), 0.0))
        End Function

        Friend Function ToArray(p As Point3d) As Double()
            Return New Double() {p.X, p.Y, p.Z}
        End Function

        ''' <summary>The model objects behind a COM object or an array (of any element type) of COM objects.</summary>
        Friend Function ModelObjects(value As Object) As List(Of DBObject)
            Dim list As New List(Of DBObject)
            Dim one = TryCast(value, AcadObject)
            If one IsNot Nothing Then
                list.Add(one.Obj)
                Return list
            End If
            Dim a = TryCast(value, Array)
            If a Is Nothing Then Throw Fail("Expected an array of objects.")
            For Each item In a
                Dim w = TryCast(item, AcadObject)
                If w Is Nothing Then Throw Fail("The array holds something that is not a drawing object.")
                list.Add(w.Obj)
            Next
            Return list
        End Function

        ' ---- the model ----

        ''' <summary>The COM name of the object's class: "AcDb" and the class name ("AcDbText", "AcDbPolyline" …).</summary>
        Friend Function ObjectNameOf(o As DBObject) As String
            Select Case True
                Case TypeOf o Is AttributeReference : Return "AcDbAttribute"
                Case TypeOf o Is Polyline : Return "AcDbPolyline"
            End Select
            Dim n = o.GetType().Name
            If n.StartsWith("DB", StringComparison.Ordinal) Then n = n.Substring(2)
            If n.EndsWith("2d", StringComparison.Ordinal) OrElse n.EndsWith("3d", StringComparison.Ordinal) Then
                n = n.Substring(n.Length - 2) & n.Substring(0, n.Length - 2)
            End If
            Return "AcDb" & n
        End Function

        Friend Function Table(db As Database, id As ObjectId) As SymbolTable
            Return CType(db.Find(id.HandleValue), SymbolTable)
        End Function

        ''' <summary>The live blocks of the drawing: model space, paper spaces and block definitions.</summary>
        Friend Function Blocks(db As Database) As List(Of BlockTableRecord)
            Return Table(db, db.BlockTableId).Records.Select(Function(h) TryCast(db.Find(h), BlockTableRecord)).
                Where(Function(b) b IsNot Nothing AndAlso Not b.IsErased).ToList()
        End Function

        ''' <summary>The document whose drawing this is (Nothing for a drawing opened without a document).</summary>
        Friend Function DocumentOf(db As Database) As Document
            If db Is Nothing Then Return Nothing
            Dim active = Core.Application.DocumentManager.MdiActiveDocument
            If active IsNot Nothing AndAlso active.Database Is db Then Return active
            Return AcadApplication.Current.KnownDocuments().FirstOrDefault(Function(d) d.Database Is db AndAlso Not d.IsDisposed)
        End Function

        ''' <summary>A selection filter from the COM pair of arrays (group codes and values), or Nothing.</summary>
        Friend Function FilterOf(filterType As Object, filterData As Object) As SelectionFilter
            If filterType Is Nothing OrElse filterType Is Type.Missing Then Return Nothing
            Dim codes = TryCast(filterType, Array), values = TryCast(filterData, Array)
            If codes Is Nothing OrElse values Is Nothing OrElse codes.Length <> values.Length Then Throw Fail("FilterType and FilterData must be arrays of the same length.")
            Dim tv As New List(Of TypedValue)
            For i = 0 To codes.Length - 1
                tv.Add(New TypedValue(Convert.ToInt32(codes.GetValue(codes.GetLowerBound(0) + i)), values.GetValue(values.GetLowerBound(0) + i)))
            Next
            Return New SelectionFilter(tv.ToArray())
        End Function
    End Module

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class DBObject

        ''' <summary>The object's COM object (AcadEntity, AcadBlockReference, AcadLayer …), the same one each time.</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return Interop.Common.ComSupport.Wrap(Me)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Module DocumentExtension

        ''' <summary>The document's COM object (an AcadDocument).</summary>
        <Extension>
        Public Function GetAcadDocument(doc As Document) As Object
            If doc Is Nothing Then Throw New ArgumentNullException(NameOf(doc))
            Return Interop.AcadApplication.Current.DocumentFor(doc)
        End Function
    End Module

End Namespace
