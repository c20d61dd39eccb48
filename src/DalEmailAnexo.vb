Imports VOL
Partial Public Class DalEmailAnexo
    Inherits DalGenerics(Of EvimailContext.EmailAnexo)


    Public Function BuscaPeloIdentificador(ByVal codEmailAnexo As Integer) As EvimailContext.EmailAnexo
        Try
            ' Nothing when no attachment matches or the query fails; the failure is logged.
            Return (From obj As EvimailContext.EmailAnexo In DalDB.getDb.EmailAnexos _
                   Where obj.CodEmailAnexo = codEmailAnexo).FirstOrDefault
        Catch ex As Exception
            objLog.Error("dalEmailAnexo: " & ex.Message)
        End Try
        Return Nothing
    End Function
End Class
