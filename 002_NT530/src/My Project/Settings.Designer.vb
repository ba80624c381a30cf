Namespace My

    ''' <summary>
    ''' The user-scoped settings that Form1 restores at start and saves when it closes.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SerialPortName() As String
            Get
                Return CType(Me("SerialPortName"), String)
            End Get
            Set
                Me("SerialPortName") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property SInTime() As Integer
            Get
                Return CType(Me("SInTime"), Integer)
            End Get
            Set
                Me("SInTime") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.NT530校时工具.My.MySettings
            Get
                Return Global.NT530校时工具.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
