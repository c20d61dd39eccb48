' Generic LINQ to SQL helpers insert, delete, update and list rows of any mapped entity type
' through one data context built from the "ConexaoBanco" connection setting. Each write is
' submitted immediately. Failures are logged and rethrown as NotImplementedException.
Imports System.Linq
Imports System.Data.Linq

Public Class Generics

    Protected objLog As log4net.ILog = log4net.LogManager.GetLogger("LogInFile")
    ''' <summary>
    ''' The context is created once per Generics instance and shared by all its methods, so entities
    ''' it tracks persist between calls.
    ''' </summary>
    Protected db As New VOL.EvimailDataContext(System.Configuration.ConfigurationManager.AppSettings("ConexaoBanco"))

    Public Sub Incluir(Of T As Class)(ByRef entity As T)
        Try
            db.GetTable(Of T)().InsertOnSubmit(entity)
            db.SubmitChanges()
        Catch ex As Exception
            objLog.Error("Generics (Incluir): " & ex.Message)
            Throw New NotImplementedException(ex.Message)
        End Try

    End Sub

    Public Sub Excluir(Of T As Class)(ByVal entity As T, ByVal predicate As Func(Of T, Boolean))
        Try
            ' The predicate is a Func, so FirstOrDefault runs in memory over rows read from the
            ' table rather than as a SQL filter.
            Dim _entity = db.GetTable(Of T)().FirstOrDefault(predicate)

            db.GetTable(Of T)().DeleteOnSubmit(_entity)
            db.SubmitChanges()
        Catch ex As Exception
            objLog.Error("Generics (Excluir): " & ex.Message)
            Throw New NotImplementedException()
        End Try

    End Sub

    Public Sub Atualizar(Of T As Class)(ByVal entity As T)
        Try
            Dim tabela = db.GetTable(Of T)()

            tabela.Attach(entity)

            ' KeepCurrentValues loads the row's database values as originals and keeps the
            ' attached entity's values as current, so SubmitChanges writes the columns that
            ' differ.
            db.Refresh(RefreshMode.KeepCurrentValues, entity)
            db.SubmitChanges()
        Catch ex As Exception
            objLog.Error("Generics (Atualizar): " & ex.Message)
            Throw New NotImplementedException()
        End Try

    End Sub

    Public Function BuscarTodos(Of T As Class)(ByVal entity As T) As Object

        Try
            ' ToList runs the query at once and returns the List(Of T) typed as Object.
            Return db.GetTable(Of T)().ToList()
        Catch ex As Exception
            objLog.Error("Generics (BuscarTodos): " & ex.Message)
            Throw New NotImplementedException()
        End Try
    End Function

End Class
