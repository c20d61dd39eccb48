Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' The tables of the Evimail database and the rows of its procedures, mapped with LINQ to SQL
''' attributes. Keys marked IsDbGenerated are identity columns.
''' </summary>
Namespace EvimailContext

    ''' <summary>
    ''' With no Name given, Table maps each class to the table of the same name, so renaming a class
    ''' here changes the table that LINQ to SQL reads and writes.
    ''' </summary>
    <Table()>
    Public Class ArquivoExtensao
        ''' <summary>
        ''' An IsDbGenerated key is left out of the INSERT and read back by SubmitChanges, so a new
        ''' row holds 0 here until then; this holds for each key below marked this way.
        ''' </summary>
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodExtensaoArquivo As Integer
        <Column()> Public Property ExtensaoArquivo As String
    End Class

    <Table()>
    Public Class ConfirmacaoCadastro
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodConfirmacao As Integer
        <Column()> Public Property CodUsuario As Integer
        <Column()> Public Property Identificador As Guid
        <Column()> Public Property DataConfirmacao As Date?
    End Class

    <Table()>
    Public Class Email
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodEmail As Integer
        <Column()> Public Property CodUsuario As Integer
        ''' <summary>
        ''' Nullable, so an Email can exist with no PedidoIten; when it is set, it is the value that
        ''' PedidoIten.Emails matches on.
        ''' </summary>
        <Column()> Public Property CodPedidoItem As Integer?
        <Column()> Public Property Remetente As String
        <Column()> Public Property Assunto As String
        <Column()> Public Property Conteudo As String
        <Column()> Public Property DataEnvio As Date?
        <Column()> Public Property indAtivo As Boolean
        ''' <summary>
        ''' Storage names the field behind the property, which Visual Basic names for an
        ''' auto-property as the property with a leading underscore, so renaming the property
        ''' without changing Storage leaves LINQ to SQL unable to find the field. OtherKey pairs
        ''' EmailDestinatario.CodEmail with this row's primary key, and the set is loaded on first
        ''' enumeration.
        ''' </summary>
        <Association(Storage:="_EmailDestinatarios", OtherKey:="CodEmail")> Public Property EmailDestinatarios As New EntitySet(Of EmailDestinatario)
    End Class

    <Table()>
    Public Class EmailAnexo
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodEmailAnexo As Integer
        ''' <summary>
        ''' CodEmail ties an attachment to its Email by value only, since Email declares no
        ''' association to this table, so attachments are queried through the EmailAnexos table.
        ''' </summary>
        <Column()> Public Property CodEmail As Integer
        <Column()> Public Property NomeArquivo As String
    End Class

    <Table()>
    Public Class EmailDestinatario
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodEmailDestinat As Integer
        <Column()> Public Property CodEmail As Integer
        <Column()> Public Property CodUsuario As Integer?
        <Column()> Public Property NomeDestinatario As String
        <Column()> Public Property IndEntregue As Boolean
    End Class

    <Table()>
    Public Class EnvioSolicitacao
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodEnvioSolic As Integer
        <Column()> Public Property Identificador As Guid
    End Class

    <Table()>
    Public Class Estado
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodEstado As Integer
        <Column()> Public Property NomeEstado As String
        <Column()> Public Property SiglaEstado As String
    End Class

    <Table()>
    Public Class Manutencao
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodManutencao As Integer
        <Column()> Public Property NomeManutencao As String
    End Class

    <Table()>
    Public Class Pai
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodPais As Integer
        <Column()> Public Property NomePais As String
    End Class

    <Table()>
    Public Class Parametro
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodParametro As Integer
        <Column()> Public Property Valor As String
    End Class

    <Table()>
    Public Class Pedido
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodPedido As Integer
        <Column()> Public Property CodUsuario As Integer
        <Column()> Public Property CodSituacaoPedido As Integer
        <Column()> Public Property DataInclusao As Date
        ''' <summary>
        ''' The items of this order, matched on PedidoIten.CodPedido and loaded on first
        ''' enumeration.
        ''' </summary>
        <Association(Storage:="_PedidoItens", OtherKey:="CodPedido")> Public Property PedidoItens As New EntitySet(Of PedidoIten)
    End Class

    <Table()>
    Public Class PedidoIten
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodPedidoItem As Integer
        <Column()> Public Property CodPedido As Integer
        <Column()> Public Property CodServico As Integer
        <Column()> Public Property IndAtivo As Boolean
        ''' <summary>
        ''' Matched on Email.CodPedidoItem, so an Email whose CodPedidoItem is Nothing is in no
        ''' item's set.
        ''' </summary>
        <Association(Storage:="_Emails", OtherKey:="CodPedidoItem")> Public Property Emails As New EntitySet(Of Email)
        ''' <summary>
        ''' EntityRef is a structure, so this field needs no New. LINQ to SQL fills it when it reads
        ''' the row, and a PedidoIten built in code gives Nothing from Servico.
        ''' </summary>
        Private _Servico As EntityRef(Of Servico)
        ''' <summary>
        ''' IsForeignKey marks CodServico as pointing at Servico's primary key. The property has no
        ''' setter, so the service is changed through CodServico.
        ''' </summary>
        <Association(Storage:="_Servico", ThisKey:="CodServico", IsForeignKey:=True)>
        Public ReadOnly Property Servico As Servico
            Get
                ' The first read loads the Servico through the DataContext that read this row, so
                ' that context must not be disposed by then.
                Return _Servico.Entity
            End Get
        End Property
    End Class

    <Table()>
    Public Class Permissao
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodPermissao As Integer
        <Column()> Public Property CodUsuarioManutencao As Integer
        <Column()> Public Property CodManutencao As Integer
        Private _Manutencao As EntityRef(Of Manutencao)
        ''' <summary>
        ''' Same shape as PedidoIten.Servico: CodManutencao points at Manutencao's key, and the
        ''' Manutencao is loaded on first read.
        ''' </summary>
        <Association(Storage:="_Manutencao", ThisKey:="CodManutencao", IsForeignKey:=True)>
        Public ReadOnly Property Manutencao As Manutencao
            Get
                Return _Manutencao.Entity
            End Get
        End Property
    End Class

    <Table()>
    Public Class Servico
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodServico As Integer
        <Column()> Public Property CodTipoServico As Integer
        <Column()> Public Property Quantidade As Integer
        <Column()> Public Property Preco As Decimal
    End Class

    <Table()>
    Public Class TelefonesUsuario
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodTelefone As Integer
        <Column()> Public Property CodUsuario As Integer
        <Column()> Public Property Numero As String
    End Class

    <Table()>
    Public Class TiposServico
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodTipoServico As Integer
        <Column()> Public Property DescTipoServico As String
    End Class

    <Table()>
    Public Class TiposTelefone
        ''' <summary>
        ''' Not IsDbGenerated, so the code is given on insert. EnumTipoTelefone names the values 1,
        ''' 2 and 3, so Celular = 1 stands for the row whose CodTipoTel is 1.
        ''' </summary>
        <Column(IsPrimaryKey:=True)> Public Property CodTipoTel As Integer
        <Column()> Public Property DescTipoTel As String
    End Class

    <Table()>
    Public Class TiposUsuario
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodTipoUsuario As Integer
        <Column()> Public Property DescTipoUsuario As String
    End Class

    <Table()>
    Public Class Usuario
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodUsuario As Integer
        <Column()> Public Property Login As String
        <Column()> Public Property Senha As String
        <Column()> Public Property indAtivo As Boolean
        <Column()> Public Property UltIdEmailLido As String
        Private _ConfirmacaoCadastro As EntityRef(Of ConfirmacaoCadastro)
        ''' <summary>
        ''' Both keys are CodUsuario and there is no IsForeignKey, so the row is found by matching
        ''' ConfirmacaoCadastro.CodUsuario to this user's, not by its own key CodConfirmacao. A user
        ''' with no such row gives Nothing.
        ''' </summary>
        <Association(Storage:="_ConfirmacaoCadastro", ThisKey:="CodUsuario", OtherKey:="CodUsuario")>
        Public ReadOnly Property ConfirmacaoCadastro As ConfirmacaoCadastro
            Get
                Return _ConfirmacaoCadastro.Entity
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A user's e-mail address. The key is a bigint, so it is Long here.
    ''' </summary>
    <Table()>
    Public Class UsuarioEmail
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodUsuarioEmail As Long
        <Column()> Public Property CodUsuario As Integer
        <Column()> Public Property EnderecoEmail As String
        <Column()> Public Property IndTitular As Boolean
        <Column()> Public Property indAtivo As Boolean
        Private _Usuario As EntityRef(Of Usuario)
        ''' <summary>
        ''' Loads the Usuario with this CodUsuario on first read, as in PedidoIten.Servico.
        ''' </summary>
        <Association(Storage:="_Usuario", ThisKey:="CodUsuario", IsForeignKey:=True)>
        Public ReadOnly Property Usuario As Usuario
            Get
                Return _Usuario.Entity
            End Get
        End Property
    End Class

    <Table()>
    Public Class UsuarioManutencao
        <Column(IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property CodUsuarioManutencao As Integer
        <Column()> Public Property EmailUsuario As String
        <Column()> Public Property Senha As String
        ''' <summary>
        ''' Matched on Permissao.CodUsuarioManutencao, and each Permissao leads on to its
        ''' Manutencao.
        ''' </summary>
        <Association(Storage:="_Permissaos", OtherKey:="CodUsuarioManutencao")> Public Property Permissaos As New EntitySet(Of Permissao)
    End Class

    <Table()>
    Public Class UsuarioPF
        ''' <summary>
        ''' The key is not generated. It is the CodUsuario of a Usuario, set before insert, so each
        ''' Usuario has at most one UsuarioPF row; UsuarioPJ below follows the same rule.
        ''' </summary>
        <Column(IsPrimaryKey:=True)> Public Property CodUsuario As Integer
        <Column()> Public Property CPF As String
        Private _Usuario As EntityRef(Of Usuario)
        <Association(Storage:="_Usuario", ThisKey:="CodUsuario", IsForeignKey:=True)>
        Public ReadOnly Property Usuario As Usuario
            Get
                Return _Usuario.Entity
            End Get
        End Property
    End Class

    <Table()>
    Public Class UsuarioPJ
        <Column(IsPrimaryKey:=True)> Public Property CodUsuario As Integer
        <Column()> Public Property CNPJ As String
        Private _Usuario As EntityRef(Of Usuario)
        <Association(Storage:="_Usuario", ThisKey:="CodUsuario", IsForeignKey:=True)>
        Public ReadOnly Property Usuario As Usuario
            Get
                Return _Usuario.Entity
            End Get
        End Property
    End Class

    ''' <summary>
    ''' There is no Table attribute, so this class is only the row shape of procSaldoPorUsuario, and
    ''' its properties are matched to the result's columns by name.
    ''' </summary>
    Public Class procSaldoPorUsuarioResult
        ''' <summary>
        ''' Integer?, so a NULL SaldoGeral reaches the caller as Nothing instead of failing the
        ''' read.
        ''' </summary>
        <Column()> Public Property SaldoGeral As Integer?
    End Class

    Public Class procBuscarEmailResult
        <Column()> Public Property CodEmail As Integer
        <Column()> Public Property Remetente As String
        <Column()> Public Property Assunto As String
        <Column()> Public Property DataEnvio As Date?
    End Class

    ''' <summary>
    ''' The same four columns as procBuscarEmailResult, followed by three of EmailDestinatario's, so
    ''' each row carries an e-mail together with one recipient's fields.
    ''' </summary>
    Public Class procBuscarEmailDestinatarioIndividualResult
        <Column()> Public Property CodEmail As Integer
        <Column()> Public Property Remetente As String
        <Column()> Public Property Assunto As String
        <Column()> Public Property DataEnvio As Date?
        <Column()> Public Property CodEmailDestinat As Integer
        <Column()> Public Property NomeDestinatario As String
        <Column()> Public Property IndEntregue As Boolean
    End Class

End Namespace
