' Part of the host stand-in, written from the project's calls: the host's internal helpers. The command
' prompt is shown again on the host's output; there is no drawing view to give the focus to.

Imports Autodesk.AutoCAD.ApplicationServices

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        Public Shared Sub PostCommandPrompt()
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.Editor.WriteMessage(vbLf & "Command: ")
        End Sub

        ''' <summary>The host program has no drawing view; the keyboard stays with the host's input.</summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class

End Namespace
