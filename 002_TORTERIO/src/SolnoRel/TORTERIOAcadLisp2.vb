' Evaluates an AutoLISP string through acedEvaluateLisp and wraps the returned native result
' buffer in a managed ResultBuffer. It returns Nothing when no result comes back, when wrapping
' fails, or when evaluation throws, and it logs only the last of these cases.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

Namespace SolnoRel
Public Class TORTERIOAcadLisp2

    Public Shared Function LispEval(ByVal LispStr As String, Optional ByVal LspFile As String = "") As ResultBuffer

        Try
            Dim lispRetval As System.IntPtr = System.IntPtr.Zero              'retrieves a pointer to the result

            ' The native call writes a pointer to the result chain into lispRetval, which stays
            ' zero when there is no result.
            AcadVersionSpecific.acedEvaluateLisp(LispStr, lispRetval)  'evaluate Lisp
            If lispRetval <> IntPtr.Zero Then

                'wrap result into a ResultBuffer-Object
                Try
                    ' With autoDelete set to True, the wrapper owns the native buffer, so the
                    ' caller should dispose the returned ResultBuffer.
                    Dim result As ResultBuffer = CType(Runtime.DisposableWrapper.Create(GetType(ResultBuffer), lispRetval, True), ResultBuffer)
                    If Not result Is Nothing AndAlso Not result.IsDisposed Then
                        Return result
                    End If
                Catch ex As System.Exception
                    'this is OK
                    Return Nothing
                End Try

            End If
        Catch ex As System.Exception
            ' Errors raised by the evaluation itself are logged and turned into Nothing.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface lieferte Fehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
            Return Nothing
        End Try

        Return Nothing

    End Function

End Class
End Namespace
