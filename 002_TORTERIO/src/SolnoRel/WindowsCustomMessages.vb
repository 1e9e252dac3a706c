Namespace SolnoRel
''' <summary>
''' Nummern der Windows-Nachrichten, die die Fensterhooks (z.B. TORTERIOAcCycleQuickInfo.WindowsHook) auswerten.
''' </summary>
Public Class WindowsCustomMessages

  'Taste gedrückt
  Public Const WM_KEYDOWN As Integer = &H100
  'Taste losgelassen
  Public Const WM_KEYUP As Integer = &H101

End Class
End Namespace
