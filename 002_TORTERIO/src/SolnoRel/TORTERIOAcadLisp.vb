' Evaluates AutoLISP expressions from managed code. When the application's version string sorts
' below "20", it goes through the Visual LISP COM object, passing the text to that object's read
' function and the parsed form to its eval function. Otherwise it hands the call to
' TORTERIOAcadLisp2. VLInit caches the VL object and the application it came from in shared
' fields. VLFinalize clears them, and it also runs when AutoCAD raises BeginQuit.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime


Namespace SolnoRel
Public Class TORTERIOAcadLisp

    Private Shared WithEvents pAcadAppCOM As Autodesk.AutoCAD.Interop.AcadApplication
    Private Shared pVLApp As Object = Nothing

    'calls the managed interface from COM server
    Public Shared Function LispEval(ByVal LispStr As String, Optional ByVal LspFile As String = "") As Object

        ' Falls back to the application held by TORTERIOAcConn.
        Return LispEval(TORTERIOAcConn.AcadAppCOM, LispStr, LspFile)

    End Function

    ''' <summary>
    ''' Returns the raw COM result of eval, or Nothing when VL cannot be initialised or evaluation
    ''' fails.
    ''' </summary>
    Public Shared Function LispEval(ByRef AcadAppCOM As Autodesk.AutoCAD.Interop.IAcadApplication, ByVal LispStr As String, Optional ByVal LspFile As String = "") As Object

        Dim RetObj As Object = Nothing

        If AcadAppCOM Is Nothing Then
            ' Because the parameter is ByRef, the caller's variable is also replaced with the
            ' shared application.
            AcadAppCOM = TORTERIOAcConn.AcadAppCOM
        End If

        ' This is a string comparison, not a numeric one: for example, "19.1" sorts before "20"
        ' and takes the VL route, while "24.0" is delegated.
        If AcadAppCOM.Application.Version.ToString < "20" Then

            If VLInit(AcadAppCOM) = True Then

                Try
                    ' "read" turns the text into a Lisp form without running it; "eval" then
                    ' executes that form.
                    Dim pfuncDoc As Object = pVLApp.ActiveDocument.Functions.Item("read")
                    Dim strLisp As Object = pfuncDoc.funcall(LispStr) 'Lispstr muss mit (Vl:... beginnen (Sonst geht es schief)
                    Dim pfuncEval As Object = pVLApp.ActiveDocument.Functions.Item("eval")
                    RetObj = pfuncEval.funcall(strLisp)
                Catch ex As System.Exception
                    'funktion ist noch nicht geladen
                    If ex.Message.StartsWith("no function definition") AndAlso LspFile.Length > 0 Then
                        ' Problem kann dadurch gelöst werden, dass man die Entsprechende Lispdatei vorher läd
                        'dafür muss das Laden modal gemacht werden!
                        Try
                            ' The load call passes no LspFile, so a failure while loading is only
                            ' logged and never retried.
                            LispEval(AcadAppCOM, "(load """ & LspFile.Replace("\", "/") & """)")
                            ' The retry also omits LspFile, so a second missing-definition error
                            ' falls into the logging branch instead of looping.
                            RetObj = LispEval(AcadAppCOM, LispStr)

                        Catch exi As System.Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface lieferte Fehler", exi, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                        End Try

                    Else
                        'sonstiger Fehler (inbesondere wenn Lisp Funktion bereits vorhanden ist.)
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface lieferte Fehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                    End If

                End Try

            End If

        Else
           Return TORTERIOAcadLisp2.LispEval(LispStr, LspFile)
        End If

        Return RetObj

    End Function

    ''' <summary>
    ''' The VL object is fetched only once per session; later calls reuse pVLApp until VLFinalize
    ''' clears it.
    ''' </summary>
    Private Shared Function VLInit(ByRef AcadAppCOM As Autodesk.AutoCAD.Interop.IAcadApplication) As Boolean

        If pVLApp Is Nothing Then

            If pAcadAppCOM Is Nothing Then
                If AcadAppCOM IsNot Nothing Then
                    ' Storing the application in the WithEvents field is what connects the
                    ' BeginQuit handler below.
                    pAcadAppCOM = AcadAppCOM
                End If
            End If
            Dim VL As Object = Nothing
            Try
                VL = AcadAppCOM.GetInterfaceObject("VL.Application.16")
                If Not VL Is Nothing Then
                    pVLApp = VL
                End If
            Catch ex As System.Exception
                'no vl.arx loaded
                Try
                    ' When the interface is missing, vl.arx is loaded and the lookup is repeated
                    ' once.
                    pAcadAppCOM.LoadArx("vl.arx")
                    VL = pAcadAppCOM.GetInterfaceObject("VL.Application.16")
                    If Not VL Is Nothing Then
                        pVLApp = VL
                    End If
                Catch oEx As System.Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface konnte nicht initialisiert werden", oEx, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorAll, False, Nothing)
                End Try
            End Try
        End If

        If Not pVLApp Is Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Dropping both references lets the next VLInit build them again.
    ''' </summary>
    Public Shared Sub VLFinalize()
        If Not pVLApp Is Nothing Then
            pVLApp = Nothing
        End If
        If Not pAcadAppCOM Is Nothing Then
            pAcadAppCOM = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clears the cached COM objects before AutoCAD shuts down.
    ''' </summary>
    Private Shared Sub AcadAppCOM_BeginQuit(ByRef Cancel As Boolean) Handles pAcadAppCOM.BeginQuit
        VLFinalize()
    End Sub

End Class
End Namespace
