' Part of the host stand-in, written from the project's calls: the prompts of a jig. Where the host samples
' the cursor while it moves, the stand-in takes each sample from the host's input like the other prompts.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    <Flags>
    Public Enum UserInputControls
        GovernedByOrthoMode = 1
        NullResponseAccepted = 2
        NoZeroResponseAccepted = 8
        NoNegativeResponseAccepted = 16
        Accept3dCoordinates = 128
        GovernedByUCSDetect = 4096
    End Enum

    Public Class JigPromptPointOptions
        Inherits PromptOptions

        Public Sub New()
            MyBase.New("")
        End Sub

        Public Property UserInputControls As UserInputControls
    End Class

    ''' <summary>Answers a jig's samples for one editor.</summary>
    Public Class JigPrompts

        Private ReadOnly _editor As Editor

        Friend Sub New(editor As Editor)
            _editor = editor
        End Sub

        ''' <summary>The status of the last answer taken (a drag ends with it when it is not OK).</summary>
        Friend LastStatus As PromptStatus = PromptStatus.OK

        ''' <summary>The next point from the input (Enter gives None where null responses are accepted).</summary>
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim o As New PromptPointOptions(options.Message)
            o.AllowNone = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            Dim r = _editor.GetPoint(o)
            LastStatus = r.Status
            Return r
        End Function

        ''' <summary>The next point from the input, without a message.</summary>
        Public Function AcquirePoint() As PromptPointResult
            Return AcquirePoint(New JigPromptPointOptions())
        End Function
    End Class

End Namespace
