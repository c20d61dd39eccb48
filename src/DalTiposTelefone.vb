' Looks up phone-type records by matching CodTipoTel to the integer value of an EnumTipoTelefone
' member. The private BuscarPorTipo holds the query, and the three public methods each pass it one
' fixed member: Celular, Residencial or Comercial. Errors are logged through objLog and turned
' into Nothing.
Imports VOL.EvimailContext
Imports VOL.Enumeracao
Public Class DalTiposTelefone : Inherits DalGenerics(Of TiposTelefone)
    Private Function BuscarPorTipo(ByVal pTipoTelefone As EnumTipoTelefone) As TiposTelefone
        Dim result As TiposTelefone
        Try
            ' Convert.ToInt32 takes the enum member's underlying number, so the rows' CodTipoTel
            ' values must follow the enum's numbering. FirstOrDefault yields Nothing when no row
            ' matches.
            result = (From obj In DalDB.getDb.TiposTelefones Where (obj.CodTipoTel = Convert.ToInt32(pTipoTelefone))).FirstOrDefault
        Catch exp As Exception
            objLog.Error("DalTiposTelefone (BuscarPorTipo): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function

    Public Function BuscarTipoTelefoneCelular() As TiposTelefone
        Dim result As TiposTelefone
        Try
            ' BuscarPorTipo catches and logs its own query errors, so a failed lookup arrives here
            ' as Nothing rather than through this Catch.
            result = BuscarPorTipo(EnumTipoTelefone.Celular)
        Catch exp As Exception
            objLog.Error("DalTiposTelefone (BuscarTipoTelefoneCelular): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function

    Public Function BuscarTipoTelefoneResidencial() As TiposTelefone
        Dim result As TiposTelefone
        Try
            result = BuscarPorTipo(EnumTipoTelefone.Residencial)
        Catch exp As Exception
            objLog.Error("DalTiposTelefone (BuscarTipoTelefoneResidencial): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function

    Public Function BuscarTipoTelefoneComercial() As TiposTelefone
        Dim result As TiposTelefone
        Try
            result = BuscarPorTipo(EnumTipoTelefone.Comercial)
        Catch exp As Exception
            objLog.Error("DalTiposTelefone (BuscarTipoTelefoneComercial): " + exp.Message)
            GoTo ErrorHandler
        End Try
        Return result
ErrorHandler:
        Return Nothing
    End Function
End Class
