Imports log4net

''' <summary>
''' Classe que implementa os metodos de incluir, exluir e alterar de forma generica
''' </summary>
''' <typeparam name="T">Classe de entidade que será persistida</typeparam>
Public Class DalGenerics(Of T As Class)
    ''' <summary>
    ''' log4net returns the same logger for the same name, so every subclass writes to "LogInFile".
    ''' </summary>
    Protected objLog As log4net.ILog = LogManager.GetLogger("LogInFile")

    ''' <summary>
    ''' Metodo generico que persiste no banco de dados um novo objeto
    ''' </summary>
    ''' <param name="entity">Objeto a ser persistido</param>
    Public Sub Incluir(ByVal entity As T)
        Try
            ' Only queues the insert. Nothing reaches the database until SubmitChanges.
            DalDB.getDb.GetTable(Of T).InsertOnSubmit(entity)
        Catch ex As Exception
            objLog.Error("DalGenerics (Incluir): " & ex.Message)
            Throw New NotImplementedException
        End Try
    End Sub

    ''' <summary>
    ''' Metodo generico que exclui do banco de dados um objeto
    ''' </summary>
    ''' <param name="entity">Objeto a ser excluído</param>
    Public Sub Excluir(ByVal entity As T)
        Try
            ' Only queues the delete, which takes effect on SubmitChanges.
            DalDB.getDb.GetTable(Of T).DeleteOnSubmit(entity)
        Catch ex As Exception
            objLog.Error("DalGenerics (Excluir): " & ex.Message)
            Throw New NotImplementedException
        End Try

    End Sub

    ''' <summary>
    ''' Consulta no banco, todos os objetos correspondentes a classe passada
    ''' </summary>
    Public Function BuscarTodos() As List(Of T)

        Try

            ' Loads the whole table into memory.
            Return DalDB.getDb.GetTable(Of T).ToList()

        Catch ex As Exception
            objLog.Error("DalGenerics (BuscarTodos): " & ex.Message)
            Throw New NotImplementedException
        End Try

    End Function

    ''' <summary>
    ''' Salva as alterações pendentes
    ''' </summary>
    Public Function SubmitChanges() As Boolean

        Try

            ' Writes every change pending on the context from DalDB.getDb, whichever class queued
            ' it.
            DalDB.getDb.SubmitChanges()

            Return True

        Catch ex As Exception
            objLog.Error("DalGenerics (SubmitChanges): " & ex.Message)
            ' Failures never return False: callers get the original exception, and its message is
            ' logged.
            Throw
        End Try

    End Function


End Class
