' Wraps access to the running AutoCAD session behind shared members: the document manager, the
' active document with its editor and database, the COM application objects, command posting,
' messages, focus, block clipping and palette undocking. A cached platform check in running32BIT
' chooses between 32-bit and 64-bit native entry points in AcadVersionSpecific for ads names,
' command posting, clip filters and coordinate conversion. The document collection is held in one
' shared field that AcConnect and AcadDocCOLL fill lazily and AcDisConnect clears, and the
' current-document, editor and database properties all chain from it. Synchronous commands are
' packed into a ResultBuffer and routed through one private overload to acedCmd. Most members
' swallow exceptions and return an empty or default value instead.
Imports System.Drawing
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.Interop
Imports AcadColor = Autodesk.AutoCAD.Colors.Color
Imports TORTERIO.TORTERIOTools
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace SolnoRel
Public Class TORTERIOAcConn

    ''' <summary>
    ''' The user32 SetFocus gives keyboard focus to a raw window handle; AcSetFocus(Hwnd) and
    ''' AcSetFocusApp call it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetFocus(ByVal hwnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Cached document collection; Nothing means not connected, which IsInitialized reports.
    ''' </summary>
    Private Shared pAcadDocManager As DocumentCollection
    ''' <summary>
    ''' The initial True is replaced on the first running32BIT call, and the flag on the next line
    ''' stops PLATFORM from being read again for the rest of the process.
    ''' </summary>
    Private Shared pRunning32BIT As Boolean = True
    Private Shared pRunning32BIT_evaluated As Boolean = False

