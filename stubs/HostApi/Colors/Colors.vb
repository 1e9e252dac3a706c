' Part of the host stand-in, written from the project's calls: colours and transparency of the drawing model
' (index colours 1-255 of the host's usual palette, ByLayer, ByBlock and true colours).

Imports System.Globalization

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>A colour as the drawing model keeps it; immutable.</summary>
    Public NotInheritable Class Color

        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short
        Private ReadOnly _rgb As Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, rgb As Drawing.Color)
            _method = method
            _index = index
            _rgb = rgb
        End Sub

        ''' <summary>Index 0 is ByBlock, 256 is ByLayer, 1 to 255 are palette colours.</summary>
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            If colorIndex = 256 OrElse colorMethod = ColorMethod.ByLayer Then Return New Color(ColorMethod.ByLayer, 256, Drawing.Color.White)
            If colorIndex = 0 OrElse colorMethod = ColorMethod.ByBlock Then Return New Color(ColorMethod.ByBlock, 0, Drawing.Color.White)
            If colorIndex < 0 OrElse colorIndex > 256 Then Throw New ArgumentOutOfRangeException(NameOf(colorIndex))
            Return New Color(ColorMethod.ByAci, colorIndex, AciToRgb(colorIndex))
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, -1, Drawing.Color.FromArgb(red, green, blue))
        End Function

        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return _method
            End Get
        End Property

        ''' <summary>The palette index; a true colour gives the nearest palette index.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                If _method = ColorMethod.ByColor Then Return NearestAci(_rgb)
                Return _index
            End Get
        End Property

        ''' <summary>The RGB value (ByLayer and ByBlock give white, as they have no colour of their own).</summary>
        Public ReadOnly Property ColorValue As Drawing.Color
            Get
                Return _rgb
            End Get
        End Property

        Public Overrides Function ToString() As String
            Select Case _method
                Case ColorMethod.ByLayer : Return "ByLayer"
                Case ColorMethod.ByBlock : Return "ByBlock"
                Case ColorMethod.ByColor : Return _rgb.R & "," & _rgb.G & "," & _rgb.B
                Case Else : Return _index.ToString(CultureInfo.InvariantCulture)
            End Select
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.ToString() = ToString()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        ''' <summary>Reads the form ToString writes: ByLayer, ByBlock, an index, or r,g,b.</summary>
        Friend Shared Function Parse(text As String) As Color
            Dim t = text.Trim()
            If t.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then Return FromColorIndex(ColorMethod.ByLayer, 256)
            If t.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) Then Return FromColorIndex(ColorMethod.ByBlock, 0)
            Dim parts = t.Split(","c)
            If parts.Length = 3 Then Return FromRgb(CByte(parts(0)), CByte(parts(1)), CByte(parts(2)))
            Return FromColorIndex(ColorMethod.ByAci, Short.Parse(t, CultureInfo.InvariantCulture))
        End Function

        ' The palette: 1-9 are the named colours, 10-249 run round the hue circle in steps of 15 degrees
        ' with five brightness levels, each in a full and a pale tone; 250-255 are greys.
        Private Shared Function AciToRgb(index As Integer) As Drawing.Color
            Select Case index
                Case 1 : Return Drawing.Color.FromArgb(255, 0, 0)
                Case 2 : Return Drawing.Color.FromArgb(255, 255, 0)
                Case 3 : Return Drawing.Color.FromArgb(0, 255, 0)
                Case 4 : Return Drawing.Color.FromArgb(0, 255, 255)
                Case 5 : Return Drawing.Color.FromArgb(0, 0, 255)
                Case 6 : Return Drawing.Color.FromArgb(255, 0, 255)
                Case 7 : Return Drawing.Color.FromArgb(255, 255, 255)
                Case 8 : Return Drawing.Color.FromArgb(128, 128, 128)
                Case 9 : Return Drawing.Color.FromArgb(192, 192, 192)
            End Select
            ' The greys here are spread evenly from 51 to 255 (251 gives 92, 252 gives 133),
            ' unlike AutoCAD's palette, whose greys 251 to 254 are not evenly spaced.
            If index >= 250 Then
                Dim g = CInt(51 + (index - 250) * 40.8)
                If index = 250 Then g = 51
                Return Drawing.Color.FromArgb(g, g, g)
            End If
            Dim hue = ((index \ 10) - 1) * 15.0
            Dim level = (index Mod 10) \ 2
            Dim pale = (index Mod 2) = 1
            Dim value = New Double() {1.0, 0.8, 0.6, 0.5, 0.3}(level)
            Dim sat = If(pale, 0.5, 1.0)
            Return FromHsv(hue, sat, value)
        End Function

        Private Shared Function FromHsv(h As Double, s As Double, v As Double) As Drawing.Color
            Dim c = v * s
            Dim x = c * (1 - Math.Abs((h / 60) Mod 2 - 1))
            Dim m = v - c
            Dim r, g, b As Double
            Select Case CInt(Math.Floor(h / 60)) Mod 6
                Case 0 : r = c : g = x : b = 0
                Case 1 : r = x : g = c : b = 0
                Case 2 : r = 0 : g = c : b = x
                Case 3 : r = 0 : g = x : b = c
                Case 4 : r = x : g = 0 : b = c
                Case Else : r = c : g = 0 : b = x
            End Select
            Return Drawing.Color.FromArgb(CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255))
        End Function

        Private Shared Function NearestAci(rgb As Drawing.Color) As Short
            Dim best As Short = 7, bestD = Double.MaxValue
            For i As Short = 1 To 255
                Dim c = AciToRgb(i)
                Dim d = (CDbl(c.R) - rgb.R) ^ 2 + (CDbl(c.G) - rgb.G) ^ 2 + (CDbl(c.B) - rgb.B) ^ 2
                If d < bestD Then bestD = d : best = i
            Next
            Return best
        End Function
    End Class

    Public Enum TransparencyMethod
        ByLayer = 0
        ByBlock = 1
        ByAlpha = 2
    End Enum

    ''' <summary>Transparency as an alpha value (255 opaque) or ByLayer/ByBlock.</summary>
    Public Structure Transparency

        Private ReadOnly _method As TransparencyMethod
        Private ReadOnly _alpha As Byte

        Public Sub New(alpha As Byte)
            _method = TransparencyMethod.ByAlpha
            _alpha = alpha
        End Sub

        Public Sub New(method As TransparencyMethod)
            _method = method
            _alpha = 255
        End Sub

        Public Overrides Function ToString() As String
            Select Case _method
                Case TransparencyMethod.ByLayer : Return "ByLayer"
                Case TransparencyMethod.ByBlock : Return "ByBlock"
                Case Else : Return _alpha.ToString(CultureInfo.InvariantCulture)
            End Select
        End Function

        Friend Shared Function Parse(text As String) As Transparency
            Dim t = text.Trim()
            If t.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then Return New Transparency(TransparencyMethod.ByLayer)
            If t.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) Then Return New Transparency(TransparencyMethod.ByBlock)
            Return New Transparency(Byte.Parse(t, CultureInfo.InvariantCulture))
        End Function
    End Structure

End Namespace
