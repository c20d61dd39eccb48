Imports log4net
Imports VOL.EvimailContext
Imports System.Linq.Expressions
Imports System.Linq.Dynamic
Imports Marlin.Criptografia.Marlin
Imports Marlin.Seguranca

Partial Public Class DalUsuario
    Inherits DalGenerics(Of Usuario)

#Region " Buscar por Identificador "
    ''' <summary>
    ''' Busca um Usuario (Usuario) pela sua Chave Primária
    ''' </summary>
    ''' <param name="pCodUsuario"> ID do Usuario </param>
    ''' <returns>Um objeto Usuario preenchido ou Nothing</returns>      
    ''' <remarks>Criado em: 17/12/2009</remarks>
    Public Function BuscarPorIdentificador(ByVal pCodUsuario As Int32) As Usuario

        ' Any exception here, such as a failed connection, is logged by message only and the
        ' method then returns Nothing. A caller therefore cannot tell "no user with this code"
        ' apart from "the query failed"; both give Nothing. FirstOrDefault gives Nothing when no
        ' row matches.
        Try
            Return DalDB.getDb.Usuarios.FirstOrDefault(Function(obj) obj.CodUsuario = pCodUsuario)

        Catch ex As Exception

            objLog.Error("BuscarPorIdentificador (DalUsuario): " & ex.Message)

        End Try

        ' Reached only after an exception has been caught and logged, because both outcomes of the
        ' query return from inside the Try.
        Return Nothing

    End Function

    '''<summary>
    ''' Busca um Usuario pelo seu GUID
    ''' </summary>
    ''' <param name="pStrGuid"> GUid passado como parâmetro </param>
    ''' <remarks>Criado em 02/12/2010</remarks>        
    Public Function ObterUsuarioPorGuid(ByVal pStrGuid As String) As Usuario

        Try
            ' The confirmation GUID is compared through its string form, so pStrGuid must be
            ' written the same way that conversion writes it. A string in another format, for
            ' instance without hyphens or wrapped in braces, matches no row. A user with no
            ' ConfirmacaoCadastro record can never be found this way.
            Return DalDB.getDb.Usuarios.FirstOrDefault(Function(obj) obj.ConfirmacaoCadastro.Identificador.ToString = pStrGuid)

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorGuid (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterUsuarioPorEmailTitular(ByVal pEmail As String) As Usuario

        Try
            ' Only an address row flagged IndTitular counts. A user who owns this address only as
            ' a secondary e-mail is not found here and gets Nothing, while ObterUsuarioPorEmail
            ' below would return them. The user is reached through the matched row's Usuario
            ' navigation rather than by a second query.
            Dim objUsuarioEmail = DalDB.getDb.UsuarioEmails.FirstOrDefault(Function(obj) obj.EnderecoEmail = pEmail AndAlso obj.IndTitular)

            If objUsuarioEmail IsNot Nothing Then
                Return objUsuarioEmail.Usuario
            End If

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorEmailTitular (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterUsuarioPorEmail(ByVal pEmail As String) As Usuario

        Try
            ' Any address row matches, whatever its IndTitular flag. If the same address is on
            ' several rows, there is no ordering, so the row whose Usuario is returned is
            ' whichever the store yields first.
            Dim objUsuarioEmail = DalDB.getDb.UsuarioEmails.FirstOrDefault(Function(obj) obj.EnderecoEmail = pEmail)

            If objUsuarioEmail IsNot Nothing Then
                Return objUsuarioEmail.Usuario
            End If

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorEmail (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterUsuarioPorCPF(ByVal pCPF As String) As Usuario

        Try
            ' The CPF is matched as an exact string. The caller must pass it formatted exactly as
            ' stored, with or without punctuation, or no UsuarioPF row is found and Nothing is
            ' returned.
            Dim objUsuarioPF = DalDB.getDb.UsuarioPFs.FirstOrDefault(Function(obj) obj.CPF = pCPF)

            If objUsuarioPF IsNot Nothing Then
                Return objUsuarioPF.Usuario
            End If

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorCPF (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterUsuarioPorCNPJ(ByVal pCNPJ As String) As Usuario

        Try
            ' The CNPJ is matched exactly as a string on UsuarioPJ, the same way the CPF lookup
            ' works. The owning user is reached through the row's Usuario navigation.
            Dim objUsuarioPJ = DalDB.getDb.UsuarioPJs.FirstOrDefault(Function(obj) obj.CNPJ = pCNPJ)

            If objUsuarioPJ IsNot Nothing Then
                Return objUsuarioPJ.Usuario
            End If

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorCPF (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterUsuarioPorLogin(ByVal pLogin As String) As Usuario

        Try
            ' The login is an exact equality match. Unlike EfetuarLogin, this does not look at
            ' password, active flag or confirmation state.
            Return DalDB.getDb.Usuarios.FirstOrDefault(Function(obj) obj.Login = pLogin)

        Catch ex As Exception

            objLog.Error("ObterUsuarioPorLogin (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function EfetuarLogin(ByVal pLogin As String, ByVal pSenha As String) As Usuario

        Try
            ' The plain password is never compared directly. It is run through DESCrypt.Encrypt
            ' with both extra arguments as Nothing, and the result is compared with the stored
            ' Senha. This works only if Encrypt gives the same output for the same input on every
            ' call.
            Dim des As DESCrypt = New DESCrypt
            ' A user is returned only when all four conditions hold: same login, matching
            ' encrypted password, indAtivo true, and a DataConfirmacao set on the registration
            ' confirmation. A wrong password, an inactive account and an unconfirmed account all
            ' give the same Nothing.
            Dim objUsuario As Usuario = DalDB.getDb.Usuarios.FirstOrDefault(Function(obj) obj.Login = pLogin And obj.Senha = des.Encrypt(pSenha, Nothing, Nothing) And obj.indAtivo And obj.ConfirmacaoCadastro.DataConfirmacao IsNot Nothing)
            Return objUsuario
        Catch ex As Exception

            objLog.Error("EfetuarLogin (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Busca o Saldo Total de Créditos que um usuario possui
    ''' </summary>
    ''' <param name="pCodUsuario">Código do Usuário</param>
    ''' <returns>Objeto com um campo SaldoGeral</returns>
    ''' <remarks>Criado em 12/03/2013</remarks>
    Public Function SaldoPorUsuario(ByVal pCodUsuario As Int32) As procSaldoPorUsuarioResult

        ' The stored procedure procSaldoPorUsuario is called and only its first result row is
        ' kept, or Nothing if it returns no rows. There is no Try here, so database errors reach
        ' the caller instead of being logged.
        Dim objSaldo = (From obj In DalDB.getDb.procSaldoPorUsuario(pCodUsuario)).FirstOrDefault

        Return objSaldo

    End Function

    ''' <summary>
    ''' Busca o Email no banco de dados para o usuário informado.
    ''' </summary>
    ''' <param name="pCodUsuario">Codigo do Usuario.</param>
    ''' <param name="pEnviado">Envio.</param>
    ''' <param name="pRecebido">Recebido.</param>
    ''' <param name="pRemetente">Endereço de e-mail do Remetente.</param>
    ''' <param name="pDestinatario">Endereço de e-mail do Destinatário.</param>
    ''' <param name="pAssunto">Assunto do e-mail.</param>
    ''' <param name="pComAnexo">Com Anexo.</param>
    ''' <param name="pSemAnexo">Sem Anexo.</param>
    ''' <param name="pEntregue">Email Entregue.</param>
    ''' <param name="pDataInicial">Data Inicial dos e-mails.</param>
    ''' <param name="pDataFinal">Data Final dos e-mails.</param>
    ''' <param name="pPaginaAtual">Pagina Atual.</param>
    ''' <param name="pTamanhoPagina">Tamanho da Pagina.</param>
    ''' <param name="pRegistros">Total de Registros.</param>
    Public Function BuscarEmail(ByVal pCodUsuario As Integer, ByVal pEnviado As Boolean?, ByVal pRecebido As Boolean?, ByVal pRemetente As String, _
                                ByVal pDestinatario As String, ByVal pAssunto As String, _
                                ByVal pComAnexo As Boolean?, ByVal pSemAnexo As Boolean?, ByVal pEntregue As Boolean?, _
                                ByVal pConteudo As Boolean?, ByVal pAnexo As Boolean?, _
                                 ByVal pDataInicial As DateTime?, ByVal pDataFinal As DateTime?, ByVal pPaginaAtual As Integer, ByVal pTamanhoPagina As Integer, _
                                Optional ByRef pRegistros As Integer = 0) As List(Of procBuscarEmailResult)
        Try

            Dim objDC = DalDB.getDb
            ' pRegistros is passed by reference into the stored procedure call, so the total count
            ' the procedure reports can be written back to the caller's variable. Paging
            ' (pPaginaAtual, pTamanhoPagina) and all the filters are handled by the procedure; the
            ' query expression adds no filtering of its own.
            Dim objEmails = (From obj In objDC.procBuscarEmail(pCodUsuario, pEnviado, pRecebido, pRemetente, pDestinatario, pAssunto, pComAnexo, pSemAnexo, pEntregue, pConteudo, pAnexo, pDataInicial, pDataFinal, pPaginaAtual, pTamanhoPagina, pRegistros))

            ' ToList runs the query inside the Try, so errors raised while reading rows are also
            ' caught and logged.
            Return objEmails.ToList

        Catch ex As Exception

            objLog.Error("BuscarEmail (DalUsuario): " & ex.Message)

        End Try

        ' On failure the result is Nothing, not an empty list. Callers must test for Nothing
        ' before iterating.
        Return Nothing

    End Function

    ''' <summary>
    ''' Busca o Email no banco de dados para o usuário informado (Individual).
    ''' </summary>
    ''' <param name="pCodUsuario">Codigo do Usuario.</param>
    ''' <param name="pEnviado">Envio.</param>
    ''' <param name="pRecebido">Recebido.</param>
    ''' <param name="pRemetente">Endereço de e-mail do Remetente.</param>
    ''' <param name="pDestinatario">Endereço de e-mail do Destinatário.</param>
    ''' <param name="pAssunto">Assunto do e-mail.</param>
    ''' <param name="pComAnexo">Com Anexo.</param>
    ''' <param name="pSemAnexo">Sem Anexo.</param>
    ''' <param name="pEntregue">Email Entregue.</param>
    ''' <param name="pDataInicial">Data Inicial dos e-mails.</param>
    ''' <param name="pDataFinal">Data Final dos e-mails.</param>
    ''' <param name="pPaginaAtual">Pagina Atual.</param>
    ''' <param name="pTamanhoPagina">Tamanho da Pagina.</param>
    ''' <param name="pRegistros">Total de Registros.</param>
    Public Function BuscarEmailDestinatarioIndividual(ByVal pCodUsuario As Integer, _
                                                      ByVal pEnviado As Boolean?, _
                                                      ByVal pRecebido As Boolean?, _
                                                      ByVal pRemetente As String, _
                                                      ByVal pDestinatario As String, _
                                                      ByVal pAssunto As String, _
                                                      ByVal pComAnexo As Boolean?, _
                                                      ByVal pSemAnexo As Boolean?, _
                                                      ByVal pEntregue As Boolean?, _
                                                      ByVal pPendente As Boolean?, _
                                                      ByVal pConteudo As Boolean?, _
                                                      ByVal pAnexo As Boolean?, _
                                                      ByVal pDataInicial As Date?, _
                                                      ByVal pDataFinal As Date?, _
                                                      ByVal pPaginaAtual As Integer, _
                                                      ByVal pTamanhoPagina As Integer, _
                                                      Optional ByRef pRegistros As Integer = 0) As List(Of procBuscarEmailDestinatarioIndividualResult)
        Try

            Dim objDC = DalDB.getDb
            ' The parameters are the same as in BuscarEmail plus pPendente, passed to a separate
            ' procedure in the same positional order. Reordering these arguments would silently
            ' bind values to the wrong procedure parameters.
            Dim objEmails = (From obj In objDC.procBuscarEmailDestinatarioIndividual(pCodUsuario, _
                                                                                     pEnviado, _
                                                                                     pRecebido, _
                                                                                     pRemetente, _
                                                                                     pDestinatario, _
                                                                                     pAssunto, _
                                                                                     pComAnexo, _
                                                                                     pSemAnexo, _
                                                                                     pEntregue, _
                                                                                     pPendente, _
                                                                                     pConteudo, _
                                                                                     pAnexo, _
                                                                                     pDataInicial, _
                                                                                     pDataFinal, _
                                                                                     pPaginaAtual, _
                                                                                     pTamanhoPagina, _
                                                                                     pRegistros))

            Return objEmails.ToList

        Catch ex As Exception

            objLog.Error("BuscarEmailDestinatarioIndividual (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    '''Busca o Pedido Atual do Usuario.
    ''' </summary>
    ''' <param name="pCodUsuario">Código do Usuário</param>
    Public Function ObterPedidoAtual(ByVal pCodUsuario As Int32) As Pedido

        Try

            Dim objDalPedido As New DalPedido
            ' The orders are sorted by CodPedido descending, so the newest qualifying order is
            ' picked. For example, if orders 7 and 12 both qualify, 12 is returned. An order
            ' qualifies only when the first of its PedidoItens is IndAtivo; the state of its other
            ' items is not checked.
            Dim objPedido As Pedido = (From obj In DalDB.getDb.Pedidos _
                        Order By obj.CodPedido Descending _
                        Where obj.CodUsuario = pCodUsuario And obj.PedidoItens IsNot Nothing And obj.PedidoItens.First().IndAtivo = True).FirstOrDefault

            If objPedido Is Nothing Then Return Nothing

            ' Only the key of the matched order is used. The order is loaded again through
            ' DalPedido.BuscarPorIdentificador, so the caller receives whatever that method
            ' returns for the key, including Nothing.
            Return objDalPedido.BuscarPorIdentificador(objPedido.CodPedido)

        Catch ex As Exception

            objLog.Error("ObterPedidoAtual (DalUsuario): " & ex.Message)

        End Try

        Return Nothing

    End Function

    Public Function ObterPedidosPosterioresPagos(ByVal pCodPedido As Integer, ByVal pCodUsuario As Integer) As List(Of Pedido)

        Try
            ' This returns the user's orders with CodPedido strictly greater than pCodPedido and
            ' CodSituacaoPedido equal to 2, sorted ascending. For example, with pCodPedido 10 and
            ' qualifying orders 8, 11 and 15, the result is 11 then 15; the given order itself is
            ' never included.
            Return DalDB.getDb.Pedidos.Where( _
                   Function(obj) obj.CodPedido > pCodPedido AndAlso obj.CodUsuario = pCodUsuario AndAlso obj.CodSituacaoPedido = 2) _
                   .OrderBy(Function(obj) obj.CodPedido).ToList()
        Catch ex As Exception
            objLog.Error("ObterPedidosPosteriores (DalUsuario): " & ex.Message)
        End Try
        ' Unlike most lookups in this class, a failure here yields an empty list rather than
        ' Nothing.
        Return New List(Of Pedido)
    End Function

    Public Function ObterTodosEmailsEnviados(ByVal codusuario As Integer) As List(Of Email)

        ' The variable starts as an empty list, so an exception in DalEmail leaves the caller with
        ' an empty list. Whatever DalEmail returns on success is passed back unchanged.
        Dim objEmails As New List(Of Email)

        Try
            objEmails = New DalEmail().ObterEmailsEnviadosPorUsuario(codusuario)
        Catch ex As Exception
            objLog.Error("ObterTodosEmailsEnviados (DalUsuario): " & ex.Message)
        End Try

        Return objEmails

    End Function

    Public Function ObterEmailsEnviadosPedidoAtual(ByVal pCodPedido As Integer) As List(Of Email)

        Try
            Dim objDalPedido As New DalPedido
            Dim lstEmails As New List(Of Email)

            ' If no order has this key, control skips to the final empty-list return.
            Dim objPedidoAtual = objDalPedido.BuscarPorIdentificador(pCodPedido)

            If objPedidoAtual IsNot Nothing Then

                ' The two flags record whether the order has at least one active item whose
                ' service type code is 1, and at least one whose code is 2. Inactive items are
                ' ignored for both.
                Dim indContemPeriodo As Boolean = objPedidoAtual.PedidoItens.FirstOrDefault(Function(obj) obj.Servico.CodTipoServico = 1 And obj.IndAtivo) IsNot Nothing
                Dim indContemCredito As Boolean = objPedidoAtual.PedidoItens.FirstOrDefault(Function(obj) obj.Servico.CodTipoServico = 2 And obj.IndAtivo) IsNot Nothing

                ' The type-1 check decides the path: if the order has any active type-1 item, the
                ' period helper is used, whether or not a type-2 item is also present. Every other
                ' case goes to the credit helper. This includes an order with no active items of
                ' either type, where the credit helper finds nothing and adds an empty list.
                If indContemPeriodo AndAlso indContemCredito Then

                    lstEmails.AddRange(ObterEmailsPedidoItemPeriodo(objPedidoAtual))

                ElseIf indContemPeriodo Then

                    lstEmails.AddRange(ObterEmailsPedidoItemPeriodo(objPedidoAtual))

                Else

                    lstEmails.AddRange(ObterEmailsPedidoItemCredito(objPedidoAtual))

                End If

                ' The list is returned inside the If, so a found order always gives a list,
                ' possibly empty.
                Return lstEmails

            End If

        Catch ex As Exception
            objLog.Error("ObterEmailsEnviadosPedidoAtual (DalUsuario): " & ex.Message)
        End Try

        ' Reached when the order does not exist or an exception was logged. The result is always
        ' an empty list here, never Nothing.
        Return New List(Of Email)

    End Function

    ''' <summary>
    ''' Obtem a lista de endereços de e-mail ativos ou não para o usuário
    ''' </summary>
    ''' <param name="pCodUsuario">Código identificador do usuário para o qual será efetuada a pesquisa</param>
    ''' <remarks>
    ''' Criado em: 04/03/2011
    ''' </remarks>
    ''' <returns>Lista de endereços de e-mail</returns>
    Public Function ObterEnderecosDeEmailPorUsuario(ByVal pCodUsuario As Integer) As List(Of UsuarioEmail)
        Dim objDc = DalDB.getDb
        ' Returns the user's addresses both active and inactive. There is no Try, so database
        ' errors propagate to the caller.
        Return objDc.UsuarioEmails.Where(Function(obj) obj.CodUsuario = pCodUsuario).ToList
    End Function

    ''' <summary>
    ''' Obtem a lista de endereços de e-mail ativos ou não para o usuário
    ''' </summary>
    ''' <param name="pCodUsuario">Código identificador do usuário para o qual será efetuada a pesquisa</param>
    ''' <param name="pIndAtivo">Flag Ativo/Inativo</param>
    ''' <remarks>
    ''' Criado em: 04/03/2011
    ''' </remarks>
    ''' <returns>Lista de endereços de e-mail</returns>
    Public Function ObterEnderecosDeEmailPorUsuario(ByVal pCodUsuario As Integer, ByVal pIndAtivo As Boolean) As List(Of UsuarioEmail)
        Dim objDc = DalDB.getDb
        ' Keeps only addresses whose indAtivo equals pIndAtivo. Passing False therefore returns
        ' the inactive addresses only, not all of them.
        Return objDc.UsuarioEmails.Where(Function(obj) obj.CodUsuario = pCodUsuario And obj.indAtivo = pIndAtivo).ToList
    End Function

    Public Function ObterUsuarioEmailPorCodUsuarioEmail(ByVal pCodUsuarioEmail As Integer) As UsuarioEmail
        Dim objDc = DalDB.getDb
        ' This gives Nothing when no address has this key. With no Try, errors reach the caller.
        Return objDc.UsuarioEmails.Where(Function(obj) obj.CodUsuarioEmail = pCodUsuarioEmail).FirstOrDefault
    End Function

    Private Function ObterEmailsPedidoItemCredito(ByVal pPedido As Pedido) As List(Of Email)
        ' From the active items of service type 2, the one with the lowest CodPedidoItem is
        ' chosen. Its Emails are returned, or an empty list when the order has no such item.
        Dim objPedidoIten = pPedido.PedidoItens.Where(Function(obj) obj.Servico.CodTipoServico = 2 And obj.IndAtivo).OrderBy(Function(obj) obj.CodPedidoItem).FirstOrDefault
        If objPedidoIten IsNot Nothing Then
            Return objPedidoIten.Emails.ToList
        End If
        Return New List(Of Email)
    End Function

    Private Function ObterEmailsPedidoItemPeriodo(ByVal pPedido As Pedido) As List(Of Email)
        ' Unlike the credit helper, no Where filter is applied here. The item is chosen from all
        ' of the order's items by this ordering key, and its Emails are returned, or an empty list
        ' when the order has no items.
        Dim objPedidoIten = pPedido.PedidoItens.OrderBy(Function(obj) obj.CodPedidoItem And obj.IndAtivo).FirstOrDefault
        If objPedidoIten IsNot Nothing Then
            Return objPedidoIten.Emails.ToList
        End If
        Return New List(Of Email)
    End Function

#Region " Inserir "

    Public Sub InserirUltIdEmailLido(ByVal codUsuario As Integer, ByVal ultidEmailLido As String)

        Try

            ' Single throws if no user has this code. The exception is then logged and rethrown,
            ' unlike the lookups above, which return Nothing.
            Dim obj As Usuario = (From usu As Usuario In DalDB.getDb.Usuarios
                                 Where usu.CodUsuario = codUsuario
                                 Select usu).Single()
            obj.UltIdEmailLido = ultidEmailLido

            ' SubmitChanges writes only the changes tracked by the context it is called on. This
            ' step relies on getDb returning the same context that loaded obj; otherwise the new
            ' UltIdEmailLido is not saved.
            DalDB.getDb.SubmitChanges()

        Catch ex As Exception

            objLog.Error("InserirUltIdEmailLido (DalUsuario): " & ex.Message)
            ' Rethrowing keeps the original stack trace. Callers must handle the failure
            ' themselves, because this method neither returns a status nor swallows errors.
            Throw

        End Try

    End Sub

#End Region

End Class
