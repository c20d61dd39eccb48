' Lists the phone records of one user from DalDB.getDb.TelefonesUsuarios and logs any failure.
Imports VOL.EvimailContext
Public Class DalTelefoneUsuario : Inherits DalGenerics(Of TelefonesUsuario)
    Public Function ObterTelefonesPorUsuario(ByVal pCodUsuario As Integer) As List(Of TelefonesUsuario)
        Dim result As List(Of TelefonesUsuario)
        Try
            result = (From obj In DalDB.getDb.TelefonesUsuarios Where obj.CodUsuario = pCodUsuario).ToList()
        Catch exp As Exception
            objLog.Error("ObterTelefonesPorUsuario (DalTelefoneUsuario): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        ' On failure an empty list is returned rather than Nothing, so callers can iterate without
        ' a null check.
        Return New List(Of TelefonesUsuario)
    End Function
End Class
