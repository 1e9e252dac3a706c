' Provides a WinForms combo box for AutoCAD palette sets that steers the palette set's KeepFocus
' flag from reflected control notifications. It also answers mouse activation itself, but only
' while a PaletteSet is assigned through PalSet and the connected application's main version is
' "16". In every other case messages go straight to the base ComboBox.
#Region "-- Imports --"
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows
Imports System.Windows.Forms
Imports System.WeakReference
Imports System.Runtime.InteropServices
#End Region

Namespace SolnoRel

Public Class TORTERIOAcComboBox : Inherits System.Windows.Forms.ComboBox


  Private Const WM_COMMAND As Integer = &H111     '273
  ''' <summary>
  ''' WinForms reflects a child's WM_COMMAND back to the control at this offset, so the reflected
  ''' message is &amp;H2000 + &amp;H111 = &amp;H2111.
  ''' </summary>
  Private Const WinformReflectionBase As Integer = &H2000    '8192

  <DebuggerStepThrough()> _
  Protected Overrides Sub WndProc(ByRef m As Message)

    ' Without a palette set there is no KeepFocus to update, so all special handling is skipped.
    If Not Me.pPalSet Is Nothing AndAlso TORTERIOAcConn.AcadApp_VersionMain = "16" Then

      Const WM_MOUSEACTIVATE As Integer = &H21

      If m.Msg = WinformReflectionBase + WM_COMMAND Then
        ' The high word of wParam holds the notification code; for example wParam &H00070000 gives
        ' 7.
        Dim wParam As Integer = m.WParam.ToInt32 >> 16
        If wParam = 7 Then   ' EN_SETFOCUS
          Debug.Print("PalSet.KeepFocus: True")
          Me.pPalSet.KeepFocus = True
        ElseIf wParam = 8 Then  ' EN_KILLFOCUS
          Debug.Print("PalSet.KeepFocus: False")
          Me.pPalSet.KeepFocus = False
        End If
      ElseIf m.Msg = WM_MOUSEACTIVATE Then
        ' Result 1 is MA_ACTIVATE, and exiting before MyBase.WndProc keeps the default activation
        ' handling from running.
        m.Result = New System.IntPtr(1)
        Exit Sub
      End If
      ' Else leave the message untouched
    End If

    MyBase.WndProc(m)

  End Sub

  Private pPalSet As PaletteSet
  Public Property PalSet() As PaletteSet
    Get
      Return Me.pPalSet
    End Get
    Set(ByVal value As PaletteSet)
      Me.pPalSet = value
    End Set
  End Property

End Class
End Namespace
