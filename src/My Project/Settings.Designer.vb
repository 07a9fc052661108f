Namespace My
    ''' <summary>
    ''' The program's settings (application scope): the values come from App.config beside the
    ''' program, else from the defaults given here.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8085/api")>
        Public ReadOnly Property BaseURL() As String
            Get
                Return CType(Me("BaseURL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("orders")>
        Public ReadOnly Property Orders() As String
            Get
                Return CType(Me("Orders"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("?status=FINISHED&modifiedSince=&SelectionTime&")>
        Public ReadOnly Property OrderFilter() As String
            Get
                Return CType(Me("OrderFilter"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("&OrderID&/documents")>
        Public ReadOnly Property Documents() As String
            Get
                Return CType(Me("Documents"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("changeme")>
        Public ReadOnly Property Token() As String
            Get
                Return CType(Me("Token"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property HOST() As String
            Get
                Return CType(Me("HOST"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("TimeParam.txt")>
        Public ReadOnly Property TimeParam() As String
            Get
                Return CType(Me("TimeParam"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Manual_Processing.txt")>
        Public ReadOnly Property Manual_Processing_File() As String
            Get
                Return CType(Me("Manual_Processing_File"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("temp/")>
        Public ReadOnly Property TempPath() As String
            Get
                Return CType(Me("TempPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dest/")>
        Public ReadOnly Property DestPath() As String
            Get
                Return CType(Me("DestPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public ReadOnly Property sendmail() As String
            Get
                Return CType(Me("sendmail"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("-ExecutionPolicy Bypass -File ")>
        Public ReadOnly Property sendmailcmd() As String
            Get
                Return CType(Me("sendmailcmd"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("sendmail.ps1")>
        Public ReadOnly Property sendmailfile() As String
            Get
                Return CType(Me("sendmailfile"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Send-MailMessage -SmtpServer localhost -From '&sender&' -To '&recipient&' -Subject 'Dimension-Transfer' -Body '&body&'")>
        Public ReadOnly Property sendmail_ps() As String
            Get
                Return CType(Me("sendmail_ps"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("transfer@localhost")>
        Public ReadOnly Property sender() As String
            Get
                Return CType(Me("sender"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("admin@localhost")>
        Public ReadOnly Property recipient() As String
            Get
                Return CType(Me("recipient"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.LanviRia.My.MySettings
            Get
                Return Global.LanviRia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
