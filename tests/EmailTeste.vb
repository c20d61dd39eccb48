Imports DAL
Imports VOL.EvimailContext

Public Class EmailTeste

    <Fact>
    Sub BuscaEContaEmailsEListaOsAtivosDoUsuario()
        Dim usuario = NovoUsuario()
        Dim dal As New DalEmail
        ' Counts are read before inserting so the asserts compare increases, since other tests add
        ' rows to the same tables.
        Dim emails = CInt(dal.ObterQuantidadeEmails()), anexos = CInt(dal.ObterQuantidadeEmailAnexos())
        Dim antigo = Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .Assunto = "Proposta", .indAtivo = True})
        Dim novo = Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .Assunto = "Contrato", .indAtivo = True})
        ' This inactive e-mail still adds to ObterQuantidadeEmails (emails + 3) but is not
        ' expected among the user's e-mails below.
        Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .indAtivo = False})
        Salvar(New EmailAnexo With {.CodEmail = novo.CodEmail, .NomeArquivo = "contrato.pdf"})
        NovaRequisicao()
        Assert.Equal("Contrato", dal.BuscarPorIdentificador(novo.CodEmail).Assunto)
        Assert.Null(dal.BuscarPorIdentificador(-1))
        Assert.Equal(emails + 3, CInt(dal.ObterQuantidadeEmails()))
        Assert.Equal(anexos + 1, CInt(dal.ObterQuantidadeEmailAnexos()))
        ' Only the two active e-mails come back, the later-saved one first.
        Assert.Equal({novo.CodEmail, antigo.CodEmail}, dal.ObterEmailsEnviadosPorUsuario(usuario.CodUsuario).Select(Function(e) e.CodEmail))
    End Sub

    <Fact>
    Sub BuscaAnexoPeloIdentificador()
        Dim email = Salvar(New Email With {.CodUsuario = NovoUsuario().CodUsuario, .indAtivo = True})
        Dim anexo = Salvar(New EmailAnexo With {.CodEmail = email.CodEmail, .NomeArquivo = "contrato.pdf"})
        NovaRequisicao()
        Assert.Equal("contrato.pdf", New DalEmailAnexo().BuscaPeloIdentificador(anexo.CodEmailAnexo).NomeArquivo)
        Assert.Null(New DalEmailAnexo().BuscaPeloIdentificador(-1))
    End Sub

    <Fact>
    Sub BuscaDestinatariosDoEmail()
        Dim usuario = NovoUsuario()
        Dim email = Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .indAtivo = True})
        ' Only Maria's row carries the user's code; João's has none, which
        ' VerificarExistenciaDestinatario below depends on.
        Dim maria = Salvar(New EmailDestinatario With {.CodEmail = email.CodEmail, .CodUsuario = usuario.CodUsuario, .NomeDestinatario = "Maria"})
        Salvar(New EmailDestinatario With {.CodEmail = email.CodEmail, .NomeDestinatario = "João"})
        NovaRequisicao()
        Dim dal As New DalEmailDestinatario
        Assert.Equal("Maria", dal.BuscarPorIdentificador(maria.CodEmailDestinat).NomeDestinatario)
        Assert.Null(dal.BuscarPorIdentificador(-1))
        ' The names are sorted here, so the order RetornarDestinatariosPorEmail returns is not
        ' checked.
        Assert.Equal({"João", "Maria"}, dal.RetornarDestinatariosPorEmail(email.CodEmail).OrderBy(Function(nome) nome))
        Dim lido = New DalEmail().BuscarPorIdentificador(email.CodEmail)
        ' The recipient row tied to the user is found from the user code and the e-mail; an
        ' unknown user or a missing e-mail gives Nothing.
        Assert.Equal(maria.CodEmailDestinat, dal.VerificarExistenciaDestinatario(usuario.CodUsuario, lido).CodEmailDestinat)
        Assert.Null(dal.VerificarExistenciaDestinatario(-1, lido))
        Assert.Null(dal.VerificarExistenciaDestinatario(usuario.CodUsuario, Nothing))
    End Sub

    <Fact>
    Sub BuscaEnvioSolicitacaoPeloCodigoEPeloTextoDoGuid()
        NovaRequisicao()
        Dim dal As New DalEnvioSolicitacao
        Dim envio As New EnvioSolicitacao With {.Identificador = Guid.NewGuid}
        dal.Incluir(envio)
        dal.SubmitChanges()
        NovaRequisicao()
        Assert.Equal(envio.Identificador, dal.BuscarPorIdentificador(envio.CodEnvioSolic).Identificador)
        ' The Guid is looked up by its text, as ToString gives it.
        Assert.Equal(envio.CodEnvioSolic, dal.ObterEnvioSolicitacaoPorGuid(envio.Identificador.ToString).CodEnvioSolic)
        Assert.Null(dal.ObterEnvioSolicitacaoPorGuid(Guid.NewGuid.ToString))
        Assert.Null(dal.BuscarPorIdentificador(-1))
    End Sub

End Class
