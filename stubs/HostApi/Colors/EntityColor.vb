' Part of the host stand-in, written from the project's calls: a colour as the graphics side takes it,
' given by its red, green and blue bytes.

Namespace Autodesk.AutoCAD.Colors

    Public Structure EntityColor
        Private ReadOnly _value As Integer

        Public Sub New(red As Byte, green As Byte, blue As Byte)
            _value = (CInt(red) << 16) Or (CInt(green) << 8) Or blue
        End Sub

        Public ReadOnly Property Red As Byte
            Get
                Return CByte((_value >> 16) And &HFF)
            End Get
        End Property

        Public ReadOnly Property Green As Byte
            Get
                Return CByte((_value >> 8) And &HFF)
            End Get
        End Property

        Public ReadOnly Property Blue As Byte
            Get
                Return CByte(_value And &HFF)
            End Get
        End Property
    End Structure

End Namespace
