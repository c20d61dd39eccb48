' Reads service records from DalDB.getDb.Servicos, either filtered by service type or looked up by
' service code, with one variant sorted by Quantidade. Each method logs a failure through objLog
' and returns Nothing instead of throwing.
Imports VOL.EvimailContext
Public Class DalServico : Inherits DalGenerics(Of Servico)
    Public Function BuscarPorTipo(ByVal pCodTipoServico As Integer) As List(Of Servico)
        Dim result As List(Of Servico)
        Try
            ' The query runs at ToList, so database errors surface here and reach the Catch.
            result = (From o In DalDB.getDb.Servicos Where o.CodTipoServico = pCodTipoServico).ToList()
        Catch exp As Exception
            objLog.Error("DalServico (BuscarPorTipo): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function

    Public Function BuscarPorCodServico(ByVal pCodServico As Integer) As Servico
        Dim result As Servico
        Try
            ' FirstOrDefault also gives Nothing when no code matches, the same value as the error
            ' path.
            result = (From o In DalDB.getDb.Servicos Where o.CodServico = pCodServico).FirstOrDefault
        Catch exp As Exception
            objLog.Error("DalServico (BuscarPorCodServico): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function

    Public Function RetornaPrecosPorTipoServico(ByVal pCodTipoServico As Integer) As List(Of Servico)
        Dim result As List(Of Servico)
        Try
            ' Sorted ascending by Quantidade, so quantities 100, 10 and 50 come back as 10, 50,
            ' 100.
            result = (From obj In DalDB.getDb.Servicos Where obj.CodTipoServico = pCodTipoServico Order By obj.Quantidade).ToList()
        Catch exp As Exception
            objLog.Error("DalServico (RetonaPrecosPorTipoServico): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function
End Class
