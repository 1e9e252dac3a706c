' Part of the host stand-in, written from the project's calls: the host's internal helpers. The command
' prompt is shown again on the host's output; there is no drawing view to give the focus to. EntLast gives
' the last entity drawn in the working drawing's layouts.

Imports Autodesk.AutoCAD.ApplicationServices

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        Public Shared Sub PostCommandPrompt()
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.Editor.WriteMessage(vbLf & "Command: ")
        End Sub

        ''' <summary>The last entity drawn in the working drawing (highest handle among the live entities of its layouts).</summary>
        Public Shared Function EntLast() As DatabaseServices.ObjectId
            Dim db = DatabaseServices.HostApplicationServices.WorkingDatabase
            If db Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotInDatabase)
            Dim last As DatabaseServices.Entity = Nothing
            For Each o In db.Objects.Values
                Dim e = TryCast(o, DatabaseServices.Entity)
                If e Is Nothing OrElse e.IsErased Then Continue For
                Dim owner = TryCast(db.Find(e.OwnerHandle), DatabaseServices.BlockTableRecord)
                If owner Is Nothing OrElse owner.IsErased OrElse Not owner.IsLayout Then Continue For
                If last Is Nothing OrElse e.HandleValue > last.HandleValue Then last = e
            Next
            Return If(last Is Nothing, DatabaseServices.ObjectId.Null, last.ObjectId)
        End Function

        ''' <summary>The host program has no drawing view; the keyboard stays with the host's input.</summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class

End Namespace
