Imports System.Web
Imports System.Web.HttpContext
Imports System.Linq.Expressions
Public Class DalUsuarioManutencao
    Inherits Generics

#Region "Select"
    ''' <summary>
    ''' Looks up a maintenance user by numeric key and returns Nothing when no row matches; any
    ''' query error is logged and then rethrown unchanged.
    ''' </summary>
    Function ObterDetalhesUsuario(ByVal CodUsuario As Integer) As VOL.EvimailContext.UsuarioManutencao
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean)) = Function(obj) obj.CodUsuarioManutencao = CodUsuario
        Try
            Return db.UsuarioManutencaos.FirstOrDefault(exp)
        Catch ex As Exception
            objLog.Error("dalUsuarios(ObterDetalhesUsuario): " & ex.Message)
            Throw
        End Try
    End Function
#End Region

#Region "Verificações"
    ''' <summary>
    ''' Returns True when the identification is free, meaning no user record holds it as
    ''' EmailUsuario. Passing a nonzero CodUsuario leaves that user's own record out of the count.
    ''' For example, if user 5 already owns the address, calling with CodUsuario=5 counts 0 and
    ''' returns True, while calling with 0 counts 1 and returns False.
    ''' </summary>
    Function VerificarLogin(ByVal Identificacao As String, Optional ByVal CodUsuario As Integer = 0) As Boolean
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean))
        Dim qtd As Integer
        Try
            If CodUsuario = 0 Then
                exp = Function(obj) obj.EmailUsuario = Identificacao
                qtd = db.UsuarioManutencaos.Count(exp)
            Else
                exp = Function(obj) obj.EmailUsuario = Identificacao And obj.CodUsuarioManutencao <> CodUsuario
                qtd = db.UsuarioManutencaos.Count(exp)
            End If
            If qtd > 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            objLog.Error("dalusuario(VerificarLogin): " + ex.Message)
            ' Callers get a NotImplementedException in place of the original error, so the
            ' original message is kept only in the log.
            Throw New NotImplementedException
        End Try
    End Function

    ''' <summary>
    ''' This overload looks the user up by email instead of by key. It returns the user with its
    ''' permissions put in ascending CodManutencao order, or Nothing when no user has that email.
    ''' </summary>
    Function ObterDetalhesUsuario(ByVal Identificacao As String) As VOL.EvimailContext.UsuarioManutencao
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean)) = Function(obj) obj.EmailUsuario = Identificacao
        Dim objUsuario As VOL.EvimailContext.UsuarioManutencao
        Dim listaPermissaos As List(Of VOL.EvimailContext.Permissao)
        Try
            objUsuario = db.UsuarioManutencaos.FirstOrDefault(exp)
            If objUsuario Is Nothing Then Return Nothing
            ' The sorted copy is taken before the clear on the next line, because it is the only
            ' place the permissions survive while the collection is emptied and refilled.
            listaPermissaos = objUsuario.Permissaos.OrderBy(Function(obj) obj.Manutencao.CodManutencao).ToList
            objUsuario.Permissaos.Clear()
            For i As Integer = 0 To listaPermissaos.Count - 1
                objUsuario.Permissaos.Add(listaPermissaos(i))
            Next
            Return objUsuario
        Catch ex As Exception
            objLog.Error("dalUsuarios(ObterDetalhesUsuario): " & ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes every permission row whose CodUsuarioManutencao equals the given code and commits at
    ''' once. When no rows match, an empty list is submitted and nothing changes.
    ''' </summary>
    Sub ExcluirPermissoes(ByVal CodUsuario As Integer)
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.Permissao, Boolean)) = Function(obj) obj.CodUsuarioManutencao = CodUsuario
        Dim listaPermissaos As List(Of VOL.EvimailContext.Permissao)
        Try
            listaPermissaos = db.Permissaos.Where(exp).ToList
            db.Permissaos.DeleteAllOnSubmit(listaPermissaos)
            db.SubmitChanges()
        Catch ex As Exception
            objLog.Error("dalusuario(ExcluirPermissoes): " & ex.Message)
            Throw New NotImplementedException
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as VerificarLogin: True means no other user record has this email. A
    ''' nonzero CodUsuario excludes that user's own row, so a user keeping their own address still
    ''' passes.
    ''' </summary>
    Function VerificarEmail(ByVal Email As String, Optional ByVal CodUsuario As Integer = 0) As Boolean
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean))
        Dim qtd As Integer
        Try
            If CodUsuario = 0 Then
                exp = Function(obj) obj.EmailUsuario = Email
                qtd = db.UsuarioManutencaos.Count(exp)
            Else
                exp = Function(obj) obj.EmailUsuario = Email And obj.CodUsuarioManutencao <> CodUsuario
                qtd = db.UsuarioManutencaos.Count(exp)
            End If
            If qtd > 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            objLog.Error("dalusuario(VerificarEmail): " + ex.Message)
            Throw New NotImplementedException
        End Try
    End Function

    ''' <summary>
    ''' Finds the user by email and saves the new password with a single SubmitChanges. It reports
    ''' success as a Boolean instead of throwing.
    ''' </summary>
    Function AlterarSenha(ByVal EmailUsuario As String, ByVal NovaSenha As String) As Boolean
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean)) = Function(obj) obj.EmailUsuario = EmailUsuario
        Dim objUsuario As VOL.EvimailContext.UsuarioManutencao
        Try
            objUsuario = db.UsuarioManutencaos.FirstOrDefault(exp)
            ' When no user has the email, objUsuario is Nothing, so this assignment throws and the
            ' catch returns False.
            objUsuario.Senha = NovaSenha
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            objLog.Error("dal.AlterarSenha: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ObterDetalhesUsuario, this lookup does not reorder permissions. It also returns
    ''' Nothing on a database error instead of rethrowing, so callers cannot tell an error from a
    ''' missing user.
    ''' </summary>
    Function ObterDadosPorEmail(ByVal email As String) As VOL.EvimailContext.UsuarioManutencao
        Dim exp As Expression(Of Func(Of VOL.EvimailContext.UsuarioManutencao, Boolean)) = Function(obj) obj.EmailUsuario = email
        Dim objUsuario As VOL.EvimailContext.UsuarioManutencao
        Try
            objUsuario = db.UsuarioManutencaos.FirstOrDefault(exp)
            Return objUsuario
        Catch ex As Exception
            objLog.Error("dal.ObterDadosPorEmail: " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

End Class
