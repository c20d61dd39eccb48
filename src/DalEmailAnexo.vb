Imports VOL
Partial Public Class DalEmailAnexo
    Inherits DalGenerics(Of EvimailContext.EmailAnexo)


    Public Function BuscaPeloIdentificador(ByVal codEmailAnexo As Integer) As EvimailContext.EmailAnexo
        Try
            ' Nothing when no attachment matches or the query fails. The log entry carries
            ' only the class name.
            Return (From obj As EvimailContext.EmailAnexo In DalDB.getDb.EmailAnexos _
                   Where obj.CodEmailAnexo = codEmailAnexo).FirstOrDefault
        Catch ex As Exception
            objLog.Error("dalEmailAnexo")
        End Try
        Return Nothing
    End Function
End Class
