Imports DAL
Imports VOL.EvimailContext

Public Class CadastrosTeste

    <Fact>
    Sub DalGenericsSalvaListaEExcluiNoContextoDaRequisicao()
        ' DalPais is used across three requests with the same instance, so its reads and writes
        ' follow the request current at each call.
        NovaRequisicao()
        Dim dal As New DalPais
        Dim pais As New Pai With {.NomePais = "Brasil"}
        ' Incluir only queues the row; CodPais is read only after SubmitChanges has written it.
        dal.Incluir(pais)
        Assert.True(dal.SubmitChanges())
        ' A new request before reading, so the row comes back from the database through a new
        ' context.
        NovaRequisicao()
        Dim lido = dal.BuscarTodos().Single(Function(p) p.CodPais = pais.CodPais)
        Assert.Equal("Brasil", lido.NomePais)
        ' The row is deleted in the same request that read it, so Excluir gets an entity of the
        ' current context.
        dal.Excluir(lido)
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.DoesNotContain(dal.BuscarTodos(), Function(p) p.CodPais = pais.CodPais)
    End Sub

    <Fact>
    Sub GenericsSalvaAtualizaEExcluiComUmContextoPorInstancia()
        ' These calls use a new DalParametro each time and no new request, since each call saves
        ' through a context of its own.
        Dim parametro As New Parametro With {.Valor = "antigo"}
        Call New DalParametro().Incluir(parametro)
        ' Atualizar gets a new object carrying only the key and the new value, not the instance
        ' that was inserted.
        Call New DalParametro().Atualizar(New Parametro With {.CodParametro = parametro.CodParametro, .Valor = "novo"})
        Assert.Equal("novo", New DalParametro().ObterDetalhesParametro(parametro.CodParametro).Valor)
        ' Excluir takes the entity and a predicate that picks the row by its code.
        Call New DalParametro().Excluir(parametro, Function(p) p.CodParametro = parametro.CodParametro)
        Dim todos As List(Of Parametro) = New DalParametro().BuscarTodos(parametro)
        Assert.DoesNotContain(todos, Function(p) p.CodParametro = parametro.CodParametro)
        Assert.Null(New DalParametro().ObterDetalhesParametro(parametro.CodParametro))
    End Sub

    <Fact>
    Sub RetornaExtensaoPeloCodigo()
        NovaRequisicao()
        Dim dal As New DalArquivoExtensao
        Dim extensao As New ArquivoExtensao With {.ExtensaoArquivo = ".pdf"}
        dal.Incluir(extensao)
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.Equal(".pdf", dal.RetornaExtensao(extensao.CodExtensaoArquivo))
        ' No generated key is -1, so Null is expected for a code that matches nothing.
        Assert.Null(dal.RetornaExtensao(-1))
    End Sub

    <Fact>
    Sub BuscaEstadoPeloIdentificador()
        NovaRequisicao()
        Dim dal As New DalEstado
        Dim estado As New Estado With {.NomeEstado = "Goiás", .SiglaEstado = "GO"}
        dal.Incluir(estado)
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.Equal("Goiás", dal.BuscarPorIdentificador(estado.CodEstado).NomeEstado)
        Assert.Null(dal.BuscarPorIdentificador(-1))
    End Sub

    <Fact>
    Sub BuscaServicosEPrecosPorTipo()
        NovaRequisicao()
        ' A random type code of at least 1000, so earlier rows in the shared database are unlikely
        ' to share it and the count of 2 holds.
        Dim tipo = New Random().Next(1000, Integer.MaxValue)
        Dim dal As New DalServico
        Dim grande As New Servico With {.CodTipoServico = tipo, .Quantidade = 500, .Preco = 45D}
        dal.Incluir(grande)
        dal.Incluir(New Servico With {.CodTipoServico = tipo, .Quantidade = 100, .Preco = 10D})
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.Equal(2, dal.BuscarPorTipo(tipo).Count)
        ' The larger service was inserted first, yet prices are expected ordered by quantity, 100
        ' then 500.
        Assert.Equal({100, 500}, dal.RetornaPrecosPorTipoServico(tipo).Select(Function(s) s.Quantidade))
        Assert.Equal(45D, dal.BuscarPorCodServico(grande.CodServico).Preco)
        ' An unknown type gives an empty list, while an unknown service code gives Nothing.
        Assert.Empty(dal.BuscarPorTipo(-1))
        Assert.Null(dal.BuscarPorCodServico(-1))
    End Sub

    <Fact>
    Sub ObtemTelefonesDoUsuario()
        ' NovoUsuario starts a new request after saving, so the DAL made next works in that
        ' request.
        Dim usuario = NovoUsuario()
        Dim dal As New DalTelefoneUsuario
        dal.Incluir(New TelefonesUsuario With {.CodUsuario = usuario.CodUsuario, .Numero = "61 3333-4444"})
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.Equal("61 3333-4444", dal.ObterTelefonesPorUsuario(usuario.CodUsuario).Single().Numero)
        Assert.Empty(dal.ObterTelefonesPorUsuario(-1))
    End Sub

    <Fact>
    Sub BuscaTiposDeTelefonePeloEnum()
        NovaRequisicao()
        Dim dal As New DalTiposTelefone
        ' The test inserts no phone types, so these three rows must already be in the database.
        Assert.Equal("Celular", dal.BuscarTipoTelefoneCelular().DescTipoTel)
        Assert.Equal("Residencial", dal.BuscarTipoTelefoneResidencial().DescTipoTel)
        Assert.Equal("Comercial", dal.BuscarTipoTelefoneComercial().DescTipoTel)
    End Sub

End Class
