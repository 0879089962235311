Namespace My
    ''' <summary>
    ''' The add-in's settings are the library's, so that a server saved or forgotten here is the one
    ''' that ExcelHelper reads.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Sql2Excel2010.MySettings
            Get
                Return Global.Sql2Excel2010.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
