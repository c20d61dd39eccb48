' Queries e-mails and their attachments through the per-request data context: lookup by code,
' table counts returned as text, and a user's active e-mails newest first.
Imports VOL

Partial Public Class DalEmail
    Inherits DalGenerics(Of EvimailContext.Email)

    Public Function BuscarPorIdentificador(ByVal pCodEmail As Integer) As EvimailContext.Email
        Try
            ' FirstOrDefault gives Nothing when no code matches; query errors are logged and also
            ' yield Nothing.
            Return (From obj As EvimailContext.Email In DalDB.getDb.Emails _
                   Where obj.CodEmail = pCodEmail).FirstOrDefault
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalEmail): " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function ObterQuantidadeEmails() As String
        Return (From obj As EvimailContext.Email In DalDB.getDb.Emails).Count.ToString
    End Function

    Public Function ObterQuantidadeEmailAnexos() As String
        Return (From obj As EvimailContext.EmailAnexo In DalDB.getDb.EmailAnexos).Count.ToString
    End Function

    Public Function ObterEmailsEnviadosPorUsuario(ByVal codusuario As Integer) As List(Of EvimailContext.Email)
        Dim emails As List(Of EvimailContext.Email)
        ' Only rows with indAtivo set are kept, and descending CodEmail puts the highest code
        ' first, for example 12, 9, 4.
        emails = (From obj As EvimailContext.Email In DalDB.getDb.Emails _
                    Where obj.CodUsuario = codusuario AndAlso
                    obj.indAtivo = True _
                    Order By obj.CodEmail Descending).ToList
        Return emails
    End Function

End Class
