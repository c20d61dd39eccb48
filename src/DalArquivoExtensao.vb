' Looks up an extension's text by its code through the per-request data context.
Imports VOL

Partial Public Class DalArquivoExtensao
    Inherits DalGenerics(Of EvimailContext.ArquivoExtensao)

    Public Function RetornaExtensao(ByVal codExtensao As Integer) As String
        Try
            ' Single throws on zero or multiple matches, so either case is logged and yields
            ' Nothing.
            Return (From extensao In DalDB.getDb.ArquivoExtensaos _
                   Where extensao.CodExtensaoArquivo = codExtensao _
                   Select extensao.ExtensaoArquivo).Single
        Catch ex As Exception
            objLog.Error("RetornaExtensao (DalArquivoExtensao): " & ex.Message)
        End Try
        Return Nothing
    End Function

End Class
