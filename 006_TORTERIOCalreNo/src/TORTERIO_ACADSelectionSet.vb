' Creates, fills, copies out and deletes AutoCAD selection sets through the COM interop.
' TORTERIO_AcadSS_CreateSelectionSet supplies the set that the selection and array functions need;
' those functions give -1 or an empty array when the set is Nothing. The select, create and delete
' routines run under On Error Resume Next, so AutoCAD failures show up as counts or Nothing rather
' than exceptions.
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common

Module TORTERIO_ACADSelectionSet

    Function TORTERIO_AcadSS_SelectByBlockName(ByRef SSet As AcadSelectionSet, ByVal BlockName As String, Optional ByRef ClearExistingSSet As Boolean = True) As Integer
        Dim dxt(1) As Short
        Dim dxa(1) As Object

        On Error Resume Next
        If Not SSet Is Nothing Then
            If ClearExistingSSet = True Then
                SSet.Clear()
            End If

            ' DXF group code 0 limits the filter to INSERT entities (block references), and code 2
            ' matches the block name; an entity must pass both filters.
            dxt(0) = 0 : dxa(0) = "INSERT"
            dxt(1) = 2 : dxa(1) = BlockName
            SSet.Select(AcSelect.acSelectionSetAll, , , dxt, dxa)
            TORTERIO_AcadSS_SelectByBlockName = SSet.Count
        Else
            ' -1 marks a missing set, which keeps it apart from 0 for a set that matched nothing.
            TORTERIO_AcadSS_SelectByBlockName = -1
        End If
        On Error GoTo 0

    End Function

    Function TORTERIO_AcadSS_SelectionSetToArray(ByRef SSet As AcadSelectionSet)
        Dim i As Integer
        ' Starts as an empty array with upper bound -1, so a missing or empty set gives the caller
        ' zero elements rather than Nothing.
        Dim ssarr(-1) As AcadEntity
        If Not SSet Is Nothing Then
            If SSet.Count > 0 Then
                ReDim ssarr(SSet.Count - 1)
                For i = 0 To SSet.Count - 1
                    ssarr(i) = SSet.Item(i)
                Next
            End If

        End If
        TORTERIO_AcadSS_SelectionSetToArray = ssarr
    End Function

    Sub TORTERIO_AcadSS_CreateSelectionSet(ByRef AcadDoc As AcadDocument, ByRef SSet As AcadSelectionSet, ByVal SSetName As String, Optional ByRef ClearExistingSSet As Boolean = True)
        On Error Resume Next
        ' And does not short-circuit, so Item runs even when ClearExistingSSet is False. Item
        ' raises an error for a name not yet in the collection, and Resume Next carries on past
        ' it.
        If Not AcadDoc.SelectionSets.Item(SSetName) Is Nothing And ClearExistingSSet = True Then
            AcadDoc.SelectionSets.Item(SSetName).Delete()
        End If

        ' Add fails when the name still exists because it was kept, so a SSet that was Nothing on
        ' entry stays Nothing and the existing set is fetched instead.
        SSet = AcadDoc.SelectionSets.Add(SSetName)

        If SSet Is Nothing Then
            SSet = AcadDoc.SelectionSets.Item(SSetName)
        End If
        If ClearExistingSSet = True Then
            SSet.Clear()
        End If
        On Error GoTo 0
    End Sub

    Sub TORTERIO_AcadSS_DeleteSelectionSet(ByRef SSet As AcadSelectionSet)
        On Error Resume Next
        If Not SSet Is Nothing Then
            ' The ByRef reset clears the caller's variable, so a later Nothing check in these
            ' routines sees that the set is gone.
            SSet.Delete()
            SSet = Nothing
        End If
        On Error GoTo 0
    End Sub

End Module
