Namespace My

    ''' <summary>
    ''' The user's settings, kept between sessions by Save.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' True imports every point type of an SDR33 file, False only stations and survey points.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ImportAllTypesOfPoints As Boolean
            Get
                Return CType(Me("ImportAllTypesOfPoints"), Boolean)
            End Get
            Set
                Me("ImportAllTypesOfPoints") = Value
            End Set
        End Property

        ''' <summary>
        ''' The last file that SDREXPORT saved to, offered as the default of the next save.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExportFromCivil3DPath As String
            Get
                Return CType(Me("ExportFromCivil3DPath"), String)
            End Get
            Set
                Me("ExportFromCivil3DPath") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings As Global.NewSDR33C3D.My.MySettings
            Get
                Return Global.NewSDR33C3D.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
