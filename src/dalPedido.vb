' Reads Pedido rows through the context returned by DalDB.getDb. Every query keeps only orders
' whose first PedidoItens entry has IndAtivo set. Any exception is logged through objLog, and the
' caller gets Nothing or an empty list instead, so a failure looks the same as no match.
Imports VOL
Imports System.Data.Linq
Imports Marlin.Criptografia
Public Class DalPedido : Inherits DalGenerics(Of EvimailContext.Pedido)

    Public Function BuscarPorIdentificador(ByVal pCodPedido As Integer) As EvimailContext.Pedido
        Try
            Return (From obj In DalDB.getDb.Pedidos
                    Where obj.CodPedido = pCodPedido _
                    AndAlso obj.PedidoItens.First.IndAtivo = True
                    ).FirstOrDefault
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalPedido): " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function ObterTodosPedidosPagos(ByVal pCodUsuario As Integer) As List(Of EvimailContext.Pedido)
        Try
            ' Keeps only the user's orders with CodSituacaoPedido equal to 2 and sorts them newest
            ' first by DataInclusao.
            Return (From obj In DalDB.getDb.Pedidos
                    Where obj.CodUsuario = pCodUsuario _
                    AndAlso obj.CodSituacaoPedido = 2 _
                    AndAlso obj.PedidoItens.First.IndAtivo = True
                    Order By obj.DataInclusao Descending
                    ).ToList
        Catch ex As Exception
            objLog.Error("ObterTodosPedidosPagos (DalUsuario): " & ex.Message)
        End Try
        Return New List(Of EvimailContext.Pedido)
    End Function

    Public Function ObterUltimoPedido(ByVal pCodUsuario As Integer) As EvimailContext.Pedido
        Try
            ' Uses the same active-item filter without the status check; after the descending
            ' sort, FirstOrDefault returns the user's most recent order, or Nothing if there is
            ' none.
            Return (From obj In DalDB.getDb.Pedidos
                    Where obj.CodUsuario = pCodUsuario _
                    AndAlso obj.PedidoItens.First.IndAtivo = True
                    Order By obj.DataInclusao Descending
                    ).FirstOrDefault
        Catch ex As Exception
            objLog.Error("ObterUltimoPedido (DalUsuario): " & ex.Message)
        End Try
        Return Nothing
    End Function

End Class
