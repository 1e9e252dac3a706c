' Part of the host stand-in, written from the project's calls: jigs drawn by the code itself (DrawJig) and
' Editor.Drag. Where the host samples the cursor while it moves and redraws the jig each time, the stand-in
' calls the jig's Sampler once (its point prompts take the next answer from the host's input, see Jig.vb),
' then WorldDraw (nothing is shown here; an EntityJig, Jig.vb, gets Update), and ends the drag with OK; a cancelled prompt (ESC, an empty line
' where none is allowed, no input left) or a sampler answering Cancel cancels the drag.

Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    ''' <summary>A drag: the code samples the input and updates what it shows.</summary>
    Public MustInherit Class Jig

        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus

        Friend Function RunSampler(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function

        ''' <summary>Shows the jig after a sample; a DrawJig draws itself.</summary>
        Friend Overridable Sub Show()
        End Sub
    End Class

    ''' <summary>A jig that draws its graphics itself in WorldDraw.</summary>
    Public MustInherit Class DrawJig
        Inherits Jig

        Protected MustOverride Function WorldDraw(draw As WorldDraw) As Boolean

        Friend Overrides Sub Show()
            WorldDraw(New WorldDraw())
        End Sub
    End Class

    Partial Public NotInheritable Class Editor

        ''' <summary>Runs the jig: one sample from the input, the jig drawn, then OK (or the prompt's cancel).</summary>
        Public Function Drag(jig As Jig) As PromptResult
            If jig Is Nothing Then Throw New ArgumentNullException(NameOf(jig))
            Dim prompts As New JigPrompts(Me)
            Dim sampled = jig.RunSampler(prompts)
            If prompts.LastStatus <> PromptStatus.OK Then Return New PromptResult(prompts.LastStatus)
            If sampled = SamplerStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel)
            jig.Show()
            Return New PromptResult(PromptStatus.OK)
        End Function
    End Class

End Namespace
