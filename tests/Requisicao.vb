Imports System.Web
Imports VOL.EvimailContext

' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part: each call starts a new web request, and with it a new DataContext in DalDB.
''' </summary>
Module Requisicao

    Sub NovaRequisicao()
        log4net.Config.XmlConfigurator.Configure()
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
    End Sub

    ''' <summary>
    ''' Saves the row at once through Generics, which has a context of its own.
    ''' </summary>
    Function Salvar(Of T As Class)(entidade As T) As T
        Call New DAL.Generics().Incluir(entidade)
        Return entidade
    End Function

    ''' <summary>
    ''' A user with a login that no other test uses, then a new request.
    ''' </summary>
    Function NovoUsuario(Optional senha As String = Nothing, Optional ativo As Boolean = True) As Usuario
        Dim usuario = Salvar(New Usuario With {.Login = Guid.NewGuid.ToString, .Senha = senha, .indAtivo = ativo})
        NovaRequisicao()
        Return usuario
    End Function

    ''' <summary>
    ''' An order of the user with one active item for each service, in that order.
    ''' </summary>
    Function NovoPedido(codUsuario As Integer, situacao As Integer, ParamArray servicos As Servico()) As List(Of PedidoIten)
        Dim pedido = Salvar(New Pedido With {.CodUsuario = codUsuario, .CodSituacaoPedido = situacao, .DataInclusao = Date.Now})
        Return servicos.Select(Function(s) Salvar(New PedidoIten With {.CodPedido = pedido.CodPedido, .CodServico = s.CodServico, .IndAtivo = True})).ToList
    End Function

End Module
