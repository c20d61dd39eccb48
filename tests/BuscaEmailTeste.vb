Imports DAL
Imports VOL.EvimailContext

''' <summary>
''' Each test gets a new user with three e-mails: one sent with an attachment and delivered (janeiro),
''' one received and pending (fevereiro), one sent to a delivered and a pending recipient (março).
''' The constructor may run on another thread than the test, so each test starts its own request.
''' </summary>
Public Class BuscaEmailTeste

    ''' <summary>
    ''' VB runs field initializers before the constructor body, so this user already exists when Sub
    ''' New builds the e-mails around it, and NovoUsuario leaves a new request current.
    ''' </summary>
    Private ReadOnly _usuario As Integer = NovoUsuario().CodUsuario
    ''' <summary>
    ''' Codes of the three e-mails, kept so the tests can compare result order; by send date, newest
    ''' first, the order is março, fevereiro, janeiro.
    ''' </summary>
    Private ReadOnly _janeiro, _fevereiro, _marco As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so these rows are inserted again for every test
    ''' and no test sees another test's e-mails under _usuario.
    ''' </summary>
    Sub New()
        ' A second user sends fevereiro, so _usuario is tied to it only through a recipient row,
        ' which is what makes it a received e-mail in the searches.
        Dim outro = NovoUsuario().CodUsuario
        ' The word prazo is only in the content, not in the subject, which the subject searches
        ' with and without conteudo rely on.
        _janeiro = NovoEmail(_usuario, "eu@evimail.com.br", "Contrato", "Segue o prazo", #1/10/2026#)
        ' The attachment name holds proposta, which the search with the anexo flag must find.
        Salvar(New EmailAnexo With {.CodEmail = _janeiro, .NomeArquivo = "proposta.pdf"})
        Salvar(New EmailDestinatario With {.CodEmail = _janeiro, .NomeDestinatario = "Maria", .IndEntregue = True})
        _fevereiro = NovoEmail(outro, "cliente@empresa.com.br", "Fatura", Nothing, #2/10/2026#)
        ' IndEntregue is not set on this row, and the tests expect Ana among the pending
        ' recipients.
        Salvar(New EmailDestinatario With {.CodEmail = _fevereiro, .CodUsuario = _usuario, .NomeDestinatario = "Ana"})
        _marco = NovoEmail(_usuario, "eu@evimail.com.br", "Aviso", Nothing, #3/10/2026#)
        Salvar(New EmailDestinatario With {.CodEmail = _marco, .NomeDestinatario = "João", .IndEntregue = True})
        ' março has two recipients, one delivered and one pending, so the per-recipient searches
        ' count it twice: 1 + 1 + 2 = 4 rows in all.
        Salvar(New EmailDestinatario With {.CodEmail = _marco, .NomeDestinatario = "Pedro"})
    End Sub

    Private Function NovoEmail(usuario As Integer, remetente As String, assunto As String, conteudo As String, envio As Date) As Integer
        Return Salvar(New Email With {.CodUsuario = usuario, .Remetente = remetente, .Assunto = assunto, .Conteudo = conteudo,
                                      .DataEnvio = envio, .indAtivo = True}).CodEmail
    End Function

    ''' <summary>
    ''' Passes the filters by name and fixes page 1 of size 10, enough for all three e-mails,
    ''' returning only their codes in result order.
    ''' </summary>
    Private Function Buscar(Optional enviado As Boolean? = Nothing, Optional recebido As Boolean? = Nothing, Optional remetente As String = Nothing,
                            Optional destinatario As String = Nothing, Optional assunto As String = Nothing, Optional comAnexo As Boolean? = Nothing,
                            Optional semAnexo As Boolean? = Nothing, Optional entregue As Boolean? = Nothing, Optional conteudo As Boolean? = Nothing,
                            Optional anexo As Boolean? = Nothing, Optional inicio As Date? = Nothing, Optional fim As Date? = Nothing) As Integer()
        ' Starts a request on the test's own thread before querying, since the constructor's
        ' request may belong to another thread.
        NovaRequisicao()
        Return New DalUsuario().BuscarEmail(_usuario, enviado, recebido, remetente, destinatario, assunto, comAnexo, semAnexo, entregue,
                                            conteudo, anexo, inicio, fim, 1, 10).Select(Function(r) r.CodEmail).ToArray
    End Function

    <Fact>
    Sub BuscaEmailsEnviadosERecebidosPorPagina()
        NovaRequisicao()
        Dim registros As Integer
        ' Page 2 of size 2 over three matches holds only the third e-mail; newest first that is
        ' janeiro, subject Contrato, while registros receives the total of 3.
        Dim pagina = New DalUsuario().BuscarEmail(_usuario, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                  Nothing, Nothing, Nothing, Nothing, 2, 2, registros)
        Assert.Equal(3, registros)
        Assert.Equal("Contrato", pagina.Single().Assunto)
        Assert.Equal({_marco, _fevereiro, _janeiro}, Buscar())
    End Sub

    <Fact>
    Sub FiltraEmailsPorOrigemTextoAnexoEntregaEData()
        ' Only março and janeiro were sent by _usuario; fevereiro reached it as a recipient.
        Assert.Equal({_marco, _janeiro}, Buscar(enviado:=True))
        Assert.Equal({_fevereiro}, Buscar(recebido:=True))
        ' Upper-case CLIENTE matches the lower-case sender, so the test expects the sender match
        ' to ignore case.
        Assert.Equal({_fevereiro}, Buscar(remetente:="CLIENTE"))
        Assert.Equal({_marco}, Buscar(destinatario:="joão"))
        ' A subject search alone misses janeiro; adding conteudo extends it to the body, and
        ' adding anexo extends it to attachment names.
        Assert.Empty(Buscar(assunto:="prazo"))
        Assert.Equal({_janeiro}, Buscar(assunto:="prazo", conteudo:=True))
        Assert.Equal({_janeiro}, Buscar(assunto:="proposta", anexo:=True))
        Assert.Equal({_janeiro}, Buscar(comAnexo:=True))
        Assert.Equal({_marco, _fevereiro}, Buscar(semAnexo:=True))
        ' março is left out although João was delivered, because Pedro is still pending;
        ' fevereiro's only recipient is pending too.
        Assert.Equal({_janeiro}, Buscar(entregue:=True))
        ' fevereiro was sent exactly on the end date, so the range is expected to include its end.
        Assert.Equal({_fevereiro}, Buscar(inicio:=#2/1/2026#, fim:=#2/10/2026#))
    End Sub

    <Fact>
    Sub BuscaUmaLinhaPorDestinatarioEntreguesOuPendentes()
        NovaRequisicao()
        Dim dal As New DalUsuario, registros As Integer
        ' Four rows in all, one per recipient; page 2 of size 3 holds just the fourth, which the
        ' test expects to be Maria of janeiro, the oldest e-mail.
        Dim pagina = dal.BuscarEmailDestinatarioIndividual(_usuario, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                           Nothing, Nothing, Nothing, Nothing, Nothing, 2, 3, registros)
        Assert.Equal(4, registros)
        Assert.Equal("Maria", pagina.Single().NomeDestinatario)
        ' The True in this position asks for pending rows only; they come newest e-mail first,
        ' Pedro of março then Ana of fevereiro.
        Dim pendentes = dal.BuscarEmailDestinatarioIndividual(_usuario, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                              True, Nothing, Nothing, Nothing, Nothing, 1, 10)
        Assert.Equal({"Pedro", "Ana"}, pendentes.Select(Function(r) r.NomeDestinatario))
        Assert.All(pendentes, Sub(r) Assert.False(r.IndEntregue))
        ' One position earlier, True asks for delivered rows: João of março, then Maria of
        ' janeiro.
        Dim entregues = dal.BuscarEmailDestinatarioIndividual(_usuario, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True,
                                                              Nothing, Nothing, Nothing, Nothing, Nothing, 1, 10)
        Assert.Equal({"João", "Maria"}, entregues.Select(Function(r) r.NomeDestinatario))
    End Sub

End Class
