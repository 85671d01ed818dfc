Option Strict On
Option Explicit On


Namespace My

    ''' <summary>
    ''' The library's own settings: the WCF open and close timeouts of the remote media engine
    ''' connection (MediaEngineRemote and MediaPlayerRemote). The defaults are WCF's own.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("00:01:00")>
        Public ReadOnly Property RemoteEngineOpenTimeout() As Global.System.TimeSpan
            Get
                Return CType(Me("RemoteEngineOpenTimeout"), Global.System.TimeSpan)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("00:01:00")>
        Public ReadOnly Property RemoteEngineCloseTimeout() As Global.System.TimeSpan
            Get
                Return CType(Me("RemoteEngineCloseTimeout"), Global.System.TimeSpan)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.GaldeLio.MyriadMediaEngineCore5.My.MySettings
            Get
                Return Global.GaldeLio.MyriadMediaEngineCore5.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
