' Opens a drawing by path, hides its model-space attribute definitions during a zoom to extents,
' and then shows them again. It can fill the summary title and comments from the DESCRIPTION and
' CLASS attribute definitions, and it can set INSUNITS. It then saves and closes the drawing. Only
' open and save failures reach the caller; every other failing call is skipped.
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.ApplicationServices
Imports Acad = Autodesk.AutoCAD.Interop.AcadApplication

Module M_PreviewAndProperties

    Public Sub PreviewAndProperties(ByRef AcadDoc As AcadDocument, _
                                  ByVal filename As String, _
                                  ByVal TitleStr As String, _
                                  ByVal ThemeStr As String, _
                                  ByVal OMVProperties As Short, _
                                  ByVal FileUnits As Integer)
        'open the new drawing
        Dim GrMgdEntArr(0) As Short
        Dim DataArr(0) As Object
        ' From here on a failing call is skipped and the next line runs; only a failed open or
        ' save reaches the caller.
        On Error Resume Next
        Dim acadDocNew As AcadDocument = Application.AcadApp.Documents.Open(filename)
        ' An open failure is rethrown with error skipping switched off, so no later step touches a
        ' document that was never opened.
        If Err.Number <> 0 Then
            Dim openEx As Exception = Err.GetException()
            On Error GoTo 0
            Throw openEx
        End If

        'turn off attribute definitions
        For Each AcadEnt As AcadEntity In acadDocNew.ModelSpace
            Dim ID As String = AcadEnt.ObjectName
            ' ObjectName is compared as an exact string, so only attribute definitions are hidden
            ' while the zoom runs.
            If ID = "AcDbAttributeDefinition" Then
                AcadEnt.Visible = False
            End If
        Next

        'Get the Extents and set the ViewPort to them
        Application.AcadApp.ZoomExtents()

        'turn them on again :-)
        For Each AcadEnt As AcadEntity In acadDocNew.ModelSpace
            Dim ID As String = AcadEnt.ObjectName
            If ID = "AcDbAttributeDefinition" Then
                AcadEnt.Visible = True
            End If
        Next

        'assign Dwg Info
        If OMVProperties = 1 Then
            setDwgInfo(acadDocNew, TitleStr, ThemeStr, OMVProperties)
        End If

        'Set Units
        If FileUnits >= 0 Then
            ' A negative FileUnits leaves INSUNITS unchanged; for example, -1 skips this step and
            ' 4 is written as is.
            acadDocNew.SetVariable("INSUNITS", FileUnits)
        End If

        ' Clearing first keeps an error that an earlier step skipped from being taken as a save
        ' failure.
        Err.Clear()
        acadDocNew.Save()
        ' The save error is captured before Close, so the document is closed whether or not saving
        ' worked.
        Dim saveEx As Exception = If(Err.Number <> 0, Err.GetException(), Nothing)
        acadDocNew.Close(False)
        On Error GoTo 0
        If saveEx IsNot Nothing Then Throw saveEx

    End Sub

    Private Sub setDwgInfo(ByRef ThisAcadDoc As AcadDocument, ByVal TitleStr As String, ByRef ThemeStr As String, ByVal OMVProperties As Short)

        If OMVProperties = 1 Then
            ' The title defaults to the drawing name, and ThemeStr keeps the caller's text when
            ' there is no CLASS tag. If a tag repeats, the last one met wins.
            TitleStr = ThisAcadDoc.Name()
            Dim acadAtt As AcadAttribute
            For Each entItem As Object In ThisAcadDoc.ModelSpace
                Dim entity As AcadEntity = CType(entItem, AcadEntity)
                Select Case entity.ObjectName()
                    Case "AcDbAttributeDefinition"
                        acadAtt = entity

                        Select Case acadAtt.TagString
                            Case Is = "DESCRIPTION"
                                TitleStr = acadAtt.TextString()
                            Case Is = "CLASS"
                                ThemeStr = acadAtt.TextString()
                        End Select
                End Select

            Next
        End If

        ' Set Summary info
        On Error Resume Next
        Dim acadSummary As Autodesk.AutoCAD.Interop.Common.AcadSummaryInfo
        acadSummary = ThisAcadDoc.SummaryInfo
        acadSummary.Title = TitleStr
        acadSummary.Comments = ThemeStr
        acadSummary.Subject = ""
        On Error GoTo 0

    End Sub

End Module
