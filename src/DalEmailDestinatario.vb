' Looks up email recipients: one by its own code, the recipient names of an email by that email's
' code, and the recipient of an already loaded email that belongs to a given user. Each method
' logs any exception's message through the inherited objLog and returns Nothing instead of
' rethrowing.
Imports log4net

Public Class DalEmailDestinatario
    Inherits DalGenerics(Of VOL.EvimailContext.EmailDestinatario)

    ''' <summary>
    ''' Buscar Destinatario pelo Código do Email do Destinatario 
    ''' </summary>
    ''' <param name="pCodEmailDestinatario">Código do Email do Destinatário</param>
    ''' <returns>Destinatario encontrado</returns>
    Public Function BuscarPorIdentificador(ByVal pCodEmailDestinatario As Integer) As VOL.EvimailContext.EmailDestinatario

        Try

            ' FirstOrDefault yields Nothing when no recipient has this code, which is the same
            ' value returned after a logged failure.
            Return DalDB.getDb.EmailDestinatarios _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.EmailDestinatario) obj.CodEmailDestinat = pCodEmailDestinatario)

        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalEmailDestinatario): " & ex.Message)
        End Try

        Return Nothing

    End Function

    Public Function RetornarDestinatariosPorEmail(ByVal pCodEmail As Integer) As List(Of String)
        Try
            ' An email with no recipients gives an empty list rather than Nothing, so Nothing here
            ' means the query failed.
            Dim destinatarios As List(Of String) = (From destinatario As VOL.EvimailContext.EmailDestinatario In DalDB.getDb.EmailDestinatarios
                                                    Where destinatario.CodEmail = pCodEmail
                                                    Select destinatario.NomeDestinatario).ToList()
            Return destinatarios

        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalEmailDestinatario): " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function VerificarExistenciaDestinatario(codUsuario As Integer, oEmail As VOL.EvimailContext.Email) As VOL.EvimailContext.EmailDestinatario
        Dim destinatario As VOL.EvimailContext.EmailDestinatario = Nothing
        Try
            ' Recipients without a user code are skipped, and if several share the user code the
            ' first in collection order is returned.
            destinatario = oEmail.EmailDestinatarios.FirstOrDefault(Function(obj As VOL.EvimailContext.EmailDestinatario) obj.CodUsuario.HasValue AndAlso obj.CodUsuario.Value = codUsuario)
        Catch ex As Exception
            objLog.Error("VerificarExistenciaDestinatario (DalEmailDestinatario): " & ex.Message)
        End Try
        Return destinatario
    End Function

End Class
