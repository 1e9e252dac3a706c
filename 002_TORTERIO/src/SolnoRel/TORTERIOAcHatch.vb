' Wraps the version-specific hatch outline lookup so that failures are logged instead of thrown.
' Each exception is reported with the hatch handle in hex, and an empty DBObjectCollection is
' returned in its place. Both overloads behave the same way; the second only forwards SegSize.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
Public Class TORTERIOAcHatch

  Public Shared Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection

    Dim clothes As New DBObjectCollection

    ' On failure the collection created above stays empty, so callers can loop over the result
    ' without a null check.
    Try
      clothes = AcadVersionSpecific.getHatchOutlines(TrAct, Hatch)
    Catch ex As System.Exception
      TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage der Outlines für Schraffur (Handle '&h" & Hex(Hatch.Handle.Value) & "')", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
    End Try

    Return clothes
  End Function

  Public Shared Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch, ByVal SegSize As Double) As DBObjectCollection

    Dim clothes As New DBObjectCollection

    Try
      clothes = AcadVersionSpecific.getHatchOutlines(TrAct, Hatch, SegSize)
    Catch ex As System.Exception
      TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage der Outlines für Schraffur (Handle '&h" & Hex(Hatch.Handle.Value) & "')", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
    End Try

    Return clothes
  End Function

End Class
End Namespace
