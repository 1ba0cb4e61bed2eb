Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Endereço do web service da loja (app.config); o padrão é o substituto de stubs/loja
        ''' nesta máquina.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18085/octopus/ws2")>
        Public ReadOnly Property PedidoSiteServer_Lojcomm_br_com_lojcomm_ws2_OctopusWs2() As String
            Get
                Return CType(Me("PedidoSiteServer_Lojcomm_br_com_lojcomm_ws2_OctopusWs2"), String)
            End Get
        End Property

    End Class

End Namespace
