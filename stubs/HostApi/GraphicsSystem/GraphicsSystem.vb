' Part of the host stand-in, written from the project's calls: the host's graphics system (offscreen
' devices, views and models) and its interned strings. The host's renderer is not rebuilt: the stand-in's
' view draws the lines and arcs of the entities it was given (text as its box, blocks with their contents,
' entities on frozen, switched-off or view-frozen layers left out) into a bitmap, with the zoom window
' fitted to the picture (aspect ratio kept, centred, Y up), each in its colour (ByLayer through its layer;
' ByBlock and white as black, so that they show on a light background).

Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD

    ''' <summary>A string the host keeps once (a name of a graphics kernel requirement).</summary>
    Public NotInheritable Class UniqueString

        Private Shared ReadOnly _all As New Dictionary(Of String, UniqueString)(StringComparer.Ordinal)
        Private ReadOnly _text As String

        Private Sub New(text As String)
            _text = text
        End Sub

        Public Shared Function Intern(value As String) As UniqueString
            SyncLock _all
                Dim u As UniqueString = Nothing
                If Not _all.TryGetValue(value, u) Then
                    u = New UniqueString(value)
                    _all(value) = u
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
        Optimized2D = 1
        FullRender = 3
    End Enum

    Public Class KernelDescriptor
        Friend ReadOnly Requirements As New List(Of UniqueString)

        Public Sub addRequirement(requirement As UniqueString)
            If Not Requirements.Contains(requirement) Then Requirements.Add(requirement)
        End Sub
    End Class

    Public Class GraphicsKernel
        Friend Sub New(descriptor As KernelDescriptor)
            Me.Descriptor = descriptor
        End Sub

        Friend ReadOnly Descriptor As KernelDescriptor
    End Class

    ''' <summary>A document's graphics manager: it makes devices, models and views.</summary>
    Public Class Manager

        Private ReadOnly _document As ApplicationServices.Document

        Friend Sub New(document As ApplicationServices.Document)
            _document = document
        End Sub

        Public Shared Function AcquireGraphicsKernel(descriptor As KernelDescriptor) As GraphicsKernel
            Return New GraphicsKernel(descriptor)
        End Function

        Public Function CreateAutoCADOffScreenDevice(kernel As GraphicsKernel) As Device
            Return New Device()
        End Function

        Public Function CreateAutoCADModel(kernel As GraphicsKernel) As Model
            Return New Model()
        End Function

        ''' <summary>The view of the drawing window with the viewport number: its model space, zoomed to its extents.</summary>
        Public Function GetCurrentAcGsView(vportNum As Integer) As View
            Dim v As New View()
            Dim db = _document.Database
            Dim ms = db.Block(BlockTableRecord.ModelSpace)
            If ms IsNot Nothing Then
                v.Add(ms, New Model())
                v.ZoomExtents(db.Extmin, db.Extmax)
            End If
            Return v
        End Function
    End Class

    ''' <summary>What a view's contents are kept in for drawing.</summary>
    Public Class Model
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A drawing surface of a size in pixels, with a background colour, that shows views.</summary>
    Public Class Device
        Implements IDisposable

        Friend Size As Size = New Size(1, 1)
        Friend ReadOnly Views As New List(Of View)

        Friend Sub New()
        End Sub

        Public Property DeviceRenderType As RendererType
        Public Property BackgroundColor As Color = Color.White

        Public Sub OnSize(size As Size)
            Me.Size = size
        End Sub

        Public Function Add(view As View) As Boolean
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            If Not Views.Contains(view) Then Views.Add(view)
            view.Device = Me
            Return True
        End Function

        Public Function [Erase](view As View) As Boolean
            If view IsNot Nothing AndAlso Views.Remove(view) Then
                view.Device = Nothing
                Return True
            End If
            Return False
        End Function

        Public Sub EraseAll()
            For Each v In Views
                v.Device = Nothing
            Next
            Views.Clear()
        End Sub

        ''' <summary>Brings the device up to date: the stand-in draws only when a snapshot is taken.</summary>
        Public Sub Update()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            EraseAll()
        End Sub
    End Class

    ''' <summary>A view of drawables (blocks or entities), zoomed to a window, drawn into a bitmap by GetSnapshot.</summary>
    Public Class View
        Implements IDisposable

        Private ReadOnly _drawables As New List(Of DBObject)
        Private ReadOnly _frozen As New HashSet(Of Long)
        Private _min As Point3d
        Private _max As Point3d
        Private _zoomed As Boolean
        Friend Device As Device

        Public Property VisualStyle As GraphicsInterface.VisualStyle

        Public Function Add(drawable As DBObject, model As Model) As Boolean
            If drawable Is Nothing Then Throw New ArgumentNullException(NameOf(drawable))
            If Not _drawables.Contains(drawable) Then _drawables.Add(drawable)
            Return True
        End Function

        Public Sub EraseAll()
            _drawables.Clear()
        End Sub

        Public Sub ZoomExtents(minPoint As Point3d, maxPoint As Point3d)
            _min = New Point3d(Math.Min(minPoint.X, maxPoint.X), Math.Min(minPoint.Y, maxPoint.Y), Math.Min(minPoint.Z, maxPoint.Z))
            _max = New Point3d(Math.Max(minPoint.X, maxPoint.X), Math.Max(minPoint.Y, maxPoint.Y), Math.Max(minPoint.Z, maxPoint.Z))
            _zoomed = True
        End Sub

        ''' <summary>Leaves the layer (ObjectId.OldIdPtr of its record) out of this view only.</summary>
        Public Sub FreezeLayer(layerId As IntPtr)
            _frozen.Add(layerId.ToInt64())
        End Sub

        Public Sub ThawLayer(layerId As IntPtr)
            _frozen.Remove(layerId.ToInt64())
        End Sub

        ''' <summary>The picture of the rectangle of the device (its right and bottom edges included).</summary>
        Public Function GetSnapshot(region As Rectangle) As Bitmap
            Dim w = Math.Max(1, region.Width + 1), h = Math.Max(1, region.Height + 1)
            Dim bmp As New Bitmap(w, h)
            Dim back = If(Device Is Nothing, Color.White, Device.BackgroundColor)
            Using g = Graphics.FromImage(bmp)
                g.Clear(back)
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                Dim pieces As New List(Of KeyValuePair(Of CurveSeg, Color))
                For Each d In _drawables
                    Collect(d, pieces)
                Next
                If pieces.Count = 0 Then Return bmp
                Dim min = _min, max = _max
                If Not _zoomed Then
                    min = New Point3d(pieces.Min(Function(p) Math.Min(p.Key.P1.X, p.Key.P2.X)), pieces.Min(Function(p) Math.Min(p.Key.P1.Y, p.Key.P2.Y)), 0)
                    max = New Point3d(pieces.Max(Function(p) Math.Max(p.Key.P1.X, p.Key.P2.X)), pieces.Max(Function(p) Math.Max(p.Key.P1.Y, p.Key.P2.Y)), 0)
                End If
                Dim ww = Math.Max(max.X - min.X, 0.000000001), wh = Math.Max(max.Y - min.Y, 0.000000001)
                Dim scale = Math.Min((w - 1) / ww, (h - 1) / wh)
                Dim cx = (min.X + max.X) / 2, cy = (min.Y + max.Y) / 2
                Dim toPixel = Function(p As Point3d) New PointF(CSng((w - 1) / 2 + (p.X - cx) * scale), CSng((h - 1) / 2 - (p.Y - cy) * scale))
                For Each pc In pieces
                    Using pen As New Pen(pc.Value, 1)
                        Dim s = pc.Key
                        If s.IsArc Then
                            ' An arc as a chain of short chords.
                            Dim n = Math.Max(4, CInt(Math.Ceiling(Math.Abs(s.Sweep) * Math.Max(s.Radius * scale, 1) / 2)))
                            n = Math.Min(n, 2000)
                            Dim pts(n) As PointF
                            For i = 0 To n
                                pts(i) = toPixel(s.PointAt(i / n))
                            Next
                            g.DrawLines(pen, pts)
                        Else
                            Dim a = toPixel(s.P1), b = toPixel(s.P2)
                            If a = b Then
                                g.FillRectangle(New SolidBrush(pc.Value), a.X, a.Y, 1, 1)
                            Else
                                g.DrawLine(pen, a, b)
                            End If
                        End If
                    End Using
                Next
            End Using
            Return bmp
        End Function

        ' The pieces of a drawable with their colours (a block: its live entities).
        Private Sub Collect(d As DBObject, result As List(Of KeyValuePair(Of CurveSeg, Color)))
            Dim block = TryCast(d, BlockTableRecord)
            If block IsNot Nothing Then
                For Each e In block.LiveEntities()
                    Collect(e, result)
                Next
                Return
            End If
            Dim ent = TryCast(d, Entity)
            If ent Is Nothing OrElse ent.IsErased OrElse Not ent.Visible OrElse Hidden(ent) Then Return
            Dim c = ColorOf(ent)
            For Each s In ent.IntersectPieces()
                result.Add(New KeyValuePair(Of CurveSeg, Color)(s, c))
            Next
        End Sub

        Private Function Hidden(ent As Entity) As Boolean
            If ent.Database Is Nothing Then Return False
            Dim layer = TryCast(ent.Database.Find(ent.LayerId.HandleValue), LayerTableRecord)
            If layer Is Nothing Then Return False
            Return layer.IsFrozen OrElse layer.IsOff OrElse _frozen.Contains(layer.HandleValue)
        End Function

        Private Shared Function ColorOf(ent As Entity) As Color
            Dim c = ent.Color
            If c.ColorMethod = Colors.ColorMethod.ByLayer AndAlso ent.Database IsNot Nothing Then
                Dim layer = TryCast(ent.Database.Find(ent.LayerId.HandleValue), LayerTableRecord)
                If layer IsNot Nothing Then c = layer.Color
            End If
            If c.ColorMethod = Colors.ColorMethod.ByLayer OrElse c.ColorMethod = Colors.ColorMethod.ByBlock Then Return Color.Black
            Dim v = c.ColorValue
            If v.R = 255 AndAlso v.G = 255 AndAlso v.B = 255 Then Return Color.Black
            Return Color.FromArgb(255, v.R, v.G, v.B)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Device IsNot Nothing Then Device.Erase(Me)
            _drawables.Clear()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Partial Public NotInheritable Class Document

        Private _graphicsManager As GraphicsSystem.Manager

        Public ReadOnly Property GraphicsManager As GraphicsSystem.Manager
            Get
                If _graphicsManager Is Nothing Then _graphicsManager = New GraphicsSystem.Manager(Me)
                Return _graphicsManager
            End Get
        End Property
    End Class

End Namespace
