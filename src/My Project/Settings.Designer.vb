Namespace My

    ''' <summary>
    ''' The user-scoped settings behind My.Settings: the server, database and folder boxes that
    ''' Save Server Settings saves and frmMain's Load restores (Settings.settings).
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SrcAcclaimServer() As String
            Get
                Return CType(Me("SrcAcclaimServer"), String)
            End Get
            Set(ByVal value As String)
                Me("SrcAcclaimServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SrcAcclaimDB() As String
            Get
                Return CType(Me("SrcAcclaimDB"), String)
            End Get
            Set(ByVal value As String)
                Me("SrcAcclaimDB") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SrcLaserficheServer() As String
            Get
                Return CType(Me("SrcLaserficheServer"), String)
            End Get
            Set(ByVal value As String)
                Me("SrcLaserficheServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SrcLaserficheDB() As String
            Get
                Return CType(Me("SrcLaserficheDB"), String)
            End Get
            Set(ByVal value As String)
                Me("SrcLaserficheDB") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DestSql() As String
            Get
                Return CType(Me("DestSql"), String)
            End Get
            Set(ByVal value As String)
                Me("DestSql") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DestDatabase() As String
            Get
                Return CType(Me("DestDatabase"), String)
            End Get
            Set(ByVal value As String)
                Me("DestDatabase") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SharedServer() As String
            Get
                Return CType(Me("SharedServer"), String)
            End Get
            Set(ByVal value As String)
                Me("SharedServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SrcFiles() As String
            Get
                Return CType(Me("SrcFiles"), String)
            End Get
            Set(ByVal value As String)
                Me("SrcFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property AcclaimSrcImages() As String
            Get
                Return CType(Me("AcclaimSrcImages"), String)
            End Get
            Set(ByVal value As String)
                Me("AcclaimSrcImages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property LaserficheSrcImages() As String
            Get
                Return CType(Me("LaserficheSrcImages"), String)
            End Get
            Set(ByVal value As String)
                Me("LaserficheSrcImages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DestImages() As String
            Get
                Return CType(Me("DestImages"), String)
            End Get
            Set(ByVal value As String)
                Me("DestImages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property LogFolder() As String
            Get
                Return CType(Me("LogFolder"), String)
            End Get
            Set(ByVal value As String)
                Me("LogFolder") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.PriraRel.My.MySettings
            Get
                Return Global.PriraRel.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
