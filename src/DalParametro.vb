' Reads a Parametro by its code through the db member inherited from Generics. Unlike the lookups
' in DalEstado and DalEmailDestinatario, a failure is logged and then surfaces as a
' NotImplementedException rather than Nothing. A code that is not found still yields Nothing.
Imports log4net

Public Class DalParametro
    Inherits Generics

    ''' <summary>
    ''' Buscar detalhes de um Parametro
    ''' </summary>
    ''' <param name="pCodParametro">ID do Parametro</param>
    ''' <returns>Parametro encontrado</returns>
    Public Function ObterDetalhesParametro(ByVal pCodParametro As Integer) As VOL.EvimailContext.Parametro

        Try

            Return db.Parametros _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.Parametro) obj.CodParametro = pCodParametro)

        Catch ex As Exception
            objLog.Error("DalParametro(ObterDetalhesParametro): " & ex.Message)
            Throw New NotImplementedException
        End Try

    End Function

End Class
