Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ' The folder that the "Add files from folder" dialog opens at.
        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property dirName() As String
            Get
                Return CType(Me("dirName"), String)
            End Get
            Set(ByVal value As String)
                Me("dirName") = value
            End Set
        End Property

        ' The file pattern of the folder scan.
        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("*.*")>
        Public Property filter() As String
            Get
                Return CType(Me("filter"), String)
            End Get
            Set(ByVal value As String)
                Me("filter") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.GEMFontView.My.MySettings
            Get
                Return Global.GEMFontView.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
