Imports System.Configuration
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Reflection
Imports VOL.EvimailContext

''' <summary>
''' LINQ to SQL context of the Evimail database. DataContext fills each Table field when it is
''' created; each procedure method calls the database function of the same name.
''' </summary>
Public Class EvimailDataContext
    Inherits DataContext

    ''' <summary>
    ''' A mapped type with no field here, such as Manutencao or ConfirmacaoCadastro, can still be
    ''' queried with GetTable(Of T) or reached through an association.
    ''' </summary>
    Public ArquivoExtensaos As Table(Of ArquivoExtensao)
    Public Emails As Table(Of Email)
    Public EmailAnexos As Table(Of EmailAnexo)
    Public EmailDestinatarios As Table(Of EmailDestinatario)
    Public EnvioSolicitacaos As Table(Of EnvioSolicitacao)
    Public Estados As Table(Of Estado)
    Public Parametros As Table(Of Parametro)
    Public Servicos As Table(Of Servico)
    Public TelefonesUsuarios As Table(Of TelefonesUsuario)
    Public TiposTelefones As Table(Of TiposTelefone)
    Public Usuarios As Table(Of Usuario)
    Public UsuarioEmails As Table(Of UsuarioEmail)
    Public UsuarioPFs As Table(Of UsuarioPF)
    Public UsuarioPJs As Table(Of UsuarioPJ)
    Public Pedidos As Table(Of Pedido)
    Public PedidoItens As Table(Of PedidoIten)
    Public UsuarioManutencaos As Table(Of UsuarioManutencao)
    Public Permissaos As Table(Of Permissao)

    ''' <summary>
    ''' With no MappingSource given, DataContext reads the attribute mapping of the EvimailContext
    ''' classes, and Config.EvimailContext gives a connection string for this argument.
    ''' </summary>
    Public Sub New(ByVal connection As String)
        MyBase.New(connection)
    End Sub

    ''' <summary>
    ''' A Function attribute with no Name calls the database function named as the method.
    ''' ExecuteMethodCall finds the mapping through the MethodInfo and passes the arguments by
    ''' position, so they must follow the method's parameter order. The ISingleResult can be
    ''' enumerated only once.
    ''' </summary>
    <[Function]()>
    Public Function procSaldoPorUsuario(ByVal pCodUsuario As Integer?) As ISingleResult(Of procSaldoPorUsuarioResult)
        Return ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod, MethodInfo), pCodUsuario).ReturnValue
    End Function

    <[Function]()>
    Public Function procBuscarEmail(ByVal pCodUsuario As Integer?, ByVal pEnviado As Boolean?, ByVal pRecebido As Boolean?, ByVal pRemetente As String,
                                    ByVal pDestinatario As String, ByVal pAssunto As String, ByVal pComAnexo As Boolean?, ByVal pSemAnexo As Boolean?,
                                    ByVal pEntregue As Boolean?, ByVal pConteudo As Boolean?, ByVal pAnexo As Boolean?, ByVal pDataInicial As Date?,
                                    ByVal pDataFinal As Date?, ByVal pPaginaAtual As Integer?, ByVal pTamanhoPagina As Integer?,
                                    ByRef pRegistros As Integer?) As ISingleResult(Of procBuscarEmailResult)
        ' pRegistros goes in with its current value, and its output comes back through the result,
        ' not through the argument.
        Dim result As IExecuteResult = ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod, MethodInfo), pCodUsuario, pEnviado, pRecebido,
            pRemetente, pDestinatario, pAssunto, pComAnexo, pSemAnexo, pEntregue, pConteudo, pAnexo, pDataInicial, pDataFinal, pPaginaAtual,
            pTamanhoPagina, pRegistros)
        ' Index 15 is the sixteenth parameter, pRegistros, counting pCodUsuario as 0 and
        ' pTamanhoPagina as 14. Adding or moving a parameter shifts this index. The Object
        ' returned is converted implicitly to Integer?.
        pRegistros = result.GetParameterValue(15)
        Return result.ReturnValue
    End Function

    <[Function]()>
    Public Function procBuscarEmailDestinatarioIndividual(ByVal pCodUsuario As Integer?, ByVal pEnviado As Boolean?, ByVal pRecebido As Boolean?,
                                                          ByVal pRemetente As String, ByVal pDestinatario As String, ByVal pAssunto As String,
                                                          ByVal pComAnexo As Boolean?, ByVal pSemAnexo As Boolean?, ByVal pEntregue As Boolean?,
                                                          ByVal pPendente As Boolean?, ByVal pConteudo As Boolean?, ByVal pAnexo As Boolean?,
                                                          ByVal pDataInicial As Date?, ByVal pDataFinal As Date?, ByVal pPaginaAtual As Integer?,
                                                          ByVal pTamanhoPagina As Integer?,
                                                          ByRef pRegistros As Integer?) As ISingleResult(Of procBuscarEmailDestinatarioIndividualResult)
        Dim result As IExecuteResult = ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod, MethodInfo), pCodUsuario, pEnviado, pRecebido,
            pRemetente, pDestinatario, pAssunto, pComAnexo, pSemAnexo, pEntregue, pPendente, pConteudo, pAnexo, pDataInicial, pDataFinal,
            pPaginaAtual, pTamanhoPagina, pRegistros)
        ' Index 16 is one more than in procBuscarEmail, because pPendente comes before pConteudo;
        ' pRegistros is still the last parameter.
        pRegistros = result.GetParameterValue(16)
        Return result.ReturnValue
    End Function

    ''' <summary>
    ''' The rows come back as Manutencao entities, so the procedure's columns must carry
    ''' Manutencao's names, CodManutencao and NomeManutencao.
    ''' </summary>
    <[Function]()>
    Public Function procListarRecursosPorUsuario(ByVal pEmailUsuario As String) As ISingleResult(Of Manutencao)
        Return ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod, MethodInfo), pEmailUsuario).ReturnValue
    End Function

    <[Function]()>
    Public Function procBuscarRecursosDisponiveis(ByVal pCodUsuarioManutencao As Integer?) As ISingleResult(Of Manutencao)
        Return ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod, MethodInfo), pCodUsuarioManutencao).ReturnValue
    End Function

End Class

Public Class Config

    ''' <summary>
    ''' The connection string named EvimailContext in the host's configuration.
    ''' </summary>
    Public Shared ReadOnly Property EvimailContext As String
        Get
            ' This is read on each access. With no connection string named EvimailContext, the
            ' indexer gives Nothing and this line throws NullReferenceException.
            Return ConfigurationManager.ConnectionStrings("EvimailContext").ConnectionString
        End Get
    End Property

End Class

Namespace Enumeracao

    ''' <summary>
    ''' Each value is the CodTipoTel stored in TiposTelefone.
    ''' </summary>
    Public Enum EnumTipoTelefone
        ''' <summary>
        ''' These numbers are fixed because TiposTelefone.CodTipoTel is not generated by the
        ''' database.
        ''' </summary>
        Celular = 1
        Residencial = 2
        Comercial = 3
    End Enum

End Namespace
