Imports System.Web
Imports VOL.EvimailContext

''' <summary>
''' Does the host's part for the DAL, as the web back end does: each web request gets its own
''' HttpContext. It saves a few rows through the DAL, then reads them back in a new request.
''' </summary>
Module Program

    Sub NovaRequisicao()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
    End Sub

    Sub Main()
        log4net.Config.XmlConfigurator.Configure()
        NovaRequisicao()
        Dim dalEstado As New DAL.DalEstado
        Dim estado As New Estado With {.NomeEstado = "Distrito Federal", .SiglaEstado = "DF"}
        dalEstado.Incluir(estado)
        Dim dalServico As New DAL.DalServico
        Dim creditos As New Servico With {.CodTipoServico = 2, .Quantidade = 500, .Preco = 45D}
        dalServico.Incluir(creditos)
        dalServico.SubmitChanges()

        NovaRequisicao()
        Console.WriteLine("Estado {0}: {1}", estado.CodEstado, dalEstado.BuscarPorIdentificador(estado.CodEstado).NomeEstado)
        Console.WriteLine("Estado pela sigla DF: {0}", dalEstado.BuscarPorSigla("DF").NomeEstado)
        Dim servico = dalServico.BuscarPorCodServico(creditos.CodServico)
        Console.WriteLine("Serviço {0}: {1} créditos por {2:0.00}", servico.CodServico, servico.Quantidade, servico.Preco)
        Console.WriteLine("Telefone celular: código {0}", New DAL.DalTiposTelefone().BuscarTipoTelefoneCelular().CodTipoTel)
    End Sub

End Module
