' Wraps several AutoCAD document services: a routine that prints the extended data of one picked
' object, two event bridges that turn editor and database notifications into simpler events for a
' parent object, and a routine that draws a drawing file's preview into a window and copies that
' window into a .NET image. Each bridge keeps one shared running instance; SharedInit finalizes
' any earlier instance before building a new one, and SharedExit only finalizes. Both bridges hold
' their notifications back until the editor enters a quiescent state, so the parent hears about a
' change once the current command has ended. Thumbnail capture first has AcadVersionSpecific draw
' the preview into the given window handle, then copies that window's pixels with GDI.
Imports Autodesk.AutoCAD
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.SolnoRel.TORTERIOAcGeometry.My.Resources


Namespace SolnoRel
Partial Public Class TORTERIOAcTools

    ''' <summary>
    ''' Returns True on every path, including a cancelled pick, an object without XData or an
    ''' exception, so the result carries no outcome; all output goes to the editor's command line.
    ''' </summary>
    Public Shared Function TORTERIO_XDList(ByRef AcadDoc As Document) As Boolean
        TORTERIO_XDList = True
        Dim AcadEd = AcadDoc.Editor
        Dim acTrans As Transaction = Nothing
        Try
            ' Auswahl des Elements 
            Dim selres = AcadEd.GetEntity("Select Element for TORTERIO_XDList: ")
            ' Exit Try still runs the Finally block; at this point no transaction exists yet.
            If selres.Status <> PromptStatus.OK Then Exit Try
            If Not selres.ObjectId.IsValid Then Exit Try
            Dim ObjectID = selres.ObjectId
            ' The transaction is never committed; the object is only read, and disposing it in
            ' Finally ends it.
            acTrans = AcadDoc.TransactionManager.StartTransaction
            Dim DbObj = acTrans.GetObject(ObjectID, OpenMode.ForRead)
            ' An object without extended data prints nothing.
            If DbObj.XData Is Nothing Then Exit Try
            Dim xDataArr As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = DbObj.XData
            For Each xDataPt As Autodesk.AutoCAD.DatabaseServices.TypedValue In xDataArr.AsArray()
                ' Group code 1001 is the registered application name that starts each
                ' application's block of XData, so it is printed on a fresh line and the values
                ' that follow are indented under it, for example "(1001 . name)" followed by "
                ' (1000 . text)".
                If xDataPt.TypeCode = 1001 Then
                    AcadEd.WriteMessage(vbCrLf & "(" & xDataPt.TypeCode.ToString & " . " & xDataPt.Value.ToString & ")" & vbCrLf)
                Else
                    AcadEd.WriteMessage("      (" & xDataPt.TypeCode.ToString & " . " & xDataPt.Value.ToString & ")" & vbCrLf)
                End If
            Next
            AcadEd.WriteMessage(vbCr)
        Catch ex As System.Exception
        Finally
            ' Runs after a normal end, an early exit or a swallowed exception alike, so the
            ' transaction is always released.
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
        End Try
    End Function

End Class