#Region "STATIC DECALRES FOR AUTOCAD 32/64BIT COMPATIBILITY"
    ''' <summary>
    ''' These three forward their arrays unchanged, with no platform switch, unlike acdbGetAdsName
    ''' below.
    ''' </summary>
    Public Shared Function acedSSAdd(ByVal eName() As Long, ByVal sName() As Long, ByVal Result() As Long) As Integer
        Return AcadVersionSpecific.acedSSAdd(eName, sName, Result)
    End Function

    Public Shared Function acedSSFree(ByVal sName() As Long) As Integer
        Return AcadVersionSpecific.acedSSFree(sName)
    End Function

    Public Shared Function acedSSetFirst(ByVal pset() As Long, ByVal unused() As Long) As Integer
        Return AcadVersionSpecific.acedSSetFirst(pset, unused)
    End Function

    ''' <summary>
    ''' A PLATFORM value with "64" at index 5 gives 5, which is not &lt;= 0, so the result is False
    ''' (64-bit). A value without "64" gives -1, so the result is True. A "64" at index 0 would also
    ''' count as 32-bit.
    ''' </summary>
    Public Shared Function running32BIT(OutputMessage As Boolean) As Boolean
        If pRunning32BIT_evaluated = False Then
            pRunning32BIT = Application.GetSystemVariable("PLATFORM").ToString.IndexOf("64") <= 0
            pRunning32BIT_evaluated = True
            ' The message is printed only on the evaluating call; later calls with OutputMessage
            ' True print nothing.
            If OutputMessage Then AcSendMessage(vbCrLf & "TORTERIOTools: running on 32bit = " & pRunning32BIT.ToString, True)
        End If
        Return pRunning32BIT
    End Function

    ''' <summary>
    ''' Name receives the ads name for ObjID from the platform-matching entry point, and the native
    ''' result code is returned unchanged.
    ''' </summary>
    Public Shared Function acdbGetAdsName(ByVal Name() As Long, ByVal ObjID As ObjectId) As Integer
        If TORTERIOAcConn.running32BIT(False) = True Then
            Return AcadVersionSpecific.acdbGetAdsName32(Name, ObjID)
        Else
            Return AcadVersionSpecific.acdbGetAdsName64(Name, ObjID)
        End If
    End Function
#End Region

#Region "AcConnect"
    ''' <summary>
    ''' stellt eine Verbindung zum Acad-Document Manager</summary>
    ''' <returns>true/false</returns>
    ''' <remarks></remarks>
    Public Shared Function AcConnect() As Boolean
        ' A connection that already exists is kept rather than fetched again; an error leaves the
        ' field Nothing, so the result is False.
        On Error Resume Next
        If pAcadDocManager Is Nothing Then pAcadDocManager = Application.DocumentManager
        AcConnect = IsInitialized
        On Error GoTo 0
    End Function
#End Region

#Region "AcDisConnect"
    ''' <summary>
    ''' Only the cached reference is dropped. AcadDocCOLL refetches it on its next access, so
    ''' IsInitialized can turn True again without AcConnect.
    ''' </summary>
    Public Shared Sub AcDisConnect()
        On Error Resume Next
        If Not pAcadDocManager Is Nothing Then pAcadDocManager = Nothing
        On Error GoTo 0
    End Sub
#End Region

#Region "AcSendMessage, AcSendCmmPrompt, AcSendCommand..."
    ''' <summary>
    ''' Writes to the active document's editor, or shows a blocking MsgBox when no document is
    ''' active. Either way, the text is also logged through MessageAdd2 unless SendToMessaging is
    ''' False.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal Message As String, Optional ByVal SendCrLf As Boolean = True, Optional ByVal RundDoEvents As Boolean = False, Optional ByVal SendToMessaging As Boolean = True)
        Try
            If Not AcadDocEditor_Current Is Nothing Then
                ' IIf returns Object, hence the ToString.
                AcadDocEditor_Current.WriteMessage(Message + IIf(SendCrLf = True, vbCrLf, "").ToString)
                ' DoEvents lets the command line repaint before the caller's code continues.
                If RundDoEvents Then System.Windows.Forms.Application.DoEvents()
            Else
                MsgBox(Message)
            End If
        Catch ex As Exception
        End Try
        If SendToMessaging Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("MsgToAcad: " & Message, Nothing, CType(64, TORTERIOMessaging.MsgTypes), False, Nothing)
    End Sub

    ''' <summary>
    ''' The message is trimmed, and text that is empty or only whitespace sends nothing. LF is
    ''' prepended before CR, so both leading flags give CR LF in front. After the text, CR is
    ''' appended before LF. With all four flags, "  Hi " becomes CR LF "Hi" CR LF, sent without the
    ''' extra line break the other overload adds.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal Message As String, ByVal SendLFBefore As Boolean, ByVal SendCrBefore As Boolean, ByVal SendLFAfter As Boolean, ByVal SendCRAfter As Boolean)
        Dim MessageStr As String = ""
        If Message.Trim.Length > 0 Then
            MessageStr = Message.Trim
            If SendLFBefore Then
                MessageStr = Chr(10) & MessageStr
            End If
            If SendCrBefore Then
                MessageStr = Chr(13) & MessageStr
            End If
            If SendCRAfter Then
                MessageStr = MessageStr & Chr(13)
            End If
            If SendLFAfter Then
                MessageStr = MessageStr & Chr(10)
            End If
            AcSendMessage(MessageStr, False)
        End If
    End Sub

    ''' <summary>
    ''' Redisplays the command prompt; any error is ignored.
    ''' </summary>
    Public Shared Sub AcSendCommandPrompt()
        On Error Resume Next
        Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Passes the string to the platform-specific post function and returns without any result,
    ''' unlike AcSendCommandSync.
    ''' </summary>
    Public Shared Sub AcSendCommand(CommandStr As String)
        Try
            If TORTERIOAcConn.running32BIT(False) = True Then
                AcadVersionSpecific.acedPostCommand32(CommandStr)
            Else
                AcadVersionSpecific.acedPostCommand64(CommandStr)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Sendet einen Kommand an Acad zur synchronen Verarbeitung - NEU, outgesourced von TorterioTools"

    ''' <summary>
    ''' LF characters are removed and the text is split at CR, so "LINE" CR LF "0,0" CR LF yields
    ''' "LINE", "0,0" and a trailing empty token. Each token is sent as one string entry in a single
    ''' ResultBuffer. The function returns LASTPROMPT afterwards, or "" on empty input or failure.
    ''' </summary>
    Public Shared Function AcSendCommandSync(CommandStr As String) As String
        Dim Result As String = ""
        If Not CommandStr Is Nothing AndAlso CommandStr.Length > 0 Then
            ' If reading CMDDIA fails, this default of 1 is what the Finally block writes back.
            Dim cmdDiaVal As Object = 1
            Try
                cmdDiaVal = Application.GetSystemVariable("CMDDIA")
                ' CMDDIA 0 keeps commands on the command line instead of dialogs, so the tokens
                ' can answer their prompts.
                Application.SetSystemVariable("CMDDIA", 0)

                Dim rb As New ResultBuffer
                Dim strCmsLines() As String
                strCmsLines = CommandStr.Replace(vbLf, "").Split(ControlChars.Cr)
                For Each CasStr As String In strCmsLines
                    rb.Add(New TypedValue(CType(5005, Integer), CasStr))
                Next CasStr
                AcSendCommandSync(rb)
                Result = CStr(Application.GetSystemVariable("LASTPROMPT"))
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error executing Command:" & vbCrLf & CommandStr, ex, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
                Result = ""
            Finally
                ' Restores the saved value whether the command succeeded or threw.
                Application.SetSystemVariable("CMDDIA", cmdDiaVal)
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' All synchronous variants funnel here, handing the unmanaged buffer to acedCmd. A thrown
    ''' exception becomes False, but the shown callers ignore the result.
    ''' </summary>
    Private Shared Function AcSendCommandSync(ByRef RB As ResultBuffer) As Boolean
        Dim rc As Boolean = True
        Try
            AcadVersionSpecific.acedCmd(RB.UnmanagedObject)
        Catch ex As Exception
            rc = False
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Sends the whole string as one token, with no splitting and no CMDDIA change; errors are
    ''' discarded.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_Text(ByVal CommandStr As String)
        Try
            Dim rb As New ResultBuffer
            rb.Add(New TypedValue(5005, CommandStr))
            AcSendCommandSync(rb)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A lone backslash token is the command-line pause for user input.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_TextPAUSE()
        Try
            Dim rb As New ResultBuffer
            rb.Add(New TypedValue(5005, "\"))
            AcSendCommandSync(rb)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Passes the point as a typed value, so a point prompt receives it without string formatting.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_Point3D(ByVal Point As Point3d)
        Try
            Dim rb As New ResultBuffer
            rb.Add(New TypedValue(5009, Point))
            AcSendCommandSync(rb)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Passes the ObjectId as an entity value for prompts that select an object.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_ObjectID(ByVal ObjID As ObjectId)
        Try
            Dim rb As New ResultBuffer
            rb.Add(New TypedValue(5006, ObjID))
            AcSendCommandSync(rb)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "AcSetFocus, AcSetFocusToApp, AcSetExpertMode"

    ''' <summary>
    ''' Does nothing when no document is active; otherwise focus moves to the drawing view.
    ''' </summary>
    Public Shared Sub AcSetFocus()
        Try
            If Not Application.DocumentManager.MdiActiveDocument Is Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hwnd is ByRef but is not changed.
    ''' </summary>
    Public Shared Sub AcSetFocus(ByRef Hwnd As IntPtr)
        SetFocus(Hwnd)
    End Sub

    ''' <summary>
    ''' Goes from the active document's COM object to its Application and hands that HWND to user32
    ''' SetFocus. Any failure along the chain is discarded.
    ''' </summary>
    Public Shared Sub AcSetFocusApp()
        Try
            Dim CadDoc As AcadDocument
            Dim AcadApp As AcadApplication
            CadDoc = AcadVersionSpecific.getAcadDocCOM(Application.DocumentManager.MdiActiveDocument, False)
            If Not CadDoc Is Nothing Then
                AcadApp = TryCast(CadDoc.Application, AcadApplication)
                If Not CadDoc Is Nothing Then
                    SetFocus(CType(AcadApp.HWND, IntPtr))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' EXPERT is only raised, never lowered. With current 1 and requested 0, it stays 1; with
    ''' current 0 and requested 5, it becomes 5. Failures are logged.
    ''' </summary>
    Public Shared Sub AcSetExpertMode(ByRef AcadDoc As Document, ByVal ExpertMode As Integer)
        Dim AxDoc As AcadDocument
        Dim CurrentMode As Integer
        Try
            AxDoc = AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            CurrentMode = CInt(AxDoc.GetVariable("Expert"))
            If CurrentMode < ExpertMode Then
                AxDoc.SetVariable("EXPERT", ExpertMode)
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error setting ExpertMode", ex, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try
    End Sub
#End Region

#Region "BlockClip"
    ''' <summary>
    ''' Needs at least three points. Each point is mapped into the block's own coordinates by the
    ''' inverse BlockTransform, and Z is dropped. For a block inserted at (10,0,0) with no rotation
    ''' or scale, the world point (12,3,0) becomes the boundary point (2,3). Returns True only when
    ''' every step succeeds.
    ''' </summary>
    Public Shared Function BlockRefClip(ByRef BlRef As BlockReference, ByRef ClipPnts As Point3dCollection) As Boolean
        Dim klp2D As Point2dCollection
        Dim InvTrf As Matrix3d
        Dim MPnt3D As Point3d
        BlockRefClip = False
        If ClipPnts.Count > 2 Then
            InvTrf = BlRef.BlockTransform.Inverse
            klp2D = New Point2dCollection
            For Each Pnt3D As Point3d In ClipPnts
                MPnt3D = Pnt3D.TransformBy(InvTrf)
                klp2D.Add(New Point2d(MPnt3D.X, MPnt3D.Y))
            Next
            Try
                Dim acSpaFtr As SpatialFilter = New SpatialFilter()
                ' Elevation 0, front and back clip distances of 1E+300 so depth does not limit the
                ' clip, and the filter is enabled.
                Dim acSpaFtrDef As SpatialFilterDefinition = New SpatialFilterDefinition(klp2D, BlRef.Normal, 0.0, 0.0 + 1.0E+300, 0.0 + 1.0E+300, True)
                acSpaFtr.Definition = acSpaFtrDef
                Dim ResultOK As Boolean = False
                If running32BIT(False) Then
                    ' The native call attaches the filter to the block reference through their
                    ' unmanaged pointers, choosing the entry point by platform.
                    AcadVersionSpecific.addClipFilter32(BlRef.UnmanagedObject, acSpaFtr.UnmanagedObject)
                Else
                    AcadVersionSpecific.addClipFilter64(BlRef.UnmanagedObject, acSpaFtr.UnmanagedObject)
                End If
                acSpaFtr.Close()
                ' XclipFrame is set to 0 only when the version value is exactly 20.0; other
                ' versions keep their setting.
                If AcadApp_VersionDouble = 20.0 Then
                    BlRef.Database.XclipFrame = 0
                End If
                BlockRefClip = True
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei BlockClip", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Fehler bei BlockClip, weniger als 3 Punkte angegeben", Nothing, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
        End If
    End Function

#End Region

#Region "Properties: AcadDocCOLL, AcadDocument_Current, AcadDocEditor_Current, AcadDocDatabase_Current, AcadApp_..."
    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return Not pAcadDocManager Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fetches the collection lazily, which also refills the field after AcDisConnect.
    ''' </summary>
    Public Shared ReadOnly Property AcadDocCOLL() As DocumentCollection
        Get
            If pAcadDocManager Is Nothing Then
                Try
                    pAcadDocManager = Application.DocumentManager
                Catch ex As Exception
                End Try
            End If
            Return pAcadDocManager
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no document is active or access fails; Debug.Print output appears only
    ''' in debug builds.
    ''' </summary>
    Public Shared ReadOnly Property AcadDocument_Current As Document
        Get
            Dim lTmpDoc As Document = Nothing
            Try
                If Not AcadDocCOLL Is Nothing AndAlso Not AcadDocCOLL.MdiActiveDocument Is Nothing Then
                    lTmpDoc = AcadDocCOLL.MdiActiveDocument
                End If
            Catch ex As Exception
                Debug.Print("Fehler bei TORTERIOAcConn.AcadDocument_Current")
            End Try
            Return lTmpDoc
        End Get
    End Property
    Public Shared ReadOnly Property AcadDocEditor_Current As Editor
        Get
            On Error Resume Next
            If Not AcadDocument_Current Is Nothing Then
                Return AcadDocument_Current.Editor
            Else
                Return Nothing
            End If
            On Error GoTo 0
        End Get
    End Property

    ''' <summary>
    ''' With no active document, the member access fails, Resume Next skips the assignment, and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared ReadOnly Property AcadDocDatabase_Current As Database
        Get
            On Error Resume Next
            Dim lTmpDB As Database = AcadDocument_Current.Database
            On Error GoTo 0
            Return lTmpDB
        End Get
    End Property
