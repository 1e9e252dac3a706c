Option Strict On
Option Explicit On

Namespace My

    ''' <summary>Benutzereinstellungen des Fensters BlockPrototyping (My.Settings); F_Main liest sie beim Start und speichert sie beim Schließen.</summary>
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

        ''' <summary>Block-Gruppe für Create Definition.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_BlockGroupName() As String
            Get
                Return CType(Me("FORM_BlockGroupName"), String)
            End Get
            Set(value As String)
                Me("FORM_BlockGroupName") = value
            End Set
        End Property

        ''' <summary>Create Definition: OutputToAscii.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_OutputToAscii() As Boolean
            Get
                Return CType(Me("FORM_OutputToAscii"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_OutputToAscii") = value
            End Set
        End Property

        ''' <summary>Create Definition: ScaleToPlanScale.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_ScaleToPlanScale() As Boolean
            Get
                Return CType(Me("FORM_ScaleToPlanScale"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_ScaleToPlanScale") = value
            End Set
        End Property

        ''' <summary>Exportverzeichnis.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_DirToExport() As String
            Get
                Return CType(Me("FORM_DirToExport"), String)
            End Get
            Set(value As String)
                Me("FORM_DirToExport") = value
            End Set
        End Property

        ''' <summary>Filter auf BLGROUP beim Export.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_BlockGroupFilter() As String
            Get
                Return CType(Me("FORM_BlockGroupFilter"), String)
            End Get
            Set(value As String)
                Me("FORM_BlockGroupFilter") = value
            End Set
        End Property

        ''' <summary>Layer der Markier-Objekte.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_LayernameMark() As String
            Get
                Return CType(Me("FORM_LayernameMark"), String)
            End Get
            Set(value As String)
                Me("FORM_LayernameMark") = value
            End Set
        End Property

        ''' <summary>Nur markierte Blöcke exportieren.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_CHK_MarkedBlocksOnly() As Boolean
            Get
                Return CType(Me("FORM_CHK_MarkedBlocksOnly"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_CHK_MarkedBlocksOnly") = value
            End Set
        End Property

        ''' <summary>Hintergrundausblendung: WipeOut.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_OPT_Wipeout_Wipeout() As Boolean
            Get
                Return CType(Me("FORM_OPT_Wipeout_Wipeout"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_OPT_Wipeout_Wipeout") = value
            End Set
        End Property

        ''' <summary>Hintergrundausblendung: Hatch.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_OPT_Wipeout_Hatch() As Boolean
            Get
                Return CType(Me("FORM_OPT_Wipeout_Hatch"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_OPT_Wipeout_Hatch") = value
            End Set
        End Property

        ''' <summary>Hintergrundausblendung: keine (Vorgabe).</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property FORM_OPT_Wipeout_None() As Boolean
            Get
                Return CType(Me("FORM_OPT_Wipeout_None"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_OPT_Wipeout_None") = value
            End Set
        End Property

        ''' <summary>Layer der Hintergrundausblendung.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_WipeOutLayername() As String
            Get
                Return CType(Me("FORM_WipeOutLayername"), String)
            End Get
            Set(value As String)
                Me("FORM_WipeOutLayername") = value
            End Set
        End Property

        ''' <summary>BlScaleMode (ON = Multiplikator).</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property FORM_BlScaleMode() As Boolean
            Get
                Return CType(Me("FORM_BlScaleMode"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_BlScaleMode") = value
            End Set
        End Property

        ''' <summary>Objekte beim Export sortieren.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_BlSortEnts() As Boolean
            Get
                Return CType(Me("FORM_BlSortEnts"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_BlSortEnts") = value
            End Set
        End Property

        ''' <summary>Blöcke in Unterverzeichnisse aus BLGROUP.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property FORM_BlGroupToSubdir() As Boolean
            Get
                Return CType(Me("FORM_BlGroupToSubdir"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_BlGroupToSubdir") = value
            End Set
        End Property

        ''' <summary>ELVONIA_Properties ausgeben.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_ExportElvoniaProps() As Boolean
            Get
                Return CType(Me("FORM_ExportElvoniaProps"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_ExportElvoniaProps") = value
            End Set
        End Property

        ''' <summary>FBX Export (an CHK_FbxExport gebunden).</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_FbxExport() As Boolean
            Get
                Return CType(Me("FORM_FbxExport"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_FbxExport") = value
            End Set
        End Property

        ''' <summary>Einheit der exportierten Dateien (Eintrag von COMB_FileUnits).</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_UnitsOut() As String
            Get
                Return CType(Me("FORM_UnitsOut"), String)
            End Get
            Set(value As String)
                Me("FORM_UnitsOut") = value
            End Set
        End Property

        ''' <summary>Verzeichnis für Insert und Export der Blockdefinitionen.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_Insert_ImportDir() As String
            Get
                Return CType(Me("FORM_Insert_ImportDir"), String)
            End Get
            Set(value As String)
                Me("FORM_Insert_ImportDir") = value
            End Set
        End Property

        ''' <summary>Insert: Unterverzeichnisse einbeziehen.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_Insert_IncludeSubDirs() As Boolean
            Get
                Return CType(Me("FORM_Insert_IncludeSubDirs"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_Insert_IncludeSubDirs") = value
            End Set
        End Property

        ''' <summary>Insert: in den Modellbereich einfügen.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_Insert_InsertInModelspace() As Boolean
            Get
                Return CType(Me("FORM_Insert_InsertInModelspace"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_Insert_InsertInModelspace") = value
            End Set
        End Property

        ''' <summary>Convert: Quellverzeichnis.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_RunThroughFiles_Folder1() As String
            Get
                Return CType(Me("FORM_RunThroughFiles_Folder1"), String)
            End Get
            Set(value As String)
                Me("FORM_RunThroughFiles_Folder1") = value
            End Set
        End Property

        ''' <summary>Convert: Zielverzeichnis.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_RunThroughFiles_Folder2() As String
            Get
                Return CType(Me("FORM_RunThroughFiles_Folder2"), String)
            End Get
            Set(value As String)
                Me("FORM_RunThroughFiles_Folder2") = value
            End Set
        End Property

        ''' <summary>Convert: DWG-Format (Eintrag von COMB_RunThroughFiles_DwgFormat).</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FORM_RunThroughFiles_DwgSaveFormat() As String
            Get
                Return CType(Me("FORM_RunThroughFiles_DwgSaveFormat"), String)
            End Get
            Set(value As String)
                Me("FORM_RunThroughFiles_DwgSaveFormat") = value
            End Set
        End Property

        ''' <summary>Convert: vorhandene Dateien überschreiben.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_RunThroughFiles_DwgOverwrite() As Boolean
            Get
                Return CType(Me("FORM_RunThroughFiles_DwgOverwrite"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_RunThroughFiles_DwgOverwrite") = value
            End Set
        End Property

        ''' <summary>Convert: Schritt 01.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_RunThroughFiles_ProcessCheck01() As Boolean
            Get
                Return CType(Me("FORM_RunThroughFiles_ProcessCheck01"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_RunThroughFiles_ProcessCheck01") = value
            End Set
        End Property

        ''' <summary>Convert: Schritt 02.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_RunThroughFiles_ProcessCheck02() As Boolean
            Get
                Return CType(Me("FORM_RunThroughFiles_ProcessCheck02"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_RunThroughFiles_ProcessCheck02") = value
            End Set
        End Property

        ''' <summary>Convert: Schritt 03.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_RunThroughFiles_ProcessCheck03() As Boolean
            Get
                Return CType(Me("FORM_RunThroughFiles_ProcessCheck03"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_RunThroughFiles_ProcessCheck03") = value
            End Set
        End Property

        ''' <summary>Convert: Schritt 04.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property FORM_RunThroughFiles_ProcessCheck04() As Boolean
            Get
                Return CType(Me("FORM_RunThroughFiles_ProcessCheck04"), Boolean)
            End Get
            Set(value As Boolean)
                Me("FORM_RunThroughFiles_ProcessCheck04") = value
            End Set
        End Property

        ''' <summary>Convert: Einfügepunkt X,Y für Schritt 04.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("2000,0")> _
        Public Property FORM_RunThroughFiles_InsPntXY() As String
            Get
                Return CType(Me("FORM_RunThroughFiles_InsPntXY"), String)
            End Get
            Set(value As String)
                Me("FORM_RunThroughFiles_InsPntXY") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.TORTERIO.CalreNo.My.MySettings
            Get
                Return Global.TORTERIO.CalreNo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
