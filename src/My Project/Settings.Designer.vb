Namespace My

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

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastIPADR() As String
            Get
                Return CType(Me("lastIPADR"), String)
            End Get
            Set(value As String)
                Me("lastIPADR") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastPORT() As String
            Get
                Return CType(Me("lastPORT"), String)
            End Get
            Set(value As String)
                Me("lastPORT") = value
            End Set
        End Property

        ''' <summary>
        ''' Where the network search is sent, the broadcast address unless set otherwise.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("255.255.255.255")>
        Public Property UDPsearchADDRESS() As String
            Get
                Return CType(Me("UDPsearchADDRESS"), String)
            End Get
            Set(value As String)
                Me("UDPsearchADDRESS") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.myCONTROL.My.MySettings
            Get
                Return Global.myCONTROL.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
