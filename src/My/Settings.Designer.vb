Option Strict On
Option Explicit On

Imports System

Namespace My

    '''<summary>
    '''  The program's settings. Each is read from LanlaNix.exe.config beside the program (App.config
    '''  in the project), so a site can change it there; the value given here holds when it is absent.
    '''</summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        '''<summary>The login on the central server, for fetch and send.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("LanlaNix")> _
        Public ReadOnly Property CentralUser() As String
            Get
                Return CType(Me("CentralUser"), String)
            End Get
        End Property

        '''<summary>The password of CentralUser.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("YOUR_PASSWORD")> _
        Public ReadOnly Property CentralPassword() As String
            Get
                Return CType(Me("CentralPassword"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.LanlaNix.My.MySettings
            Get
                Return Global.LanlaNix.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
