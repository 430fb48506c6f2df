Namespace My
    'Ajustes de usuario: tipo de dispositivo y último número de serie y versión de HW grabados.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DispositivoSVM() As Boolean
            Get
                Return CType(Me("DispositivoSVM"), Boolean)
            End Get
            Set(value As Boolean)
                Me("DispositivoSVM") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property NumSerie() As Integer
            Get
                Return CType(Me("NumSerie"), Integer)
            End Get
            Set(value As Integer)
                Me("NumSerie") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property VersionHw() As Integer
            Get
                Return CType(Me("VersionHw"), Integer)
            End Get
            Set(value As Integer)
                Me("VersionHw") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property SubversionHw() As Integer
            Get
                Return CType(Me("SubversionHw"), Integer)
            End Get
            Set(value As Integer)
                Me("SubversionHw") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Test_B360.My.MySettings
            Get
                Return Global.Test_B360.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