''' <summary>
''' Turns the editor's SelectionAdded notification into a single SelectionChanged event, raised once
''' the editor is quiescent, for one shared running instance.
''' </summary>
Public Class TORTERIOAcDocED

    ''' <summary>
    ''' Editor whose selection events are hooked; assigning this WithEvents field attaches the
    ''' handler and setting it to Nothing detaches it.
    ''' </summary>
    Private WithEvents pAcadDocED_SelSet As Autodesk.AutoCAD.EditorInput.Editor

    ''' <summary>
    ''' Set only while a quiescent notification is pending; assigning it hooks
    ''' EnteringQuiescentState for that editor.
    ''' </summary>
    Private WithEvents pAcadDocED_State As Autodesk.AutoCAD.EditorInput.Editor

    Private pEnableEvents As Boolean = True
    ''' <summary>
    ''' Once True, late events that still arrive are ignored.
    ''' </summary>
    Private pIsFinalized As Boolean = False
    Private Shared pRunningInstance As TORTERIOAcDocED

    ''' <summary>
    ''' Clears the shared instance and drops both WithEvents fields, which detaches their handlers.
    ''' </summary>
    Public Sub myFinalize()
        pRunningInstance = Nothing
        pIsFinalized = True
        If pAcadDocED_SelSet IsNot Nothing Then
            pAcadDocED_SelSet = Nothing
        End If
        If pAcadDocED_State IsNot Nothing Then
            pAcadDocED_State = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Registers itself as the shared instance without finalizing the previous one; SharedInit does
    ''' that first.
    ''' </summary>
    Sub New()

        pRunningInstance = Me

    End Sub
    Public Property AcadDocED As Autodesk.AutoCAD.EditorInput.Editor
        Get
            Return pAcadDocED_SelSet
        End Get
        Set(value As Autodesk.AutoCAD.EditorInput.Editor)
            If pAcadDocED_State IsNot Nothing Then
                pAcadDocED_State = Nothing
            End If
            If pAcadDocED_SelSet IsNot Nothing Then
                pAcadDocED_SelSet = Nothing
            End If
            pAcadDocED_SelSet = value
        End Set
    End Property

    Public Property EnableEvents As Boolean
        Get
            Return pEnableEvents
        End Get
        Set(value As Boolean)
            pEnableEvents = value
        End Set
    End Property

    ''' <summary>
    ''' If a wait is already pending on the editor of the same document, nothing more is armed;
    ''' otherwise the state field takes the selection editor, which hooks its quiescent event.
    ''' </summary>
    Private Sub pAcadDocED_SelSet_SelectionAdded(sender As Object, e As Autodesk.AutoCAD.EditorInput.SelectionAddedEventArgs) Handles pAcadDocED_SelSet.SelectionAdded

        If pEnableEvents = False Then Exit Sub
        If pIsFinalized Then Exit Sub
        If pAcadDocED_State IsNot Nothing AndAlso pAcadDocED_SelSet IsNot Nothing _
        AndAlso pAcadDocED_State.Document.Name = pAcadDocED_SelSet.Document.Name Then
            ' OK !!! nix dazuzählen
        Else
            pAcadDocED_State = pAcadDocED_SelSet
        End If
        ' When the selection happens while the editor is already quiescent, no quiescent event
        ' would follow, so the handler is called directly and SelectionChanged is raised at once.
        If pAcadDocED_State.IsQuiescent Then pAcadDocED_State_EnteringQuiescentState(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Removing objects from the selection raises nothing.
    ''' </summary>
    Private Sub pAcadDocED_SelSet_SelectionRemoved(sender As Object, e As Autodesk.AutoCAD.EditorInput.SelectionRemovedEventArgs) Handles pAcadDocED_SelSet.SelectionRemoved
    End Sub


    ' Definition & Link of an Event to the parent
    Event SelectionChanged()
    ' Handling of an object's event
    Private Sub pAcadDocED_State_EnteringQuiescentState(sender As Object, e As System.EventArgs) Handles pAcadDocED_State.EnteringQuiescentState

        ' Cleared before the enable checks, so each wait produces at most one notification and a
        ' disabled or finalized bridge still drops its pending wait.
        pAcadDocED_State = Nothing
        If pEnableEvents = False Then Exit Sub
        If pIsFinalized Then Exit Sub
        ' Invoking the event in the child, so the parent can get it
        RaiseEvent SelectionChanged()
    End Sub

    Public Shared ReadOnly Property RunningInstance() As TORTERIOAcDocED
        Get
            Return pRunningInstance
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no document is given (after the old instance has been finalized) or
    ''' when setup fails, in which case the error goes through MessageAdd2.
    ''' </summary>
    Public Shared Function SharedInit(ByRef AcadDoc As Document) As TORTERIOAcDocED

        SharedInit = Nothing
        If RunningInstance IsNot Nothing Then RunningInstance.myFinalize()
        If AcadDoc Is Nothing Then Exit Function

        Try
            SharedInit = New TORTERIOAcDocED
            SharedInit.AcadDocED = AcadDoc.Editor
        Catch ex As System.Exception
            MessageAdd2("Initialisierung des EventHandlers 'TORTERIOAcDocED' fehlerhaft", ex, MsgTypes.Code, False, Nothing)
        End Try
    End Function

    Public Shared Function SharedExit() As Boolean

        If RunningInstance IsNot Nothing Then RunningInstance.myFinalize()
        Return True
    End Function

End Class

''' <summary>
''' Bridges one document's database and the application's system variable changes to a parent:
''' appended entities are reported at once, modified entities are gathered and reported together
''' once the editor becomes quiescent.
''' </summary>
Public Class TORTERIOAcDocDB

    ' Definition & Link of an Event to the parent
    Event ObjectModified(ByRef ObjIDs As System.Collections.ICollection)
    ''' <summary>
    ''' Raised immediately for each appended entity that is not erased.
    ''' </summary>
    Event ObjectAppended(ByRef DBObj As DBObject)
    ''' <summary>
    ''' Fed by both the database and the application-level source, so a parent may receive the same
    ''' variable name from either.
    ''' </summary>
    Event SysVarChanged(ByRef SysvarName As String)

    Private pAcadDoc As Document
    Private pAcadAppHandlerActive As Boolean
    Private WithEvents pAcadDocDB_Event As Autodesk.AutoCAD.DatabaseServices.Database

    Private WithEvents pAcadDocED_State As Autodesk.AutoCAD.EditorInput.Editor

    Private pEnableEvents As Boolean = True
    Private pIsFinalized As Boolean = False
    Private Shared pRunningInstance As TORTERIOAcDocDB

    ' Definition Object-Array
    Private pObjsModified As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

    ''' <summary>
    ''' The Try keeps a failing RemoveHandler from stopping the rest of the teardown.
    ''' </summary>
    Public Sub myFinalize()

        If pAcadAppHandlerActive Then
            Try
                ' The application-level handler needs explicit removal; database and editor
                ' events are bound through WithEvents fields, let go of below.
                RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged, AddressOf pAcadApp_SysvarChanged
                pAcadAppHandlerActive = False
            Catch ex As System.Exception
            End Try
        End If
        ' Dropping the WithEvents fields detaches the database and editor handlers.
        pAcadDocDB_Event = Nothing
        pAcadDocED_State = Nothing
        pRunningInstance = Nothing
        pIsFinalized = True

    End Sub
    Sub New()
        pRunningInstance = Me
    End Sub
    ''' <summary>
    ''' Setting a document unhooks the previous database and any pending editor wait, then hooks the
    ''' new document's database; a Nothing value leaves the database unhooked.
    ''' </summary>
    Public Property AcadDoc As Document
        Get
            Return pAcadDoc
        End Get
        Set(value As Document)
            If Not pAcadDocED_State Is Nothing Then
                pAcadDocED_State = Nothing
            End If
            If pAcadDocDB_Event IsNot Nothing Then
                pAcadDocDB_Event = Nothing
            End If
            pAcadDoc = value
            If pAcadDoc Is Nothing Then
            Else
                pAcadDocDB_Event = value.Database
            End If
            ' The flag keeps repeated assignments from stacking several application-level
            ' handlers.
            If Not pAcadAppHandlerActive Then
                AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged, AddressOf pAcadApp_SysvarChanged
                pAcadAppHandlerActive = True
            End If
        End Set
    End Property

    Public Property EnableEvents As Boolean
        Get
            Return pEnableEvents
        End Get
        Set(value As Boolean)
            pEnableEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Only entities are collected; their ids accumulate across all modifications until the next
    ''' quiescent state, and arming the editor field hooks that quiescent event.
    ''' </summary>
    Private Sub pAcadDocDB_Event_ObjectModified(sender As Object, e As Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs) Handles pAcadDocDB_Event.ObjectModified
        If pEnableEvents = False Then Exit Sub
        If pIsFinalized Then Exit Sub
        ' The handler is only hooked once a document has been set, so pAcadDoc is present here.
        If pAcadDoc.IsDisposed Then Exit Sub
        ' Trap Exceptions
        If TypeOf e.DBObject Is Entity Then
            If pObjsModified Is Nothing Then
                pObjsModified = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection()
            End If
            Try
                pObjsModified.Add(e.DBObject.ObjectId)
                ' Reassigning the same editor on each modification keeps a single quiescent hook.
                pAcadDocED_State = pAcadDoc.Editor
            Catch ex As System.Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Unlike modifications, appended entities are passed on directly instead of being held for
    ''' quiescence.
    ''' </summary>
    Private Sub pAcadDocDB_Event_ObjectAppended(sender As Object, e As Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs) Handles pAcadDocDB_Event.ObjectAppended
        If pEnableEvents = False Then Exit Sub
        If e.DBObject.IsErased Then Exit Sub
        If TypeOf e.DBObject Is Entity Then
            RaiseEvent ObjectAppended(e.DBObject)
        End If
    End Sub


    ''' <summary>
    ''' Database-level system variables arrive here; the application-level ones arrive in the next
    ''' handler, both under the same event.
    ''' </summary>
    Private Sub pAcadDocDB_SysvarChanged(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.DatabaseServices.SystemVariableChangedEventArgs) Handles pAcadDocDB_Event.SystemVariableChanged
        If pEnableEvents = False Then Exit Sub
        RaiseEvent SysVarChanged(e.Name)
    End Sub

    Private Sub pAcadApp_SysvarChanged(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventArgs)
        If pEnableEvents = False Then Exit Sub
        RaiseEvent SysVarChanged(e.Name)
    End Sub

    ''' <summary>
    ''' For example, three entities changed in one command arrive as one ObjectModified with a
    ''' collection of three ids.
    ''' </summary>
    Private Sub pAcadDocED_State_EnteringQuiescentState(sender As Object, e As System.EventArgs) Handles pAcadDocED_State.EnteringQuiescentState

        pAcadDocED_State = Nothing
        If pEnableEvents = False Then Exit Sub
        If pIsFinalized Then Exit Sub
        If pObjsModified IsNot Nothing Then
            If pObjsModified.Count > 0 Then
                ' Invoking the event in the child, so the parent can get it
                ' sonst wird die Collection innerhalb des Eventes automatisch closed
                Dim prevcol = CType(pObjsModified, System.Collections.ICollection)
                ' The field is cleared before raising, so modifications made by the receiver start
                ' a new collection and the passed collection is left to the receiver.
                pObjsModified = Nothing
                RaiseEvent ObjectModified(prevcol)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Discards collected ids without raising ObjectModified, disposing the collection.
    ''' </summary>
    Public Sub cleanObjColl()
        If Not pObjsModified Is Nothing Then
            pObjsModified.Dispose()
            pObjsModified = Nothing
        End If
    End Sub

    Public Shared ReadOnly Property RunningInstance() As TORTERIOAcDocDB
        Get
            Return pRunningInstance
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing when no document is given or setup fails; any previous instance is finalized
    ''' first in either case.
    ''' </summary>
    Public Shared Function SharedInit(ByRef AcadDoc As Document) As TORTERIOAcDocDB

        SharedInit = Nothing
        If RunningInstance IsNot Nothing Then RunningInstance.myFinalize()
        If AcadDoc Is Nothing Then Exit Function
        Try
            SharedInit = New TORTERIOAcDocDB
            SharedInit.AcadDoc = AcadDoc
        Catch ex As System.Exception
            MessageAdd2("Initialisierung des EventHandlers 'TORTERIOAcDocDB' fehlerhaft", ex, MsgTypes.Code, False, Nothing)
        End Try

    End Function
    Public Shared Function SharedExit() As Boolean

        If RunningInstance IsNot Nothing Then RunningInstance.myFinalize()
        Return True

    End Function


End Class

End Namespace
Namespace SolnoRel

'''<summary>Zeichnungstoolles</summary>
Public Class TORTERIOAcadDwgThumbNail

    ''' <summary>
    ''' Returns Nothing for a missing file or any exception; otherwise the image has the size of the
    ''' whole window behind Handle, into which the preview was drawn, and BackGroundCol is passed
    ''' through to the drawing call.
    ''' </summary>
    Shared Function getThumbNail(ByVal DwgFileName As String, ByRef Handle As IntPtr, Optional ByVal BackGroundCol As Integer = 0) As System.Drawing.Image

        getThumbNail = Nothing

        If My.Computer.FileSystem.FileExists(DwgFileName) = False Then Exit Function
        Try
            ' The 32-bit entry is used when running32BIT(False) returns True, the 64-bit entry
            ' otherwise.
            If TORTERIOAcConn.running32BIT(False) = True Then
                AcadVersionSpecific.acdbDisplayPreviewFromDwg32(DwgFileName, Handle, BackGroundCol)
            Else
                AcadVersionSpecific.acdbDisplayPreviewFromDwg64(DwgFileName, Handle, BackGroundCol)
            End If
            ' The capture reads whatever the window shows right after the preview call.
            getThumbNail = CaptureWindow(Handle)
        Catch ex As System.Exception
            Exit Function
        End Try

    End Function

    ' Desktop wirft Form 
    Private Class User32
        ''' <summary>
        ''' Win32 imports used to read the pixels and outer bounds of a window.
        ''' </summary>
        <DllImport("user32.dll")> _
        Public Shared Function GetDesktopWindow() As IntPtr
        End Function

        <DllImport("user32.dll")> _
        Public Shared Function GetWindowDC(ByVal hWnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")> _
        Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, _
         ByVal hDC As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")> _
        Public Shared Function GetWindowRect( _
         ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr
        End Function

        ''' <summary>
        ''' Sequential layout matches the native RECT so GetWindowRect can fill it by reference.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

    End Class

    Private Class GDI32

        Public Shared SRCCOPY As Integer = &HCC0020 ' BitBlt dwRop parameter

        ''' <summary>
        ''' GDI imports used to copy a window's pixels into a memory bitmap.
        ''' </summary>
        <DllImport("gdi32.dll")> _
        Public Shared Function BitBlt(ByVal hObject As IntPtr, _
         ByVal nXDest As Integer, ByVal nYDest As Integer, _
         ByVal nWidth As Integer, ByVal nHeight As Integer, _
         ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, _
         ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
        End Function

        <DllImport("gdi32.dll")> _
        Public Shared Function CreateCompatibleBitmap(ByVal hDC As IntPtr, _
         ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
        End Function

        <DllImport("gdi32.dll")> _
        Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll")> _
        Public Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll")> _
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll")> _
        Public Shared Function SelectObject(ByVal hDC As IntPtr, _
         ByVal hObject As IntPtr) As IntPtr
        End Function

    End Class

    ''' <summary>
    ''' Copies the full window, frame included since GetWindowDC covers the non-client area, into a
    ''' new image; any exception yields Nothing.
    ''' </summary>
    Private Shared Function CaptureWindow(ByVal handle As IntPtr) As System.Drawing.Image

        CaptureWindow = Nothing

        Try
            ' get te hDC of the target window 
            Dim hdcSrc As IntPtr = User32.GetWindowDC(handle)
            ' get the size 
            Dim windowRect As User32.RECT
            windowRect = New User32.RECT()
            ' The rectangle is in screen coordinates, so only differences are used: left 100 and
            ' right 300 give a width of 200.
            User32.GetWindowRect(handle, windowRect)
            Dim width As Integer = windowRect.right - windowRect.left
            Dim height As Integer = windowRect.bottom - windowRect.top
            ' create a device context we can copy to 
            Dim hdcDest As IntPtr = _
             GDI32.CreateCompatibleDC(hdcSrc)
            ' create a bitmap we can copy it to 
            Dim hBitmap As IntPtr = _
             GDI32.CreateCompatibleBitmap(hdcSrc, _
             width, height)
            ' select the bitmap object 
            Dim hOld As IntPtr = _
             GDI32.SelectObject(hdcDest, hBitmap)
            ' bitblt over 
            GDI32.BitBlt(hdcDest, 0, 0, width, height, _
             hdcSrc, 0, 0, GDI32.SRCCOPY)
            ' restore selection 
            GDI32.SelectObject(hdcDest, hOld)
            ' clean up 
            GDI32.DeleteDC(hdcDest)
            ' Both device contexts are released before the bitmap is converted; the bitmap itself
            ' stays valid.
            User32.ReleaseDC(handle, hdcSrc)
            ' get a .NET image object for it 
            CaptureWindow = _
             System.Drawing.Image.FromHbitmap(hBitmap)
            ' FromHbitmap builds its own copy, so the GDI bitmap can be deleted right after.
            GDI32.DeleteObject(hBitmap)
        Catch ex As System.Exception
        End Try

    End Function

End Class

End Namespace