#End Region

#Region "AcadApp_ProductName, AcadApp_VersionDouble, AcadApp_VersionMain, AcadApp_VersionMinor"
    ''' <summary>
    ''' The caption is cut before "[" and trimmed. For "Name [Drawing1.dwg]", "[" is at index 5, and
    ''' Left takes 4 characters, giving "Name". A "[" at index 0 leaves the caption whole.
    ''' </summary>
    Public Shared ReadOnly Property AcadApp_ProductName As String
        Get
            Dim ReturnStr As String = ""
            Try
                ReturnStr = CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, AcadApplication).Caption
                If ReturnStr.IndexOf("[") > 0 Then
                    ReturnStr = Left(ReturnStr, ReturnStr.IndexOf("[") - 1).Trim
                End If
            Catch ex As Exception
            End Try
            Return ReturnStr
        End Get
    End Property

    ''' <summary>
    ''' Val reads the leading number, so a version string such as "23.1s" gives 23.1. The result is
    ''' 0 on any error.
    ''' </summary>
    Public Shared ReadOnly Property AcadApp_VersionDouble As Double
        Get
            Dim ReturnVal As Double = 0
            Try
                ReturnVal = Val(CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, AcadApplication).Version)
            Catch ex As Exception
            End Try
            Return ReturnVal
        End Get
    End Property

    ''' <summary>
    ''' Passes Version, part 0 and "." to TORTERIO_StringPart, trims the result, and returns "" on
    ''' error.
    ''' </summary>
    Public Shared ReadOnly Property AcadApp_VersionMain As String
        Get
            Dim ReturnStr As String = ""
            Try
                ReturnStr = TORTERIOString.TORTERIO_StringPart(CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, AcadApplication).Version, 0, ".").Trim
            Catch ex As Exception
            End Try
            Return ReturnStr
        End Get
    End Property

    Public Shared ReadOnly Property AcadApp_VersionMinor As String
        Get
            Dim ReturnStr As String = ""
            Try
                ReturnStr = TORTERIOString.TORTERIO_StringPart(CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, AcadApplication).Version, 1, ".").Trim
            Catch ex As Exception
            End Try
            Return ReturnStr
        End Get
    End Property
