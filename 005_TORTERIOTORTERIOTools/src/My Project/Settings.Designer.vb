Option Strict On
Option Explicit On

Namespace My

    ''' <summary>Benutzereinstellungen von TORTERIOTools (My.Settings).</summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Startverzeichnis des XML-Exports der Meldungen.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property XmlExportDirectory() As String
            Get
                Return CType(Me("XmlExportDirectory"), String)
            End Get
            Set(value As String)
                Me("XmlExportDirectory") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.TORTERIO.TORTERIOTools.My.MySettings
            Get
                Return Global.TORTERIO.TORTERIOTools.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
