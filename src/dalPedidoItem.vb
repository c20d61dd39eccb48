' Reads and updates PedidoIten rows through the DalDB.getDb context; the lookup swallows errors
' and returns Nothing, while the IndAtivo update logs and rethrows.
Imports VOL
Imports System.Data.Linq

Public Class dalPedidoItem : Inherits DalGenerics(Of EvimailContext.PedidoIten)
    Public Function BuscarPorIdentificador(ByVal pCodPedidoItem As Integer) As EvimailContext.PedidoIten
        Try
            Return (From obj In DalDB.getDb.PedidoItens _
                    Where obj.CodPedidoItem = pCodPedidoItem _
                    ).FirstOrDefault
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (dalPedidoItem): " & ex.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Only the first item matched for the order is changed; pCodPedido arrives as a String and is
    ''' compared with CodPedido inside the query.
    ''' </summary>
    Public Sub AlterarIndAtivo(ByVal pCodPedido As String, Optional ByVal ativo As Boolean = True)
        Try
            Dim pedidoItem As VOL.EvimailContext.PedidoIten
            pedidoItem = (From item In DalDB.getDb.PedidoItens _
                          Where item.CodPedido = pCodPedido _
                          Select item).FirstOrDefault

            If ativo Then
                pedidoItem.IndAtivo = True
            Else
                pedidoItem.IndAtivo = False
            End If
            ' The flag change is only persisted when SubmitChanges runs on the context.
            DalDB.getDb.SubmitChanges()

        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (dalPedidoItem): " & ex.Message)
            ' Unlike the lookup, the error reaches the caller after logging.
            Throw
        End Try
    End Sub

End Class
