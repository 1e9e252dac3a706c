' Shows a small info form for the entity under the AutoCAD cursor and lets the user cycle through
' overlapping entities with Shift+Space. Whenever the cursor's screen position changes, the
' PointMonitor handler records one ObjectId per picked entity. WindowsHook receives key messages
' from outside the class and walks that array with a wrapping counter. It passes the chosen id to
' the delegate given at construction, and the form displays the returned string. Document closing,
' an added selection, or any command other than CHA or CYCLEHANDLINGSTART ends the instance
' through myFinalize.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.SolnoRel.TORTERIOAcConn
Imports TORTERIO.SolnoRel.TORTERIOAcDictTool
Imports TORTERIO.TORTERIOMessaging
Imports System.Drawing

Namespace SolnoRel


    'check if is SPACE and SHIFT key down
    Public Class TORTERIOAcCycleQuickInfo

        Private WithEvents pAcadDocEd As Editor = Nothing
        Private WithEvents pAcadDoc As Document = Nothing
        Private pAcadAppHwnd As IntPtr

        Private pCallBackFunc As AcadVersionSpecific.WindowHookProc = Nothing
        Private pAppFormObj As F_CycleQuickInfo = Nothing

        ''' <summary>
        ''' Holds one ObjectId per entity under the cursor, in pick order, or Nothing when there are
        ''' none.
        ''' </summary>
        Private pPickedObjectIDs() As ObjectId
        Private pLastCursorPos As New Point
        Private pShiftDown As Boolean
        Private pSpaceDown As Boolean
        ''' <summary>
        ''' Index into pPickedObjectIDs of the entity shown; it wraps to 0 and is reset when Shift
        ''' is released.
        ''' </summary>
        Private pSpaceDownCounter As Integer
        Private pIsAlive As Boolean
        Private pIsRunning32BIT As Boolean

        Private pDelegate_getInfoFromObject As getInfoFromObj

        Public Delegate Function getInfoFromObj(ByRef ObjID As ObjectId) As String

        Public Sub New(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                       ByRef getInfoFromObjectHandler As getInfoFromObj)
            pAcadDocEd = AcadDoc.Editor
            pAcadDoc = AcadDoc

            pAcadAppHwnd = CType(CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication).HWND, IntPtr)

            pDelegate_getInfoFromObject = getInfoFromObjectHandler
            pAppFormObj = New F_CycleQuickInfo()
            pIsAlive = True
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly from the various event handlers, because pIsAlive lets only the
        ''' first call dispose the form and clear the WithEvents fields. Clearing those fields
        ''' unhooks their handlers.
        ''' </summary>
        Public Sub myFinalize()
            If pIsAlive Then
                pIsAlive = False

                If Not pAppFormObj Is Nothing Then
                    pAppFormObj.Hide()
                    pAppFormObj.Dispose()
                    pAppFormObj = Nothing
                End If

                pAcadDocEd = Nothing
                pAcadDoc = Nothing
            End If
        End Sub

        Public ReadOnly Property isAlive As Boolean
            Get
                Return pIsAlive
            End Get
        End Property

        Private Sub pPointMonitorCallBack(ByVal sender As Object,
                                          ByVal e As Autodesk.AutoCAD.EditorInput.PointMonitorEventArgs) Handles pAcadDocEd.PointMonitor
            Dim xx As Point = Windows.Forms.Cursor.Position

            ' The list is rebuilt only when the cursor has moved on screen, so monitor events at
            ' the same spot keep the current array.
            If pLastCursorPos.X <> xx.X OrElse
               Not pLastCursorPos.Y = xx.Y Then
                pPickedObjectIDs = Nothing

                Dim Ids() As FullSubentityPath = e.Context.GetPickedEntities()

                If Ids.Length > 0 Then

                    ReDim pPickedObjectIDs(Ids.Length - 1)

                    For ii As Integer = 0 To Ids.Length - 1
                        Dim objids() As ObjectId = Ids(ii).GetObjectIds()
                        ' Only the first id of each subentity path is kept, so entry ii matches
                        ' picked path ii.
                        pPickedObjectIDs(ii) = objids(0)
                    Next
                Else
                    pPickedObjectIDs = Nothing
                End If
            End If

            pLastCursorPos = xx
        End Sub

        ''' <summary>
        ''' Always returns 0. Keys are handled only when at least two entities are under the cursor
        ''' (upper bound 1 or more); otherwise the form is hidden.
        ''' </summary>
        Public Function WindowsHook(ByRef Msg As Message) As Integer
            If Not pPickedObjectIDs Is Nothing AndAlso
               Not pPickedObjectIDs.GetUpperBound(0) < 1 Then
                Select Case Msg.Msg
                    Case WindowsCustomMessages.WM_KEYDOWN
                        Dim pSpaceDownBefore As Boolean = pSpaceDown
                        Dim pShiftDownBefore As Boolean = pShiftDown

                        ' Only a Space press while Shift is already held advances the counter.
                        ' With three entities (upper bound 2), presses move it 0→1, 1→2, 2→0, so
                        ' the first press shows the second entity.
                        If pShiftDown AndAlso Msg.WParam = Keys.Space Then
                            pSpaceDown = True
                            pSpaceDownCounter += 1

                            If pSpaceDownCounter > pPickedObjectIDs.GetUpperBound(0) Then
                                pSpaceDownCounter = 0
                            End If
                        End If

                        If Msg.WParam = Keys.ShiftKey Then
                            pShiftDown = True
                        End If

                        ' The form is refreshed only on the change into Space-down with Shift
                        ' held. Auto-repeat from a held Space still advances the counter but does
                        ' not redraw.
                        If pShiftDownBefore AndAlso
                           Not pSpaceDownBefore AndAlso
                           pSpaceDown Then
                            pAppFormObj.displayEntityInfos(pDelegate_getInfoFromObject.Invoke(pPickedObjectIDs(pSpaceDownCounter)))

                            If Not pAppFormObj.Visible Then
                                ' The form sits 15 px right of the cursor with its bottom 15 px
                                ' above it; for example, cursor (400, 300) and height 120 give
                                ' (415, 165).
                                pAppFormObj.SetDesktopLocation(pLastCursorPos.X + 15,
                                                               pLastCursorPos.Y - pAppFormObj.Height - 15)
                                pAppFormObj.Show()
                                ' Show activates the new form, so focus is handed back to the
                                ' AutoCAD main window.
                                AcSetFocus(pAcadAppHwnd)
                            End If
                        End If

                        Debug.Print("SpaceDownCounter: " & pSpaceDownCounter.ToString())

                    Case WindowsCustomMessages.WM_KEYUP
                        ' Remembering the old Shift state makes the form hide on Shift release,
                        ' not on Space release.
                        Dim tmpOldShiftValue As Boolean = pShiftDown

                        If Msg.WParam = Keys.Space Then
                            pSpaceDown = False
                        End If

                        If Msg.WParam = Keys.ShiftKey Then
                            pShiftDown = False
                            pSpaceDownCounter = 0
                        End If

                        If tmpOldShiftValue AndAlso Not pShiftDown Then
                            If pAppFormObj.Visible Then
                                pAppFormObj.Hide()
                            End If
                        End If

                End Select
            Else
                If pAppFormObj.Visible Then
                    pAppFormObj.Hide()
                End If
            End If

            Return 0
        End Function

        Private Sub pAcadDocClosing(ByVal sender As Object, ByVal e As DocumentBeginCloseEventArgs) Handles pAcadDoc.BeginDocumentClose
            myFinalize()
        End Sub

        Private Sub pAcadDoc_CommandEnded(sender As Object, e As CommandEventArgs) Handles pAcadDoc.CommandEnded
            ' The command name is upper-cased, so CHA and CYCLEHANDLINGSTART match in any case and
            ' leave the instance running.
            If e.GlobalCommandName.ToUpper() = "CHA" OrElse
                e.GlobalCommandName.ToUpper() = "CYCLEHANDLINGSTART" Then Exit Sub

            myFinalize()
        End Sub

        Private Sub pAcadDoc_CommandWillStart(sender As Object, e As CommandEventArgs) Handles pAcadDoc.CommandWillStart
            If e.GlobalCommandName.ToUpper() = "CHA" OrElse
                e.GlobalCommandName.ToUpper() = "CYCLEHANDLINGSTART" Then Exit Sub

            myFinalize()
        End Sub

        ''' <summary>
        ''' This works apart from the Shift+Space cycle. It shows the first id of the highlighted
        ''' path, placed from the last cursor position the point monitor recorded.
        ''' </summary>
        Private Sub pAcadDocEd_Rollover(sender As Object, e As RolloverEventArgs) Handles pAcadDocEd.Rollover
            If e.Highlighted.GetObjectIds().Length > 0 Then
                pAppFormObj.displayEntityInfos(pDelegate_getInfoFromObject.Invoke(e.Highlighted.GetObjectIds()(0)))

                If Not pAppFormObj.Visible Then
                    pAppFormObj.SetDesktopLocation(pLastCursorPos.X + 15,
                                                   pLastCursorPos.Y - pAppFormObj.Height - 15)
                    pAppFormObj.Show()
                    AcSetFocus(pAcadAppHwnd)
                End If
            Else
                If pAppFormObj.Visible Then
                    pAppFormObj.Hide()
                End If
            End If
        End Sub


        Private Sub pAcadDocEd_SelectionAdded(sender As Object, e As Autodesk.AutoCAD.EditorInput.SelectionAddedEventArgs) Handles pAcadDocEd.SelectionAdded
            myFinalize()
        End Sub


    End Class

End Namespace
