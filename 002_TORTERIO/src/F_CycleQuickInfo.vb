' Shows text in a small form whose size tracks its label, either the layer of a picked entity or a
' caller-supplied string.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class F_CycleQuickInfo

    Public Sub displayEntityInfos(ByRef PickedEntID As ObjectId)
        Dim EntTransaction As Transaction = Nothing
        Dim PickedEnt As Entity = Nothing

        Try

            ' The transaction comes from the entity's own database; if any step fails, the label
            ' keeps its previous text.
            EntTransaction = PickedEntID.Database.TransactionManager.StartTransaction
            PickedEnt = EntTransaction.GetObject(PickedEntID, OpenMode.ForRead)
            L_InfoText.Text = "Layer: " & PickedEnt.Layer

        Catch ex As Exception

        Finally
            ' Runs on success and failure alike, so the read transaction is always released.
            If EntTransaction IsNot Nothing Then
                EntTransaction.Dispose()
                EntTransaction = Nothing
            End If
        End Try


    End Sub

    Public Sub displayEntityInfos(ByVal InfoText As String)

        L_InfoText.Text = InfoText


    End Sub

    Private Sub L_InfoText_Resize(sender As Object, e As EventArgs) Handles L_InfoText.Resize

        ' The form follows the label's size each time the label resizes.
        Me.Height = L_InfoText.Height
        Me.Width = L_InfoText.Width

    End Sub
End Class
