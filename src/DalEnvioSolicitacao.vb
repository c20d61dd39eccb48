' Finds an EnvioSolicitacao row in the table from DalDB.getDb, either by its integer code or by
' the text form of its Identificador. Both lookups return Nothing when no row matches and also
' after any exception, whose message is logged first.
Imports log4net

Public Class DalEnvioSolicitacao
    Inherits DalGenerics(Of VOL.EvimailContext.EnvioSolicitacao)

    ''' <summary>
    ''' Buscar Envio de solicitação pelo seu ID (Chave primária)
    ''' </summary>
    ''' <param name="pCodEnvioSolicitacao">ID do envio de solicitação</param>
    ''' <returns>Envio de solicitação encontrado</returns>
    Public Function BuscarPorIdentificador(ByVal pCodEnvioSolicitacao As Integer) As VOL.EvimailContext.EnvioSolicitacao

        Try

            Return DalDB.getDb.EnvioSolicitacaos _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.EnvioSolicitacao) obj.CodEnvioSolic = pCodEnvioSolicitacao)
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalEnvioSolicitacao): " & ex.Message)
        End Try

        Return Nothing

    End Function

    Public Function ObterEnvioSolicitacaoPorGuid(ByVal pStrGuid As String) As VOL.EvimailContext.EnvioSolicitacao
        Try

            ' A row matches only when Identificador.ToString() equals pStrGuid exactly, so the
            ' caller must pass the same text form, including letter case.
            Return DalDB.getDb.EnvioSolicitacaos _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.EnvioSolicitacao) obj.Identificador.ToString() = pStrGuid)
        Catch ex As Exception
            objLog.Error("ObterEnvioSolicitacaoPorGuid (DalEnvioSolicitacao): " & ex.Message)
        End Try

        Return Nothing
    End Function

End Class
