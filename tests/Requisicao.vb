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
    ''' A user saved through the DAL in a request of its own, with a login no other test uses.
    ''' </summary>
    Function NovoUsuario(Optional senha As String = Nothing, Optional ativo As Boolean = True) As Usuario
        NovaRequisicao()
        Dim dal As New DAL.DalUsuario
        Dim usuario As New Usuario With {.Login = Guid.NewGuid.ToString, .Senha = senha, .indAtivo = ativo}
        dal.Incluir(usuario)
        dal.SubmitChanges()
        NovaRequisicao()
        Return usuario
    End Function

End Module
