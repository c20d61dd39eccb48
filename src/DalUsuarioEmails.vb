' Reads and writes user email rows through the getDb context and objLog logger inherited from
' DalGenerics. The lookups log any exception and return Nothing, while the two write methods log
' and rethrow. Each write calls SubmitChanges itself, so changes are saved at once.
Imports VOL.EvimailContext

Public Class DalUsuarioEmails
    Inherits DalGenerics(Of UsuarioEmail)

    Public Function BuscarEmailsRegistradosPorUsuario(codUsuario As Integer) As List(Of UsuarioEmail)

        Try

            ' Gives an empty list when the user has no emails, but Nothing after a logged error,
            ' so callers must check for both.
            Return (From obj As UsuarioEmail In getDb.UsuarioEmails
                    Where obj.CodUsuario = codUsuario).ToList
        Catch ex As Exception
            objLog.Error("BuscarEmailsRegistradosPorUsuario (DalUsuarioEmails): " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function BuscarUsuarioPorEmail(ByVal email As String) As UsuarioEmail

        Try

            ' FirstOrDefault returns Nothing when no address matches, the same value returned on
            ' error.
            Return (From obj As UsuarioEmail In getDb.UsuarioEmails
                    Where obj.EnderecoEmail = email).FirstOrDefault
        Catch ex As Exception
            objLog.Error("BuscarUsuarioPorEmail (DalUsuarioEmails): " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Sub AlterarIndAtivo(pCodUsuarioEmail As Long)

        Try

            Dim obj As UsuarioEmail = (From objAux As UsuarioEmail In getDb.UsuarioEmails
                    Where objAux.CodUsuarioEmail = pCodUsuarioEmail).FirstOrDefault
            ' An unknown id leaves obj Nothing; that error is logged and thrown.
            obj.indAtivo = True
            ' Always sets the flag to True, even when it is already True.
            getDb.SubmitChanges()
        Catch ex As Exception
            objLog.Error("AlterarIndAtivo (DalUsuarioEmails): " & ex.Message)
            ' A bare Throw keeps the original stack trace.
            Throw
        End Try
    End Sub

    Public Sub InserirEmail(objUsuarioEmail As UsuarioEmail)

        Try
            ' Failures are logged and thrown to the caller.
            getDb.UsuarioEmails.InsertOnSubmit(objUsuarioEmail)
            getDb.SubmitChanges()
        Catch ex As Exception
            objLog.Error("InserirEmail (DalUsuarioEmails): " & ex.Message)
            Throw
        End Try
    End Sub
End Class
