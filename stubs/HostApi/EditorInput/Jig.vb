' Part of the host stand-in, written from the project's calls: the prompts of a jig and the jig that
' changes an entity (EntityJig; Editor.Drag in DrawJig.vb runs it and calls Update after the sample). Where
' the host samples the cursor while it moves, the stand-in takes each sample from the host's input like the
' other prompts: a point, or where the jig acquires an angle or a distance a number (degrees for an angle)
' or a point (its direction or distance from the base point). Points are typed in the UCS and acquired in
' world coordinates, as the host gives them to a jig.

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

        Friend Overrides Sub Show()
            Update()
        End Sub
    End Class

End Namespace
