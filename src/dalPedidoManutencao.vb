' Finds one Pedido by CodPedido through the db context inherited from Generics, without
' DalPedido's active-item filter; errors are logged and yield Nothing.
Imports VOL
Imports System.Data.Linq
Imports Marlin.Criptografia
Public Class DalPedidoManutencao : Inherits Generics
    Public Function BuscarPorIdentificador(ByVal pCodPedido As Integer) As EvimailContext.Pedido
        Try
            Return (From obj In db.Pedidos
                    Where obj.CodPedido = pCodPedido
                    ).FirstOrDefault
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalPedidoManutencao): " & ex.Message)
        End Try
        Return Nothing
    End Function


End Class