#End Region

#Region "AcadAppCOM, AcadDocCOM, AcadProfileName"
    ''' <summary>
    ''' Has no error handling, so a failing cast reaches the caller.
    ''' </summary>
    Public Shared ReadOnly Property AcadAppCOM() As AcadApplication
        Get
            Return CType(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, AcadApplication)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing on failure. The second argument here is True, while AcSetFocusApp and
    ''' AcSetExpertMode pass False.
    ''' </summary>
    Public Shared ReadOnly Property AcadDocCOM() As IAcadDocument
        Get
            Dim AxDoc As IAcadDocument = Nothing
            Try
                AxDoc = AcadVersionSpecific.getAcadDocCOM(AcadDocument_Current, True)
            Catch ex As Exception
            End Try
            Return AxDoc
        End Get
    End Property

    ''' <summary>
    ''' Reads the active profile through Preferences.Profiles; COM errors are not caught here.
    ''' </summary>
    Public Shared Function AcadProfileName() As String
        Dim ReturnStr As String = ""
        If Not AcadAppCOM Is Nothing Then
            ReturnStr = CType((CType(CType(AcadAppCOM.Preferences, IAcadPreferences).Profiles, IAcadPreferencesProfiles)).ActiveProfile, String)
        End If
        Return ReturnStr
    End Function

    ''' <summary>
    ''' On a native error, Err.Number is nonzero, the assignment is skipped, and the default Point3d
    ''' is returned.
    ''' </summary>
    Public Shared Function getWorldCoordsFromScreenCoords(ByVal ScreenX As Integer, ByVal ScreenY As Integer) As Point3d
        Dim IL_point3d As New Point3d
        On Error Resume Next
        If running32BIT(False) Then
            AcadVersionSpecific.acedCoordFromPixelToWorld32(0, New Point(ScreenX, ScreenY), IL_point3d)
        Else
            AcadVersionSpecific.acedCoordFromPixelToWorld64(0, New Point(ScreenX, ScreenY), IL_point3d)
        End If
        If Err.Number = 0 Then getWorldCoordsFromScreenCoords = IL_point3d
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' The reverse conversion runs without On Error, so native exceptions propagate to the caller.
    ''' </summary>
    Public Shared Function getScreenCoordsFromWorldCoords(ByVal Pnt As Point3d) As Point
        Dim IL_point As New Point
        If running32BIT(False) Then
            AcadVersionSpecific.acedCoordFromWorldToPixel32(0, Pnt, IL_point)
        Else
            AcadVersionSpecific.acedCoordFromWorldToPixel64(0, Pnt, IL_point)
        End If
        If Err.Number = 0 Then getScreenCoordsFromWorldCoords = IL_point
    End Function
#End Region

#Region "PaletteSetUnDock"
    ''' <summary>
    ''' Floats the palette set at the main window's location and restores it from minimized. If its
    ''' width is below half its PaletteSize width, it is resized to the full PaletteSize: a width of
    ''' 120 against 300 gives 120 &lt; 150, so it is resized. The first palette is then activated
    ''' and shown.
    ''' </summary>
    Public Shared Sub PaletteSetUnDock(ByRef PalSet As PaletteSet)
        Try
            If Not PalSet Is Nothing AndAlso Not PalSet.IsDisposed Then
                PalSet.Dock = DockSides.None
                Dim win As Point = AcadVersionSpecific.getAppWindowLocation(Application.MainWindow)
                PalSet.DeviceIndependentLocation = New Windows.Point(win.X, win.Y)
                If PalSet.WindowState = Window.State.Minimized Then
                    PalSet.WindowState = Window.State.Normal
                End If
                If PalSet.Size.Width < PalSet.PaletteSize.Width / 2 Then PalSet.Size = New Drawing.Size(CType(PalSet.PaletteSize.Width, Int32), CType(PalSet.PaletteSize.Height, Int32))
                PalSet.Activate(0)
                PalSet.Visible = True
                ' The palette is unrolled before auto-rollup is switched off, so it does not stay
                ' rolled up.
                If PalSet.AutoRollUp = True Then
                    If PalSet.RolledUp = True Then PalSet.RolledUp = False
                    PalSet.AutoRollUp = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class

End Namespace
