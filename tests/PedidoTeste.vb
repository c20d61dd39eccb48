Imports DAL
Imports VOL.EvimailContext

Public Class PedidoTeste

    <Fact>
    Sub PedidosContamSoComOPrimeiroItemAtivoEPagosSoNaSituacaoDois()
        Dim usuario = NovoUsuario()
        Dim servico = Salvar(New Servico With {.CodTipoServico = 2, .Quantidade = 100, .Preco = 10D})
        ' NovoPedido with one service gives one item, so (0) is that order's only item; situation
        ' 2 is the paid one per the test name.
        Dim pago = NovoPedido(usuario.CodUsuario, 2, servico)(0)
        Dim aberto = NovoPedido(usuario.CodUsuario, 1, servico)(0)
        Dim ultimo = NovoPedido(usuario.CodUsuario, 2, servico)(0)
        NovaRequisicao()
        Dim dalPedido As New DalPedido, dalUsuario As New DalUsuario, dalItem As New dalPedidoItem
        ' The last order wins here even though the open order aberto was created after pago.
        Assert.Equal(ultimo.CodPedido, dalUsuario.ObterPedidoAtual(usuario.CodUsuario).CodPedido)
        Assert.Equal(ultimo.CodPedido, dalPedido.ObterUltimoPedido(usuario.CodUsuario).CodPedido)
        ' Paid orders come newest first and leave out aberto, whose situation is 1.
        Assert.Equal({ultimo.CodPedido, pago.CodPedido}, dalPedido.ObterTodosPedidosPagos(usuario.CodUsuario).Select(Function(p) p.CodPedido))
        ' Only paid orders created after pago are returned, so ultimo alone.
        Assert.Equal({ultimo.CodPedido}, dalUsuario.ObterPedidosPosterioresPagos(pago.CodPedido, usuario.CodUsuario).Select(Function(p) p.CodPedido))
        Assert.Contains(dalPedido.BuscarTodos(), Function(p) p.CodPedido = pago.CodPedido)

        ' AlterarIndAtivo takes the order code, not the item code, and with False turns off the
        ' order's item.
        dalItem.AlterarIndAtivo(ultimo.CodPedido, False)
        NovaRequisicao()
        Assert.False(dalItem.BuscarPorIdentificador(ultimo.CodPedidoItem).IndAtivo)
        ' With its item inactive the order is no longer found through DalPedido, but
        ' DalPedidoManutencao still finds it below.
        Assert.Null(dalPedido.BuscarPorIdentificador(ultimo.CodPedido))
        ' The newest order with an active item is now aberto, so it becomes the current order even
        ' though its situation is 1.
        Assert.Equal(aberto.CodPedido, dalUsuario.ObterPedidoAtual(usuario.CodUsuario).CodPedido)
        Assert.Equal(ultimo.CodPedido, New DalPedidoManutencao().BuscarPorIdentificador(ultimo.CodPedido).CodPedido)

        ' Without the flag the item is turned on again, and the order is found once more.
        dalItem.AlterarIndAtivo(ultimo.CodPedido)
        NovaRequisicao()
        Assert.Equal(ultimo.CodPedido, dalPedido.BuscarPorIdentificador(ultimo.CodPedido).CodPedido)
        Assert.Null(dalPedido.BuscarPorIdentificador(-1))
        Assert.Null(dalItem.BuscarPorIdentificador(-1))
        ' An unknown order code is expected to throw rather than do nothing.
        Assert.ThrowsAny(Of Exception)(Sub() dalItem.AlterarIndAtivo(-1))
    End Sub

    <Fact>
    Sub SaldoSomaCreditosAtivosDePedidosPagosMenosEmailsEnviados()
        Dim usuario = NovoUsuario()
        Dim credito = Salvar(New Servico With {.CodTipoServico = 2, .Quantidade = 100, .Preco = 10D})
        Dim periodo = Salvar(New Servico With {.CodTipoServico = 1, .Quantidade = 30, .Preco = 20D})
        ' The order has two items; only the credit service of type 2 adds to the balance, the
        ' period service of type 1 does not.
        Dim item = NovoPedido(usuario.CodUsuario, 2, credito, periodo)(0)
        ' An inactive second credit item in the same paid order, which must not add another 100.
        Salvar(New PedidoIten With {.CodPedido = item.CodPedido, .CodServico = credito.CodServico, .IndAtivo = False})
        ' An open order of situation 1, whose credit must not count either.
        NovoPedido(usuario.CodUsuario, 1, credito)
        Salvar(New Email With {.CodUsuario = usuario.CodUsuario, .CodPedidoItem = item.CodPedidoItem, .indAtivo = True})
        NovaRequisicao()
        ' Worked: 100 from the one active credit item of the paid order, minus 1 for the one
        ' e-mail sent, gives 99.
        Assert.Equal(99, New DalUsuario().SaldoPorUsuario(usuario.CodUsuario).SaldoGeral)
    End Sub

    <Fact>
    Sub UsuarioDaManutencaoVerificaAlteraEPerdeSuasPermissoes()
        ' Both values are unique Guid texts, the second matching no user.
        Dim email = Guid.NewGuid.ToString & "@evimail.com.br", ninguem = Guid.NewGuid.ToString
        Dim usuario = Salvar(New UsuarioManutencao With {.EmailUsuario = email, .Senha = "antiga"})
        Dim cod = usuario.CodUsuarioManutencao
        Dim relatorios = Salvar(New Manutencao With {.NomeManutencao = "Relatórios"}).CodManutencao
        Dim usuarios = Salvar(New Manutencao With {.NomeManutencao = "Usuários"}).CodManutencao
        Dim servicos = Salvar(New Manutencao With {.NomeManutencao = "Serviços"}).CodManutencao
        Salvar(New Permissao With {.CodUsuarioManutencao = cod, .CodManutencao = usuarios})
        Salvar(New Permissao With {.CodUsuarioManutencao = cod, .CodManutencao = relatorios})
        Dim dal As New DalUsuarioManutencao
        ' With the e-mail alone the check gives False, and True once the user's own code is
        ' passed.
        Assert.False(dal.VerificarLogin(email))
        Assert.True(dal.VerificarLogin(email, cod))
        Assert.False(dal.VerificarEmail(email))
        Assert.True(dal.VerificarEmail(email, cod))
        Assert.Equal(email, dal.ObterDetalhesUsuario(cod).EmailUsuario)
        ' Permissions were saved usuarios first, yet relatorios comes first, matching the order
        ' the Manutencao rows were created.
        Assert.Equal({relatorios, usuarios}, dal.ObterDetalhesUsuario(email).Permissaos.Select(Function(p) p.CodManutencao))
        Assert.True(dal.AlterarSenha(email, "nova"))
        ' A new instance reads the password back, so the change must have been saved by
        ' AlterarSenha itself.
        Assert.Equal("nova", New DalUsuarioManutencao().ObterDadosPorEmail(email).Senha)
        Assert.False(dal.AlterarSenha(ninguem, "nova"))
        Assert.Null(dal.ObterDadosPorEmail(ninguem))
        Assert.Null(dal.ObterDetalhesUsuario(ninguem))

        Dim recursos As New dalRecurso
        Assert.Equal({relatorios, usuarios}, recursos.ListarRecursos(email).Select(Function(m) m.CodManutencao))
        ' Only maintenance areas the user has no permission for are expected here: servicos yes,
        ' usuarios no.
        Dim disponiveis = recursos.ListarRecursosDisponiveis(cod).Select(Function(m) m.CodManutencao)
        Assert.Contains(servicos, disponiveis)
        Assert.DoesNotContain(usuarios, disponiveis)
        ' All the user's permissions are removed, so the listing below is empty.
        dal.ExcluirPermissoes(cod)
        Assert.Empty(recursos.ListarRecursos(email))
    End Sub

End Class
