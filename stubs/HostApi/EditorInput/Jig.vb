' Part of the host stand-in, written from the project's calls: jigs and the prompts of a jig. Where the
' host samples the cursor while it moves and ends the drag with a click, the stand-in takes one sample
' from the host's input like the other prompts (a point, or a number / point where the jig acquires an
' angle or a distance); that sample is the click. Editor.Drag calls the jig's Sampler once, then (when the
' sample changed something) Update for an entity jig or WorldDraw for a draw jig, and returns the status
' of the answer: OK, None (Enter where the jig accepts it), or Cancel (ESC, or the Sampler cancels).
' Points are typed in the UCS and acquired in world coordinates, as the host gives them to a jig.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    <Flags>
    Public Enum UserInputControls
        GovernedByOrthoMode = 1
        NullResponseAccepted = 2
        DontEchoCancelForCtrlC = 4
        NoZeroResponseAccepted = 8
        NoNegativeResponseAccepted = 16
        Accept3dCoordinates = 128
        GovernedByUCSDetect = 4096
    End Enum

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Public MustInherit Class JigPromptOptions
        Inherits PromptOptions

        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property UserInputControls As UserInputControls
    End Class

    Public MustInherit Class JigPromptGeometryOptions
        Inherits JigPromptOptions

        Protected Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
    End Class

    Public Class JigPromptPointOptions
        Inherits JigPromptGeometryOptions

        Public Sub New()
            MyBase.New("")
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class JigPromptAngleOptions
        Inherits JigPromptGeometryOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property DefaultValue As Double
    End Class

    Public Class JigPromptDistanceOptions
        Inherits JigPromptGeometryOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property DefaultValue As Double
    End Class

    ''' <summary>Answers a jig's samples for one editor.</summary>
    Public Class JigPrompts

        Private ReadOnly _editor As Editor

        Friend Sub New(editor As Editor)
            _editor = editor
        End Sub

        ''' <summary>The status of the last sample taken (what Drag reports).</summary>
        Friend LastStatus As PromptStatus = PromptStatus.OK

        Private Function Taken(Of T As PromptResult)(r As T) As T
            LastStatus = r.Status
            Return r
        End Function

        ''' <summary>The next point from the input, in world coordinates (Enter gives None where null responses are accepted).</summary>
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim o As New PromptPointOptions(options.Message)
            o.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            Dim r = _editor.GetPoint(o)
            If r.Status = PromptStatus.OK Then r = New PromptPointResult(PromptStatus.OK, r.Value.TransformBy(_editor.CurrentUserCoordinateSystem))
            Return Taken(r)
        End Function

        Public Function AcquirePoint() As PromptPointResult
            Return AcquirePoint(New JigPromptPointOptions())
        End Function

        ''' <summary>An angle (radians): a number of degrees, or a point whose direction from the base point gives it.</summary>
        Public Function AcquireAngle(options As JigPromptAngleOptions) As PromptDoubleResult
            Dim o As New PromptAngleOptions(options.Message)
            o.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            o.AllowZero = (options.UserInputControls And UserInputControls.NoZeroResponseAccepted) = 0
            o.UseBasePoint = options.UseBasePoint
            o.BasePoint = options.BasePoint.TransformBy(_editor.CurrentUserCoordinateSystem.Inverse())
            Return Taken(_editor.GetAngle(o))
        End Function

        ''' <summary>A distance: a number, or a point whose distance from the base point gives it.</summary>
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Dim o As New PromptDistanceOptions(options.Message)
            o.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            o.AllowZero = (options.UserInputControls And UserInputControls.NoZeroResponseAccepted) = 0
            o.AllowNegative = (options.UserInputControls And UserInputControls.NoNegativeResponseAccepted) = 0
            o.UseBasePoint = options.UseBasePoint
            o.BasePoint = options.BasePoint.TransformBy(_editor.CurrentUserCoordinateSystem.Inverse())
            Return Taken(_editor.GetDistance(o))
        End Function
    End Class

    ''' <summary>A drag the host runs with Editor.Drag: the jig samples the input, the host shows the result.</summary>
    Public MustInherit Class Jig

        Protected Sub New()
        End Sub

        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus

        ''' <summary>Shows what the sample changed: Update for an entity jig, WorldDraw for a draw jig.</summary>
        Friend MustOverride Function Show() As Boolean

        Friend Function Sample(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function
    End Class

    ''' <summary>A jig that changes one entity (Update) as the samples come.</summary>
    Public MustInherit Class EntityJig
        Inherits Jig

        Private ReadOnly _entity As DatabaseServices.Entity

        Protected Sub New(entity As DatabaseServices.Entity)
            _entity = entity
        End Sub

        Protected ReadOnly Property Entity As DatabaseServices.Entity
            Get
                Return _entity
            End Get
        End Property

        Protected MustOverride Function Update() As Boolean

        Friend Overrides Function Show() As Boolean
            Return Update()
        End Function
    End Class

    ''' <summary>A jig that draws its preview itself (WorldDraw).</summary>
    Public MustInherit Class DrawJig
        Inherits Jig

        Protected Sub New()
        End Sub

        Protected Overridable Function WorldDraw(draw As GraphicsInterface.WorldDraw) As Boolean
            Return True
        End Function

        Friend Overrides Function Show() As Boolean
            Return WorldDraw(New GraphicsInterface.WorldDraw())
        End Function
    End Class

    Partial Public NotInheritable Class Editor

        ''' <summary>One sample of the jig from the input (the click that ends the drag).</summary>
        Public Function Drag(jig As Jig) As PromptResult
            If jig Is Nothing Then Throw New ArgumentNullException(NameOf(jig))
            Dim prompts As New JigPrompts(Me)
            Dim status = jig.Sample(prompts)
            If status = SamplerStatus.Cancel OrElse prompts.LastStatus = PromptStatus.Cancel OrElse prompts.LastStatus = PromptStatus.Error Then
                Return New PromptResult(If(prompts.LastStatus = PromptStatus.Error, PromptStatus.Error, PromptStatus.Cancel))
            End If
            If status = SamplerStatus.OK Then jig.Show()
            Return New PromptResult(prompts.LastStatus)
        End Function
    End Class

End Namespace
