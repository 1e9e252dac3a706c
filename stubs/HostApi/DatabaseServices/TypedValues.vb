' Part of the host stand-in, written from the project's calls: typed values (a DXF group code with a value),
' the group codes the project names, and result buffers (lists of typed values).

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DxfCode
        Start = 0
        LayerName = 8
        LayoutName = 410
        ExtendedDataRegAppName = 1001
        ExtendedDataHandle = 1005
    End Enum

    Public Structure TypedValue
        Private ReadOnly _code As Short
        Private ReadOnly _value As Object

        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode)
            _value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "(" & _code & "," & Convert.ToString(_value, Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    Public NotInheritable Class ResultBuffer
        Inherits Runtime.DisposableWrapper
        Implements IEnumerable

        Private ReadOnly _items As New List(Of TypedValue)

        Public Sub New()
        End Sub

        Public Sub New(ParamArray values As TypedValue())
            If values IsNot Nothing Then _items.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            _items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return _items.ToArray()
        End Function

        ''' <summary>The stand-in's buffers live in managed memory only: the null pointer.</summary>
        Public ReadOnly Property UnmanagedObject As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
