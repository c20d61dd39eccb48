Imports DAL
Imports Marlin.Criptografia.Marlin
Imports VOL.EvimailContext

Public Class UsuarioTeste

    <Fact>
    Sub BuscaEstadoPorNomeESiglaSemCasarComVazios()
        NovaRequisicao()
        Dim dal As New DalEstado
        Dim nome = Guid.NewGuid.ToString
        ' The sigla is the first eight characters of the Guid text, the part before the first
        ' hyphen.
        Dim estado As New Estado With {.NomeEstado = nome, .SiglaEstado = nome.Substring(0, 8)}
        dal.Incluir(estado)
        ' A row with empty name and sigla, so the lookups by "" below must not match it.
        dal.Incluir(New Estado With {.NomeEstado = "", .SiglaEstado = ""})
        dal.SubmitChanges()
        NovaRequisicao()
        ' A new request before these reads, so they come from the database rather than from the
        ' context that inserted them.
        Assert.Equal(estado.CodEstado, dal.BuscarPorNome(nome).CodEstado)
        Assert.Equal(estado.CodEstado, dal.BuscarPorSigla(nome.Substring(0, 8)).CodEstado)
        Assert.Null(dal.BuscarPorNome(""))
        Assert.Null(dal.BuscarPorSigla(""))
    End Sub

    <Fact>
    Sub EncontraUsuarioPorGuidEnderecosDocumentosELogin()
        Dim usuario = NovoUsuario()
        ' The Guid login also serves as the domain of the addresses and as CPF and CNPJ, so every
        ' lookup key is unique to this run.
        Dim cod = usuario.CodUsuario, documento = usuario.Login
        Dim confirmacao = Salvar(New ConfirmacaoCadastro With {.CodUsuario = cod, .Identificador = Guid.NewGuid})
        Salvar(New UsuarioEmail With {.CodUsuario = cod, .EnderecoEmail = "titular@" & documento, .IndTitular = True, .indAtivo = True})
        Salvar(New UsuarioEmail With {.CodUsuario = cod, .EnderecoEmail = "outro@" & documento, .indAtivo = True})
        Salvar(New UsuarioPF With {.CodUsuario = cod, .CPF = documento})
        Salvar(New UsuarioPJ With {.CodUsuario = cod, .CNPJ = documento})
        NovaRequisicao()
        Dim dal As New DalUsuario
        Assert.Equal(usuario.Login, dal.BuscarPorIdentificador(cod).Login)
        Assert.Equal(cod, dal.ObterUsuarioPorGuid(confirmacao.Identificador.ToString).CodUsuario)
        Assert.Null(dal.ObterUsuarioPorGuid(Guid.NewGuid.ToString))
        ' Only the address marked as titular is found here; ObterUsuarioPorEmail finds the other
        ' one too.
        Assert.Equal(cod, dal.ObterUsuarioPorEmailTitular("titular@" & documento).CodUsuario)
        Assert.Null(dal.ObterUsuarioPorEmailTitular("outro@" & documento))
        Assert.Equal(cod, dal.ObterUsuarioPorEmail("outro@" & documento).CodUsuario)
        Assert.Equal(cod, dal.ObterUsuarioPorCPF(documento).CodUsuario)
        Assert.Equal(cod, dal.ObterUsuarioPorCNPJ(documento).CodUsuario)
        Assert.Equal(cod, dal.ObterUsuarioPorLogin(usuario.Login).CodUsuario)
        Assert.Null(dal.BuscarPorIdentificador(-1))
    End Sub

    <Fact>
    Sub EfetuaLoginSoComSenhaCertaUsuarioAtivoECadastroConfirmado()
        ' The password is stored encrypted, while EfetuarLogin receives the plain text segredo.
        Dim senha = New DESCrypt().Encrypt("segredo", Nothing, Nothing)
        ' Same password for all three: one confirmed and active, one inactive, and one whose
        ' confirmation has no DataConfirmacao.
        Dim confirmado = NovoUsuario(senha), inativo = NovoUsuario(senha, False), pendente = NovoUsuario(senha)
        Salvar(New ConfirmacaoCadastro With {.CodUsuario = confirmado.CodUsuario, .Identificador = Guid.NewGuid, .DataConfirmacao = Date.Now})
        Salvar(New ConfirmacaoCadastro With {.CodUsuario = inativo.CodUsuario, .Identificador = Guid.NewGuid, .DataConfirmacao = Date.Now})
        Salvar(New ConfirmacaoCadastro With {.CodUsuario = pendente.CodUsuario, .Identificador = Guid.NewGuid})
        NovaRequisicao()
        Dim dal As New DalUsuario
        Assert.Equal(confirmado.CodUsuario, dal.EfetuarLogin(confirmado.Login, "segredo").CodUsuario)
        Assert.Null(dal.EfetuarLogin(confirmado.Login, "errada"))
        Assert.Null(dal.EfetuarLogin(inativo.Login, "segredo"))
        ' Login fails for the wrong password, the inactive user and the unconfirmed user alike.
        Assert.Null(dal.EfetuarLogin(pendente.Login, "segredo"))
    End Sub

    <Fact>
    Sub ObtemEmailsEnviadosEOsDoPedidoAtualPorTipoDeServico()
        Dim usuario = NovoUsuario()
        Dim periodo = Salvar(New Servico With {.CodTipoServico = 1, .Quantidade = 30, .Preco = 20D})
        Dim credito = Salvar(New Servico With {.CodTipoServico = 2, .Quantidade = 100, .Preco = 10D})
        ' The first order holds a period item (0) and a credit item (1); the second holds only a
        ' credit item.
        Dim periodoECredito = NovoPedido(usuario.CodUsuario, 2, periodo, credito)
        Dim soCredito = NovoPedido(usuario.CodUsuario, 2, credito)
        Dim doPeriodo = Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .CodPedidoItem = periodoECredito(0).CodPedidoItem, .indAtivo = True})
        Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .CodPedidoItem = periodoECredito(1).CodPedidoItem, .indAtivo = True})
        Dim doCredito = Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .CodPedidoItem = soCredito(0).CodPedidoItem, .indAtivo = True})
        NovaRequisicao()
        Dim dal As New DalUsuario
        ' Of the two e-mails on the first order only the one on its period item is expected; the
        ' one on its credit item is left out.
        Assert.Equal(doPeriodo.CodEmail, dal.ObterEmailsEnviadosPedidoAtual(periodoECredito(0).CodPedido).Single().CodEmail)
        ' An order with credit only gives the e-mail on its credit item.
        Assert.Equal(doCredito.CodEmail, dal.ObterEmailsEnviadosPedidoAtual(soCredito(0).CodPedido).Single().CodEmail)
        Assert.Empty(dal.ObterEmailsEnviadosPedidoAtual(-1))
        ' All three e-mails count here, whatever order or item they belong to.
        Assert.Equal(3, dal.ObterTodosEmailsEnviados(usuario.CodUsuario).Count)
    End Sub

    <Fact>
    Sub EnderecosDeEmailDoUsuarioComESemOFlagDeAtivo()
        Dim usuario = NovoUsuario()
        Dim dalEmails As New DalUsuarioEmails
        Dim endereco = "titular@" & usuario.Login
        ' InserirEmail saves without indAtivo being set on either address.
        dalEmails.InserirEmail(New UsuarioEmail With {.CodUsuario = usuario.CodUsuario, .EnderecoEmail = endereco, .IndTitular = True})
        dalEmails.InserirEmail(New UsuarioEmail With {.CodUsuario = usuario.CodUsuario, .EnderecoEmail = "outro@" & usuario.Login})
        NovaRequisicao()
        Dim salvo = dalEmails.BuscarUsuarioPorEmail(endereco)
        ' The titular address is looked up and switched by AlterarIndAtivo in a later request.
        dalEmails.AlterarIndAtivo(salvo.CodUsuarioEmail)
        NovaRequisicao()
        Dim dal As New DalUsuario
        ' With True only the titular address comes back, with False only the other, and without
        ' the flag both.
        Assert.Equal(endereco, dal.ObterEnderecosDeEmailPorUsuario(usuario.CodUsuario, True).Single().EnderecoEmail)
        Assert.Equal("outro@" & usuario.Login, dal.ObterEnderecosDeEmailPorUsuario(usuario.CodUsuario, False).Single().EnderecoEmail)
        Assert.Equal(2, dal.ObterEnderecosDeEmailPorUsuario(usuario.CodUsuario).Count)
        ' BuscarEmailsRegistradosPorUsuario returns both addresses whatever their active flag.
        Assert.Equal(2, dalEmails.BuscarEmailsRegistradosPorUsuario(usuario.CodUsuario).Count)
        ' After AlterarIndAtivo the titular address is expected to be active.
        Assert.True(dal.ObterUsuarioEmailPorCodUsuarioEmail(salvo.CodUsuarioEmail).indAtivo)
        Assert.Null(dalEmails.BuscarUsuarioPorEmail("ninguem@" & usuario.Login))
    End Sub

    <Fact>
    Sub GuardaUltimoEmailLido()
        Dim usuario = NovoUsuario()
        Dim dal As New DalUsuario
        ' The last read e-mail id is stored as text on the user's own row.
        dal.InserirUltIdEmailLido(usuario.CodUsuario, "42")
        NovaRequisicao()
        Assert.Equal("42", dal.BuscarPorIdentificador(usuario.CodUsuario).UltIdEmailLido)
        ' An unknown user code is expected to throw rather than be ignored.
        Assert.ThrowsAny(Of Exception)(Sub() dal.InserirUltIdEmailLido(-1, "42"))
    End Sub

End Class
