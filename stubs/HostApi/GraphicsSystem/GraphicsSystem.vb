' Part of the host stand-in, written from the project's calls: the host's graphics system (graphics
' kernels, off-screen devices, views and models) as the code uses it to take pictures of a block.
' Rendering is the host's own machinery; the stand-in does the plainest thing that lets the code go on:
' a view draws the blocks added to it from above onto the device's background, each entity in its colour
' (ByLayer through its layer, ByBlock through the block reference; colour 7 in black on a light
' background): curves along their pieces, hatches filled, regions and solids by their outlines, block
' references with their block; texts are not drawn (the stand-in has no font). Entities on layers that
' are off or frozen are left out. ZoomExtents fits the given box into the device, centred.

Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD

    ''' <summary>A string kept once (the host compares such strings by reference).</summary>
    Public NotInheritable Class UniqueString
        Private Shared ReadOnly Pool As New Dictionary(Of String, UniqueString)(StringComparer.Ordinal)
        Private ReadOnly _text As String

        Private Sub New(text As String)
            _text = text
        End Sub

        Public Shared Function Intern(text As String) As UniqueString
            SyncLock Pool
                Dim u As UniqueString = Nothing
                If Not Pool.TryGetValue(text, u) Then
                    u = New UniqueString(text)
                    Pool(text) = u
                End If
                Return u
            End SyncLock
        End Function

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsSystem

    Public Enum RendererType
        [Default] = 0
    End Enum

    ''' <summary>What a graphics kernel must offer (kept as given).</summary>
    Public NotInheritable Class KernelDescriptor
        Friend ReadOnly Requirements As New List(Of UniqueString)

        Public Sub New()
        End Sub

        Public Sub addRequirement(capability As UniqueString)
            Requirements.Add(capability)
        End Sub
    End Class

    ''' <summary>The stand-in's one graphics kernel: the plain renderer of this file.</summary>
    Public NotInheritable Class GraphicsKernel
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>The graphics system of a document.</summary>
    Public NotInheritable Class Manager
        Private Shared ReadOnly Kernel As New GraphicsKernel()

        Friend Sub New()
        End Sub

        Public Shared Function AcquireGraphicsKernel(descriptor As KernelDescriptor) As GraphicsKernel
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))
            Return Kernel
        End Function

        Public Function CreateAutoCADOffScreenDevice(kernel As GraphicsKernel) As Device
            Return New Device()
        End Function

        Public Function CreateAutoCADModel(kernel As GraphicsKernel) As Model
            Return New Model()
        End Function
    End Class

    ''' <summary>The drawables of a view (the stand-in keeps them in the view itself).</summary>
    Public NotInheritable Class Model
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An off-screen device: a picture size, a background and its views.</summary>
    Public NotInheritable Class Device
        Implements IDisposable

        Friend Size As New Size(1, 1)
        Friend ReadOnly Views As New List(Of View)

        Friend Sub New()
        End Sub

        Public Sub OnSize(size As Size)
            If size.Width <= 0 OrElse size.Height <= 0 Then Throw New ArgumentException("device size")
            Me.Size = size
        End Sub

        Public Property DeviceRenderType As RendererType

        Public Property BackgroundColor As Color = Color.Black

        Public Function Add(view As View) As Boolean
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            If Not Views.Contains(view) Then Views.Add(view)
            view.Device = Me
            Return True
        End Function

        ''' <summary>Brings the views up to date: the stand-in draws when a snapshot is taken.</summary>
        Public Sub Update()
        End Sub

        Public Sub EraseAll()
            For Each v In Views
                v.Device = Nothing
            Next
            Views.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            EraseAll()
        End Sub
    End Class

    ''' <summary>A view: the blocks it shows and the part of the world it looks at.</summary>
    Public NotInheritable Class View
        Implements IDisposable

        Friend Device As Device
        Private ReadOnly _blocks As New List(Of BlockTableRecord)
        Private _min As Point3d
        Private _max As New Point3d(1, 1, 0)

        Public Sub New()
        End Sub

        Public Property VisualStyle As GraphicsInterface.VisualStyle

        Public Function Add(drawable As BlockTableRecord, model As Model) As Boolean
            If drawable Is Nothing Then Throw New ArgumentNullException(NameOf(drawable))
            _blocks.Add(drawable)
            Return True
        End Function

        ''' <summary>Looks at the box from min to max (seen from above).</summary>
        Public Sub ZoomExtents(minPoint As Point3d, maxPoint As Point3d)
            _min = New Point3d(Math.Min(minPoint.X, maxPoint.X), Math.Min(minPoint.Y, maxPoint.Y), 0)
            _max = New Point3d(Math.Max(minPoint.X, maxPoint.X), Math.Max(minPoint.Y, maxPoint.Y), 0)
        End Sub

        Public Sub EraseAll()
            _blocks.Clear()
        End Sub

        ''' <summary>The picture of the rectangle of the device (the view must be on a device).</summary>
        Public Function GetSnapshot(region As Rectangle) As Bitmap
            If Device Is Nothing Then Throw New InvalidOperationException("the view is on no device")
            Dim full As New Bitmap(Device.Size.Width, Device.Size.Height)
            Using g = Graphics.FromImage(full)
                g.Clear(Device.BackgroundColor)
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                ' World to pixel: the box fits the device, centred; Y runs up in the world and down in the picture.
                Dim w = Math.Max(_max.X - _min.X, 0.000000001), h = Math.Max(_max.Y - _min.Y, 0.000000001)
                Dim scale = Math.Min((Device.Size.Width - 1) / w, (Device.Size.Height - 1) / h)
                Dim ox = (Device.Size.Width - 1 - w * scale) / 2, oy = (Device.Size.Height - 1 - h * scale) / 2
                Dim toPixel = Function(p As Point3d) New PointF(CSng(ox + (p.X - _min.X) * scale), CSng(Device.Size.Height - 1 - (oy + (p.Y - _min.Y) * scale)))
                Dim painter As New Painter(g, toPixel, Device.BackgroundColor)
                For Each b In _blocks
                    painter.DrawBlock(b, Matrix3d.Identity, Nothing, 0)
                Next
            End Using
            Dim r = Rectangle.Intersect(region, New Rectangle(0, 0, full.Width, full.Height))
            If r.Width <= 0 OrElse r.Height <= 0 Then Return Nothing
            If r.Size = full.Size Then Return full
            Dim part = full.Clone(r, full.PixelFormat)
            full.Dispose()
            Return part
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            EraseAll()
        End Sub
    End Class

    ''' <summary>The plain renderer behind View.GetSnapshot.</summary>
    Friend NotInheritable Class Painter
        Private ReadOnly _g As Graphics
        Private ReadOnly _toPixel As Func(Of Point3d, PointF)
        Private ReadOnly _background As Color

        Friend Sub New(g As Graphics, toPixel As Func(Of Point3d, PointF), background As Color)
            _g = g
            _toPixel = toPixel
            _background = background
        End Sub

        Friend Sub DrawBlock(block As BlockTableRecord, m As Matrix3d, blockColor As Colors.Color, depth As Integer)
            If depth > 32 Then Return
            For Each e In block.LiveEntities()
                If Not e.Visible OrElse LayerHidden(e) Then Continue For
                Dim col = ColorOf(e, blockColor)
                Select Case True
                    Case TypeOf e Is BlockReference
                        Dim br = CType(e, BlockReference)
                        Dim def = TryCast(br.Database.Find(br.BlockTableRecord.HandleValue), BlockTableRecord)
                        If def IsNot Nothing Then DrawBlock(def, m * br.BlockTransform, If(e.Color.ColorMethod = Colors.ColorMethod.ByBlock, blockColor, EffectiveColor(e, blockColor)), depth + 1)
                    Case TypeOf e Is Hatch
                        Dim h = CType(e, Hatch)
                        Using path As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Alternate)
                            For i = 0 To h.NumberOfLoops - 1
                                Dim pts = Outline(h.GetLoopAt(i).Pieces, m)
                                If pts.Count > 2 Then path.AddPolygon(pts.ToArray())
                            Next
                            Using br As New SolidBrush(col)
                                _g.FillPath(br, path)
                            End Using
                        End Using
                    Case TypeOf e Is Curve
                        DrawOutline(CType(e, Curve).Pieces(), m, col)
                    Case TypeOf e Is DatabaseServices.Region
                        Dim r = CType(e, DatabaseServices.Region)
                        For Each l In r.Outer.Concat(r.Holes)
                            DrawOutline(l.ToList(), m * r.Transform, col)
                        Next
                    Case TypeOf e Is Solid3d
                        Dim ext As Extents3d
                        If e.TryGetExtents(ext) Then
                            Dim a = ext.MinPoint, b = ext.MaxPoint
                            DrawOutline(New List(Of CurveSeg) From {
                                CurveSeg.Line(New Point3d(a.X, a.Y, 0), New Point3d(b.X, a.Y, 0)), CurveSeg.Line(New Point3d(b.X, a.Y, 0), New Point3d(b.X, b.Y, 0)),
                                CurveSeg.Line(New Point3d(b.X, b.Y, 0), New Point3d(a.X, b.Y, 0)), CurveSeg.Line(New Point3d(a.X, b.Y, 0), New Point3d(a.X, a.Y, 0))}, m, col)
                        End If
                End Select
            Next
        End Sub

        Private Shared Function LayerHidden(e As Entity) As Boolean
            Dim layer = TryCast(If(e.Database Is Nothing, Nothing, e.Database.Find(e.LayerId.HandleValue)), LayerTableRecord)
            Return layer IsNot Nothing AndAlso (layer.IsOff OrElse layer.IsFrozen)
        End Function

        ''' <summary>The entity's own colour: its layer's for ByLayer, the block's for ByBlock.</summary>
        Private Shared Function EffectiveColor(e As Entity, blockColor As Colors.Color) As Colors.Color
            Select Case e.Color.ColorMethod
                Case Colors.ColorMethod.ByLayer
                    Dim layer = TryCast(If(e.Database Is Nothing, Nothing, e.Database.Find(e.LayerId.HandleValue)), LayerTableRecord)
                    Return If(layer Is Nothing, Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7), layer.Color)
                Case Colors.ColorMethod.ByBlock
                    Return If(blockColor, Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7))
                Case Else
                    Return e.Color
            End Select
        End Function

        Private Function ColorOf(e As Entity, blockColor As Colors.Color) As Color
            Dim c = EffectiveColor(e, blockColor)
            ' Colour 7 is white on a dark background and black on a light one.
            If c.ColorMethod = Colors.ColorMethod.ByAci AndAlso c.ColorIndex = 7 Then
                Return If(_background.GetBrightness() > 0.5, Color.Black, Color.White)
            End If
            Return Color.FromArgb(255, c.ColorValue)
        End Function

        ''' <summary>The pixels along the pieces (arcs followed in steps of at most 5 degrees).</summary>
        Private Function Outline(segs As List(Of CurveSeg), m As Matrix3d) As List(Of PointF)
            Dim pts As New List(Of PointF)
            For Each s In segs
                If pts.Count = 0 Then pts.Add(_toPixel(m.Apply(s.P1)))
                If s.IsArc Then
                    Dim n = Math.Max(2, CInt(Math.Ceiling(Math.Abs(s.Sweep) / (Math.PI / 36))))
                    For k = 1 To n
                        pts.Add(_toPixel(m.Apply(s.PointAt(k / n))))
                    Next
                Else
                    pts.Add(_toPixel(m.Apply(s.P2)))
                End If
            Next
            Return pts
        End Function

        Private Sub DrawOutline(segs As List(Of CurveSeg), m As Matrix3d, col As Color)
            Dim pts = Outline(segs, m)
            If pts.Count < 2 Then Return
            Using pen As New Pen(col, 1)
                _g.DrawLines(pen, pts.ToArray())
            End Using
        End Sub
    End Class

End Namespace
