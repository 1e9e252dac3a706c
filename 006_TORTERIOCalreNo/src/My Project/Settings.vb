Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Vor dem Speichern wird jeder Wert sich selbst zugewiesen: Mono schreibt Einstellungen, die noch auf
        ''' ihrem Vorgabewert stehen, sonst leer in die user.config (z.B. "2000,0" als ""), und beim nächsten
        ''' Start gälte der leere Wert.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As Global.System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each p As Global.System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
        End Sub

    End Class

End Namespace
