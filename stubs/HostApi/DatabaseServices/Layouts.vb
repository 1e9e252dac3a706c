' Part of the host stand-in, written from the project's calls: layouts and what belongs to them: plot
' settings (plain records of the values set; nothing is plotted, and the validator checks no device or
' paper list), viewports with the layers frozen in them, the per-viewport overrides of a layer, and the
' layout manager (create, copy, rename, delete layouts of the working drawing, the current layout).
' A new layout's paper space is a new block "*Paper_SpaceN" (N the first free number from 0); deleting a
' layout erases it with its block. The current layout is "Model" until another is made current.
' In the drawing file a viewport keeps the layers frozen in it as FrozenLayers (their handles, hex, joined
' by ","); the per-viewport overrides of layers are kept in memory only.

Imports System.Globalization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum PlotType
        Display = 0
        Extents = 1
        Limits = 2
        View = 3
        Window = 4
        Layout = 5
    End Enum

    ''' <summary>
    ''' Only ScaleToFit and 1:1 are defined here. AutoCAD's StdScaleType lists many more standard
    ''' scales, none of which this stub can express.
    ''' </summary>
    Public Enum StdScaleType
        ScaleToFit = 0
        StdScale1To1 = 16
    End Enum

    Public Enum PlotPaperUnit
        Inches = 0
        Millimeters = 1
        Pixels = 2
    End Enum

    Public Enum PlotRotation
        Degrees000 = 0
        Degrees090 = 1
        Degrees180 = 2
        Degrees270 = 3
    End Enum

    Public Enum PlotSettingsShadePlotType
        AsDisplayed = 0
        Wireframe = 1
        Hidden = 2
        Rendered = 3
    End Enum

    Public Enum ShadePlotResLevel
        Draft = 0
        Preview = 1
        Normal = 2
        Presentation = 3
        Maximum = 4
        Custom = 5
    End Enum

    ''' <summary>How a layout or page setup is plotted (a plain record of the values).</summary>
    Public Class PlotSettings
        Inherits DBObject

        Private _name As String = ""
        Private _modelType As Boolean
        Private _device As String = "None"
        Private _media As String = ""
        Private _plotType As PlotType = PlotType.Layout
        Private _useStandardScale As Boolean
        Private _stdScaleType As StdScaleType = StdScaleType.StdScale1To1
        Private _paperUnits As PlotPaperUnit = PlotPaperUnit.Millimeters
        Private _rotation As PlotRotation = PlotRotation.Degrees000
        Private _zoomToPaper As Boolean
        Private _scaleLineweights As Boolean
        Private _shadePlot As PlotSettingsShadePlotType = PlotSettingsShadePlotType.AsDisplayed
        Private _shadeRes As ShadePlotResLevel = ShadePlotResLevel.Normal
        Private _printLineweights As Boolean = True
        Private _plotTransparency As Boolean
        Private _plotPlotStyles As Boolean = True
        Private _drawViewportsFirst As Boolean
        Private _plotHidden As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "PLOTSETTINGS"
            End Get
        End Property

        Friend Sub New()
        End Sub

        Public Sub New(modelType As Boolean)
            _modelType = modelType
        End Sub

        Public Overridable ReadOnly Property ModelType As Boolean
            Get
                Return _modelType
            End Get
        End Property

        <Saved("ModelType")>
        Friend Property ModelTypeSaved As Boolean
            Get
                Return _modelType
            End Get
            Set(value As Boolean)
                _modelType = value
            End Set
        End Property

        <Saved>
        Public Property PlotSettingsName As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWrite()
                _name = If(value, "")
            End Set
        End Property

        <Saved("Device")>
        Public Property PlotConfigurationName As String
            Get
                Return _device
            End Get
            Friend Set(value As String)
                AssertWrite()
                _device = value
            End Set
        End Property

        <Saved("Media")>
        Public Property CanonicalMediaName As String
            Get
                Return _media
            End Get
            Friend Set(value As String)
                AssertWrite()
                _media = value
            End Set
        End Property

        <Saved>
        Public Property PlotType As PlotType
            Get
                Return _plotType
            End Get
            Friend Set(value As PlotType)
                AssertWrite()
                _plotType = value
            End Set
        End Property

        <Saved>
        Public Property UseStandardScale As Boolean
            Get
                Return _useStandardScale
            End Get
            Friend Set(value As Boolean)
                AssertWrite()
                _useStandardScale = value
            End Set
        End Property

        <Saved>
        Public Property StdScaleType As StdScaleType
            Get
                Return _stdScaleType
            End Get
            Friend Set(value As StdScaleType)
                AssertWrite()
                _stdScaleType = value
            End Set
        End Property

        <Saved>
        Public Property PlotPaperUnits As PlotPaperUnit
            Get
                Return _paperUnits
            End Get
            Friend Set(value As PlotPaperUnit)
                AssertWrite()
                _paperUnits = value
            End Set
        End Property

        <Saved>
        Public Property PlotRotation As PlotRotation
            Get
                Return _rotation
            End Get
            Friend Set(value As PlotRotation)
                AssertWrite()
                _rotation = value
            End Set
        End Property

        <Saved>
        Friend Property ZoomToPaperOnUpdate As Boolean
            Get
                Return _zoomToPaper
            End Get
            Set(value As Boolean)
                AssertWrite()
                _zoomToPaper = value
            End Set
        End Property

        Public Property ScaleLineweights As Boolean
            Get
                Return _scaleLineweights
            End Get
            Set(value As Boolean)
                AssertWrite()
                _scaleLineweights = value
            End Set
        End Property

        Public Property ShadePlot As PlotSettingsShadePlotType
            Get
                Return _shadePlot
            End Get
            Set(value As PlotSettingsShadePlotType)
                AssertWrite()
                _shadePlot = value
            End Set
        End Property

        Public Property ShadePlotResLevel As ShadePlotResLevel
            Get
                Return _shadeRes
            End Get
            Set(value As ShadePlotResLevel)
                AssertWrite()
                _shadeRes = value
            End Set
        End Property

        Public Property PrintLineweights As Boolean
            Get
                Return _printLineweights
            End Get
            Set(value As Boolean)
                AssertWrite()
                _printLineweights = value
            End Set
        End Property

        Public Property PlotTransparency As Boolean
            Get
                Return _plotTransparency
            End Get
            Set(value As Boolean)
                AssertWrite()
                _plotTransparency = value
            End Set
        End Property

        Public Property PlotPlotStyles As Boolean
            Get
                Return _plotPlotStyles
            End Get
            Set(value As Boolean)
                AssertWrite()
                _plotPlotStyles = value
            End Set
        End Property

        Public Property DrawViewportsFirst As Boolean
            Get
                Return _drawViewportsFirst
            End Get
            Set(value As Boolean)
                AssertWrite()
                _drawViewportsFirst = value
            End Set
        End Property

        Public Property PlotHidden As Boolean
            Get
                Return _plotHidden
            End Get
            Set(value As Boolean)
                AssertWrite()
                _plotHidden = value
            End Set
        End Property

        ''' <summary>Takes over the plot values of the other settings (a layout's name and block stay as they are).</summary>
        Public Overloads Sub CopyFrom(source As PlotSettings)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            AssertWrite()
            CopyPlotValues(source)
        End Sub

        Friend Sub CopyPlotValues(source As PlotSettings)
            _name = source._name
            _device = source._device
            _media = source._media
            _plotType = source._plotType
            _useStandardScale = source._useStandardScale
            _stdScaleType = source._stdScaleType
            _paperUnits = source._paperUnits
            _rotation = source._rotation
            _zoomToPaper = source._zoomToPaper
            _scaleLineweights = source._scaleLineweights
            _shadePlot = source._shadePlot
            _shadeRes = source._shadeRes
            _printLineweights = source._printLineweights
            _plotTransparency = source._plotTransparency
            _plotPlotStyles = source._plotPlotStyles
            _drawViewportsFirst = source._drawViewportsFirst
            _plotHidden = source._plotHidden
        End Sub

        ''' <summary>Puts the settings into the drawing's page setups (ACAD_PLOTSETTINGS) under their name.</summary>
        Public Sub AddToPlotSettingsDictionary(database As Database)
            If database Is Nothing Then Throw New ArgumentNullException(NameOf(database))
            If String.IsNullOrEmpty(_name) Then Throw New Runtime.Exception(ErrorStatus.InvalidKey, "the plot settings have no name")
            Dim dict = CType(database.Find(database.PlotSettingsDictionaryId.HandleValue), DBDictionary)
            If dict.Contains(_name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateKey, _name)
            dict.RecordForUndo()
            MakeResident(database, dict)
            dict.AddChildOnLoad(Me, _name)
        End Sub
    End Class

    ''' <summary>Sets the values of plot settings that the host checks against its devices (the stand-in checks none).</summary>
    Public NotInheritable Class PlotSettingsValidator

        Private Shared ReadOnly _current As New PlotSettingsValidator()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As PlotSettingsValidator
            Get
                Return _current
            End Get
        End Property

        Public Sub SetPlotConfigurationName(plotSettings As PlotSettings, plotDeviceName As String, mediaName As String)
            plotSettings.PlotConfigurationName = If(plotDeviceName, "None")
            plotSettings.CanonicalMediaName = If(mediaName, "")
        End Sub

        Public Sub SetPlotType(plotSettings As PlotSettings, plotType As PlotType)
            plotSettings.PlotType = plotType
        End Sub

        Public Sub SetUseStandardScale(plotSettings As PlotSettings, useStandard As Boolean)
            plotSettings.UseStandardScale = useStandard
        End Sub

        Public Sub SetStdScaleType(plotSettings As PlotSettings, scaleType As StdScaleType)
            plotSettings.StdScaleType = scaleType
        End Sub

        Public Sub SetPlotPaperUnits(plotSettings As PlotSettings, units As PlotPaperUnit)
            plotSettings.PlotPaperUnits = units
        End Sub

        Public Sub SetPlotRotation(plotSettings As PlotSettings, rotationType As PlotRotation)
            plotSettings.PlotRotation = rotationType
        End Sub

        Public Sub SetZoomToPaperOnUpdate(plotSettings As PlotSettings, zoomToPaper As Boolean)
            plotSettings.ZoomToPaperOnUpdate = zoomToPaper
        End Sub

        ''' <summary>Reloads the device's paper and style lists: the stand-in keeps none.</summary>
        Public Sub RefreshLists(plotSettings As PlotSettings)
        End Sub
    End Class

    ''' <summary>A window of a paper space onto model space, with the layers frozen in it.</summary>
    Public Class Viewport
        Inherits Entity

        Private _center As Point3d
        Private _width As Double = 100
        Private _height As Double = 100
        Private _viewCenter As Point2d
        Private _viewHeight As Double = 100
        Private _frozen As New List(Of Long)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "VIEWPORT"
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Property CenterPoint As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                AssertWrite()
                _center = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                AssertWrite()
                _width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWrite()
                _height = value
            End Set
        End Property

        ''' <summary>The model space point in the middle of the viewport.</summary>
        Public Property ViewCenter As Point2d
            Get
                Return _viewCenter
            End Get
            Set(value As Point2d)
                AssertWrite()
                _viewCenter = value
            End Set
        End Property

        ''' <summary>The height of model space shown.</summary>
        Public Property ViewHeight As Double
            Get
                Return _viewHeight
            End Get
            Set(value As Double)
                AssertWrite()
                _viewHeight = value
            End Set
        End Property

        ''' <summary>The layers frozen in this viewport.</summary>
        Public Function GetFrozenLayers() As ObjectIdCollection
            Dim result As New ObjectIdCollection()
            Dim d = If(Db, SourceDb)
            If d Is Nothing Then Return result
            For Each h In _frozen
                If d.Find(h) IsNot Nothing Then result.Add(New ObjectId(d, h))
            Next
            Return result
        End Function

        ''' <summary>Freezes the layers (an enumerator of their ObjectIds) in this viewport.</summary>
        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            If layerIds Is Nothing Then Throw New ArgumentNullException(NameOf(layerIds))
            AssertWrite()
            While layerIds.MoveNext()
                Dim id = CType(layerIds.Current, ObjectId)
                If Not TypeOf id.Database.Find(id.HandleValue) Is LayerTableRecord Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not a layer")
                If Db IsNot Nothing AndAlso id.Database IsNot Db Then Throw New Runtime.Exception(ErrorStatus.WrongDatabase)
                If Not _frozen.Contains(id.HandleValue) Then _frozen.Add(id.HandleValue)
            End While
        End Sub

        Public Sub ThawLayersInViewport(layerIds As IEnumerator)
            If layerIds Is Nothing Then Throw New ArgumentNullException(NameOf(layerIds))
            AssertWrite()
            While layerIds.MoveNext()
                _frozen.Remove(CType(layerIds.Current, ObjectId).HandleValue)
            End While
        End Sub

        <Saved("FrozenLayers")>
        Friend Property FrozenLayersText As String
            Get
                Return String.Join(",", _frozen.Select(Function(h) h.ToString("X", CultureInfo.InvariantCulture)))
            End Get
            Set(value As String)
                AssertWrite()
                _frozen = If(value, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(x) Long.Parse(x.Trim(), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)).ToList()
            End Set
        End Property

        Friend Overrides Sub RemapHandles(map As Func(Of Long, Long))
            MyBase.RemapHandles(map)
            _frozen = _frozen.Select(Function(h) map(h)).Where(Function(h) h <> 0).Distinct().ToList()
        End Sub

        ' ---- geometry: the viewport's frame ----

        Private Function Corners() As Point3d()
            Dim w = _width / 2, h = _height / 2
            Return {New Point3d(_center.X - w, _center.Y - h, _center.Z), New Point3d(_center.X + w, _center.Y - h, _center.Z),
                    New Point3d(_center.X + w, _center.Y + h, _center.Z), New Point3d(_center.X - w, _center.Y + h, _center.Z)}
        End Function

        Friend Overrides Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            ext = ExtentsOf(Corners())
            Return True
        End Function

        Friend Overrides Sub TransformGeometry(m As Matrix3d)
            _center = _center.TransformBy(m)
            _width *= ScaleAlong(m, 0)
            _height *= ScaleAcross(m, 0)
        End Sub

        Friend Overrides Function IntersectPieces() As List(Of CurveSeg)
            Dim c = Corners()
            Return Enumerable.Range(0, 4).Select(Function(i) CurveSeg.Line(c(i), c((i + 1) Mod 4))).ToList()
        End Function
    End Class

    ''' <summary>How a layer looks in one viewport; setting a value writes it into the layer record (open for write).</summary>
    Public NotInheritable Class LayerViewportProperties

        Private ReadOnly _layer As LayerTableRecord
        Private ReadOnly _viewport As Long

        Friend Sub New(layer As LayerTableRecord, viewport As Long)
            _layer = layer
            _viewport = viewport
        End Sub

        Private Function Values() As LayerTableRecord.ViewportOverride
            Return _layer.OverrideFor(_viewport)
        End Function

        Private Sub Change(action As Action(Of LayerTableRecord.ViewportOverride))
            _layer.AssertWrite()
            Dim v = Values()
            action(v)
            _layer.SetOverride(_viewport, v)
        End Sub

        Public ReadOnly Property IsColorOverridden As Boolean
            Get
                Return Values().Color IsNot Nothing
            End Get
        End Property

        Public Property Color As Color
            Get
                Return If(Values().Color, _layer.Color)
            End Get
            Set(value As Color)
                Change(Sub(v) v.Color = value)
            End Set
        End Property

        Public ReadOnly Property IsLinetypeOverridden As Boolean
            Get
                Return Values().Linetype <> 0
            End Get
        End Property

        Public Property LinetypeObjectId As ObjectId
            Get
                Dim h = Values().Linetype
                If h = 0 Then Return _layer.LinetypeObjectId
                Return New ObjectId(_layer.Database, h)
            End Get
            Set(value As ObjectId)
                Change(Sub(v) v.Linetype = value.HandleValue)
            End Set
        End Property

        Public ReadOnly Property IsLineWeightOverridden As Boolean
            Get
                Return Values().LineWeight.HasValue
            End Get
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return If(Values().LineWeight, _layer.LineWeight)
            End Get
            Set(value As LineWeight)
                Change(Sub(v) v.LineWeight = value)
            End Set
        End Property

        ''' <summary>The stand-in keeps no plot styles: never overridden.</summary>
        Public ReadOnly Property IsPlotStyleOverridden As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsTransparencyOverridden As Boolean
            Get
                Return Values().Transparency.HasValue
            End Get
        End Property

        Public Property Transparency As Transparency
            Get
                Return If(Values().Transparency, _layer.Transparency)
            End Get
            Set(value As Transparency)
                Change(Sub(v) v.Transparency = value)
            End Set
        End Property
    End Class

    Partial Public NotInheritable Class LayerTableRecord

        Friend NotInheritable Class ViewportOverride
            Public Color As Color
            Public Linetype As Long
            Public LineWeight As LineWeight?
            Public Transparency As Transparency?

            Friend Function Copy() As ViewportOverride
                Return CType(MemberwiseClone(), ViewportOverride)
            End Function
        End Class

        Private _viewportOverrides As New Dictionary(Of Long, ViewportOverride)

        Friend Function OverrideFor(viewport As Long) As ViewportOverride
            Dim v As ViewportOverride = Nothing
            If _viewportOverrides.TryGetValue(viewport, v) Then Return v.Copy()
            Return New ViewportOverride()
        End Function

        Friend Sub SetOverride(viewport As Long, v As ViewportOverride)
            ' A new dictionary, so that a copy kept for undo keeps the old values.
            Dim d = New Dictionary(Of Long, ViewportOverride)(_viewportOverrides)
            d(viewport) = v
            _viewportOverrides = d
        End Sub

        ''' <summary>The layer's look in the viewport (its own values where the viewport overrides none).</summary>
        Public Function GetViewportOverrides(viewportId As ObjectId) As LayerViewportProperties
            If viewportId.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            If Not TypeOf viewportId.Database.Find(viewportId.HandleValue) Is Viewport Then Throw New Runtime.Exception(ErrorStatus.WrongObjectType, "not a viewport")
            Return New LayerViewportProperties(Me, viewportId.HandleValue)
        End Function
    End Class

    ''' <summary>A source id and the id of its copy, as a cloning made them.</summary>
    Public Structure IdPair
        ''' <summary>
        ''' The stub's IdPair has only Key, Value and IsCloned, and its constructor is Friend.
        ''' AutoCAD's IdPair also carries IsPrimary and IsOwnerXlated and can be constructed
        ''' publicly.
        ''' </summary>
        Friend Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean)
            Me.Key = key
            Me.Value = value
            Me.IsCloned = isCloned
        End Sub

        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        ''' <summary>True when a copy was made (False: an object of the same name was there already and is used).</summary>
        Public ReadOnly Property IsCloned As Boolean
    End Structure

    Partial Public NotInheritable Class Database

        Private _currentLayout As String = "Model"

        ''' <summary>The page setups of the drawing (ACAD_PLOTSETTINGS, made when first asked for).</summary>
        Public ReadOnly Property PlotSettingsDictionaryId As ObjectId
            Get
                Dim nod = NamedObjects()
                If nod Is Nothing Then Return ObjectId.Null
                If Not nod.Contains("ACAD_PLOTSETTINGS") Then
                    Dim wasLoading = Loading
                    Loading = True
                    Try
                        Dim d = NewResident(Of DBDictionary)(nod)
                        nod.AddChildOnLoad(d, "ACAD_PLOTSETTINGS")
                    Finally
                        Loading = wasLoading
                    End Try
                End If
                Return nod.GetAt("ACAD_PLOTSETTINGS")
            End Get
        End Property

        Friend Property CurrentLayoutName As String
            Get
                Return _currentLayout
            End Get
            Set(value As String)
                _currentLayout = value
            End Set
        End Property
    End Class

    ''' <summary>The layouts of the working drawing.</summary>
    Public NotInheritable Class LayoutManager
        Implements IDisposable

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return New LayoutManager()
            End Get
        End Property

        Private Shared Function Db() As Database
            Dim d = HostApplicationServices.WorkingDatabase
            If d Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            Return d
        End Function

        Private Shared Function Dict(d As Database) As DBDictionary
            Return CType(d.Find(d.LayoutDictionaryId.HandleValue), DBDictionary)
        End Function

        Private Shared Function Layouts(d As Database) As List(Of Layout)
            Return Dict(d).Cast(Of DBDictionaryEntry)().Select(Function(e) TryCast(d.Find(e.Value.HandleValue), Layout)).Where(Function(l) l IsNot Nothing).ToList()
        End Function

        Private Shared Function Find(d As Database, name As String) As Layout
            Dim dict = LayoutManager.Dict(d)
            If Not dict.Contains(name) Then Return Nothing
            Return TryCast(d.Find(dict.GetAt(name).HandleValue), Layout)
        End Function

        Public ReadOnly Property LayoutCount As Integer
            Get
                Return Layouts(Db()).Count
            End Get
        End Property

        ''' <summary>The layout of the name, or the null id.</summary>
        Public Function GetLayoutId(name As String) As ObjectId
            Dim l = Find(Db(), name)
            Return If(l Is Nothing, ObjectId.Null, l.ObjectId)
        End Function

        Public Property CurrentLayout As String
            Get
                Dim d = Db()
                If Find(d, d.CurrentLayoutName) Is Nothing Then d.CurrentLayoutName = "Model"
                Return d.CurrentLayoutName
            End Get
            Set(value As String)
                Dim d = Db()
                Dim l = Find(d, value)
                If l Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layout " & value)
                ' The stub only records the name in the database. In AutoCAD, setting
                ' CurrentLayout also activates that layout in the drawing window.
                d.CurrentLayoutName = l.LayoutName
            End Set
        End Property

        ''' <summary>A new paper space block, named with the first free number.</summary>
        Private Shared Function NewPaperSpace(d As Database) As BlockTableRecord
            Dim bt = CType(d.Find(d.BlockTableId.HandleValue), SymbolTable)
            Dim n = 0
            While bt.FindRecord(BlockTableRecord.PaperSpace & n.ToString(CultureInfo.InvariantCulture)) IsNot Nothing
                n += 1
            End While
            Dim btr As New BlockTableRecord()
            btr.Name = BlockTableRecord.PaperSpace & n.ToString(CultureInfo.InvariantCulture)
            btr.MakeResident(d, bt)
            bt.RecordForUndo()
            bt.Records.Add(btr.HandleValue)
            Return btr
        End Function

        Private Shared Function AddLayout(d As Database, name As String, block As BlockTableRecord) As Layout
            Dim dict = LayoutManager.Dict(d)
            Dim l As New Layout()
            l.SetNameDirect(name)
            l.MakeResident(d, dict)
            l.SetBlockDirect(block.HandleValue, Layouts(d).Max(Function(x) x.TabOrder) + 1)
            dict.RecordForUndo()
            dict.AddChildOnLoad(l, name)
            Return l
        End Function

        Private Shared Sub CheckName(d As Database, name As String)
            If String.IsNullOrWhiteSpace(name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "a layout needs a name")
            If Find(d, name) IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, name)
        End Sub

        ''' <summary>A new empty layout with its own paper space.</summary>
        Public Function CreateLayout(newName As String) As ObjectId
            Dim d = Db()
            CheckName(d, newName)
            Return AddLayout(d, newName, NewPaperSpace(d)).ObjectId
        End Function

        ''' <summary>A copy of the layout (its paper space contents and plot settings) under the new name.</summary>
        Public Sub CopyLayout(copyName As String, newName As String)
            Dim d = Db()
            Dim src = Find(d, copyName)
            If src Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layout " & copyName)
            If src.ModelType Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the model layout cannot be copied")
            CheckName(d, newName)
            Dim block = NewPaperSpace(d)
            Dim copier As New DatabaseCopier(d, d)
            For Each e In CType(d.Find(src.BlockTableRecordId.HandleValue), BlockTableRecord).LiveEntities()
                copier.CopyEntity(e, block)
            Next
            Dim l = AddLayout(d, newName, block)
            l.CopyPlotValues(src)
        End Sub

        Public Sub RenameLayout(oldName As String, newName As String)
            Dim d = Db()
            Dim l = Find(d, oldName)
            If l Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layout " & oldName)
            If l.ModelType Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the model layout cannot be renamed")
            If Not String.Equals(oldName, newName, StringComparison.OrdinalIgnoreCase) Then CheckName(d, newName)
            Dim dict = LayoutManager.Dict(d)
            dict.RecordForUndo()
            dict.RemoveChild(l.HandleValue)
            dict.AddChildOnLoad(l, newName)
            l.RecordForUndo()
            l.SetNameDirect(newName)
            If String.Equals(d.CurrentLayoutName, oldName, StringComparison.OrdinalIgnoreCase) Then d.CurrentLayoutName = newName
        End Sub

        ''' <summary>Erases the layout and its paper space (the model layout and the last paper layout stay).</summary>
        Public Sub DeleteLayout(delName As String)
            Dim d = Db()
            Dim l = Find(d, delName)
            If l Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "layout " & delName)
            If l.ModelType Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the model layout cannot be deleted")
            If Layouts(d).Where(Function(x) Not x.ModelType).Count() <= 1 Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "the last paper layout cannot be deleted")
            Dim block = TryCast(d.Find(l.BlockTableRecordId.HandleValue), BlockTableRecord)
            If block IsNot Nothing Then
                For Each e In block.LiveEntities()
                    e.RecordForUndo()
                    e.Erased = True
                Next
                block.RecordForUndo()
                block.Erased = True
            End If
            Dim dict = LayoutManager.Dict(d)
            dict.RecordForUndo()
            dict.RemoveChild(l.HandleValue)
            l.RecordForUndo()
            l.Erased = True
            If String.Equals(d.CurrentLayoutName, delName, StringComparison.OrdinalIgnoreCase) Then d.CurrentLayoutName = "Model"
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
