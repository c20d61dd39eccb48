''' <summary>
''' Lists Manutencao rows from two stored-procedure calls on the inherited db context, one keyed by
''' an identification string and one by user code; results are materialized with ToList, and
''' exceptions are logged then surface as NotImplementedException.
''' </summary>
Public Class dalRecurso : Inherits Generics
    Public Function ListarRecursos(ByVal Identificacao As String) As List(Of VOL.EvimailContext.Manutencao)
        Try
            Return (From obj In db.procListarRecursosPorUsuario(Identificacao)).ToList
        Catch ex As Exception
            objLog.Error("dalRecurso(ListarRecursos): " & ex.Message)
            Throw New NotImplementedException

        End Try
    End Function

    Public Function ListarRecursosDisponiveis(ByVal CodUsuario As Integer) As List(Of VOL.EvimailContext.Manutencao)
        Try

            Return (From obj In db.procBuscarRecursosDisponiveis(CodUsuario)).ToList

        Catch ex As Exception
            objLog.Error("dalrecursos(ListarRecursosDisponiveis): " & ex.Message)
            Throw New NotImplementedException

        End Try
    End Function


End Class
