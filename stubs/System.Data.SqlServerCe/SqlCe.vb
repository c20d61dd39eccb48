' Stand-in for the SQL Server host, which can't be had here: an ADO.NET provider that LINQ to SQL
' loads under the invariant name System.Data.SqlServerCe.3.5, its one door for another provider.
' It hands each command to PostgreSQL through Npgsql, rewrites only the T-SQL forms that LINQ to SQL
' sends, and reads each result in full before the next command.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

Public Class SqlCeProviderFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlCeProviderFactory

    ''' <summary>
    ''' Only CreateConnection is overridden, so CreateCommand, CreateParameter and the other factory
    ''' methods give Nothing from the DbProviderFactory base, unlike SqlCeProviderFactory, which
    ''' creates its own objects.
    ''' </summary>
    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlCeConnection
    End Function

End Class

''' <summary>
''' The connection string names a .sdf Data Source for LINQ to SQL; the rest of it is Npgsql's. A
''' PostgreSQL connection is taken from the pool for each command, or held by a transaction.
''' </summary>
Public Class SqlCeConnection
    Inherits DbConnection

    Private _estado As ConnectionState = ConnectionState.Closed
    Friend Transacao As SqlCeTransaction

    Public Overrides Property ConnectionString As String
    Public Overrides ReadOnly Property Database As String = ""
    Public Overrides ReadOnly Property DataSource As String = ""
    ''' <summary>
    ''' ServerVersion is fixed at 3.5 and DataSource is empty whatever the connection string names,
    ''' unlike SqlCeConnection, which reports the opened database's version and file.
    ''' </summary>
    Public Overrides ReadOnly Property ServerVersion As String = "3.5"

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _estado
        End Get
    End Property

    ''' <summary>
    ''' Open and Close only change State and open no database, unlike SqlCeConnection, which opens
    ''' the .sdf file, so a bad connection string fails only when a command runs.
    ''' </summary>
    Public Overrides Sub Open()
        _estado = ConnectionState.Open
    End Sub

    Public Overrides Sub Close()
        _estado = ConnectionState.Closed
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotSupportedException
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Transacao = New SqlCeTransaction(Me, isolationLevel)
        Return Transacao
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlCeCommand With {.Connection = Me}
    End Function

    Friend Function AbrirPostgreSql() As NpgsqlConnection
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        builder.Remove("Data Source")
        Dim conexao As New NpgsqlConnection(builder.ConnectionString)
        conexao.Open()
        Return conexao
    End Function

End Class

Public Class SqlCeTransaction
    Inherits DbTransaction

    Private ReadOnly _conexao As SqlCeConnection
    Private ReadOnly _transacao As NpgsqlTransaction
    Friend ReadOnly PostgreSql As NpgsqlConnection

    Friend Sub New(conexao As SqlCeConnection, nivel As IsolationLevel)
        _conexao = conexao
        PostgreSql = conexao.AbrirPostgreSql()
        _transacao = PostgreSql.BeginTransaction(nivel)
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _conexao
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return _transacao.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        _transacao.Commit()
        Dispose()
    End Sub

    Public Overrides Sub Rollback()
        _transacao.Rollback()
        Dispose()
    End Sub

    ' Closing the PostgreSQL connection rolls back what was not committed.
    Protected Overrides Sub Dispose(disposing As Boolean)
        PostgreSql.Close()
        If _conexao.Transacao Is Me Then _conexao.Transacao = Nothing
    End Sub

End Class

Public Class SqlCeCommand
    Inherits DbCommand

    Private ReadOnly _comando As New NpgsqlCommand

    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer
    Public Overrides Property CommandType As CommandType
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _comando.Parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return _comando.CreateParameter()
    End Function

    Public Overrides Sub Cancel()
    End Sub

    ''' <summary>
    ''' Prepare does nothing here, while SqlCeCommand.Prepare prepares the command on the database.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Executar().RecordsAffected
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim leitor = Executar()
        Return If(leitor.Read(), leitor.GetValue(0), Nothing)
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Executar()
    End Function

    Private Function Executar() As SqlCeDataReader
        Dim conexao As SqlCeConnection = DbConnection
        Dim postgreSql = If(conexao.Transacao Is Nothing, conexao.AbrirPostgreSql(), conexao.Transacao.PostgreSql)
        Try
            Dim saidas As New Dictionary(Of String, DbParameter)
            _comando.CommandText = Traduzir(CommandText, saidas)
            _comando.Connection = postgreSql
            For Each parametro As DbParameter In _comando.Parameters
                ' Bit columns are smallint in PostgreSQL.
                If TypeOf parametro.Value Is Boolean Then parametro.Value = If(parametro.Value, 1S, 0S)
            Next
            Dim tabela As New DataTable
            Dim afetados As Integer
            Using leitor = _comando.ExecuteReader()
                For i = 0 To leitor.FieldCount - 1
                    tabela.Columns.Add(leitor.GetName(i), leitor.GetFieldType(i))
                Next
                Dim valores(leitor.FieldCount - 1) As Object
                While leitor.Read()
                    leitor.GetValues(valores)
                    tabela.Rows.Add(valores)
                End While
                afetados = leitor.RecordsAffected
            End Using
            ' A procedure's OUTPUT parameters come back as columns of its rows; with no row, they
            ' keep the value they were given.
            For Each saida In saidas
                If tabela.Rows.Count > 0 Then saida.Value.Value = tabela.Rows(0)(saida.Key)
            Next
            Return New SqlCeDataReader(tabela, afetados)
        Finally
            If conexao.Transacao Is Nothing Then postgreSql.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the T-SQL that LINQ to SQL writes into PostgreSQL. Names lose their brackets, so
    ''' PostgreSQL folds them to lower case, as the schema's are.
    ''' </summary>
    Private Function Traduzir(sql As String, saidas As Dictionary(Of String, DbParameter)) As String
        sql = Regex.Replace(sql, "\[(\w+)\]", "$1").Replace("dbo.", "").Replace("@@IDENTITY", "lastval()")
        Dim exec = Regex.Match(sql, "^EXEC @RETURN_VALUE = (\w+)(.*)$", RegexOptions.Singleline)
        If exec.Success Then
            Dim argumentos As New List(Of String)
            For Each argumento As Match In Regex.Matches(exec.Groups(2).Value, "@(\w+) = (@\w+)( OUTPUT)?")
                argumentos.Add(argumento.Groups(2).Value)
                If argumento.Groups(3).Success Then saidas(argumento.Groups(1).Value) = Parameters(argumento.Groups(2).Value)
            Next
            Return "SELECT * FROM " & exec.Groups(1).Value & "(" & String.Join(", ", argumentos) & ")"
        End If
        ' SELECT TOP (n) ... becomes SELECT ... LIMIT n, at the end of that SELECT.
        Dim top = Regex.Match(sql, "TOP \(([^)]+)\) ")
        While top.Success
            sql = sql.Insert(FimDoEscopo(sql, top.Index + top.Length), " LIMIT " & top.Groups(1).Value).Remove(top.Index, top.Length)
            top = Regex.Match(sql, "TOP \(([^)]+)\) ")
        End While
        ' OUTER APPLY (...) AS t becomes LEFT JOIN LATERAL (...) AS t ON TRUE.
        Dim apply = sql.IndexOf("OUTER APPLY (")
        While apply >= 0
            Dim fim = FimDoEscopo(sql, apply + 13) + 1
            fim += Regex.Match(sql.Substring(fim), "^ AS \w+").Length
            sql = sql.Insert(fim, " ON TRUE").Remove(apply, 11).Insert(apply, "LEFT JOIN LATERAL")
            apply = sql.IndexOf("OUTER APPLY (")
        End While
        ' CONVERT(Type,x) becomes CAST(x AS type), the innermost first.
        Dim convert = Regex.Match(sql, "CONVERT\((\w+)(\([\w]+\))?,", RegexOptions.RightToLeft)
        While convert.Success
            Dim tipo = If(convert.Groups(1).Value.EndsWith("Char"), "varchar", convert.Groups(1).Value)
            Dim fim = FimDoEscopo(sql, convert.Index + convert.Length)
            Dim valor = sql.Substring(convert.Index + convert.Length, fim - convert.Index - convert.Length)
            sql = sql.Remove(convert.Index, fim - convert.Index).Insert(convert.Index, "CAST(" & valor & " AS " & tipo)
            convert = Regex.Match(sql, "CONVERT\((\w+)(\([\w]+\))?,", RegexOptions.RightToLeft)
        End While
        Return sql
    End Function

    ' Where the parenthesis open before inicio closes, or the end of the text.
    Private Shared Function FimDoEscopo(sql As String, inicio As Integer) As Integer
        Dim nivel = 0
        For i = inicio To sql.Length - 1
            If sql(i) = "("c Then nivel += 1
            If sql(i) = ")"c Then nivel -= 1
            If nivel < 0 Then Return i
        Next
        Return sql.Length
    End Function

End Class

''' <summary>
''' A result read in full. LINQ to SQL looks for this type beside the connection. Typed values are
''' read with Convert, since bit columns come back as smallint and counts as bigint.
''' </summary>
Public Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly _tabela As DataTable
    Private _linha As Integer = -1

    Public Overrides ReadOnly Property RecordsAffected As Integer
    Public Overrides ReadOnly Property IsClosed As Boolean
    Public Overrides ReadOnly Property Depth As Integer = 0

    Friend Sub New(tabela As DataTable, afetados As Integer)
        _tabela = tabela
        RecordsAffected = afetados
    End Sub

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return _tabela.Columns.Count
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return _tabela.Rows.Count > 0
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        _linha += 1
        Return _linha < _tabela.Rows.Count
    End Function

    Public Overrides Function NextResult() As Boolean
        Return False
    End Function

    Public Overrides Sub Close()
        _IsClosed = True
    End Sub

    Public Overrides Function GetSchemaTable() As DataTable
        Return _tabela.CreateDataReader().GetSchemaTable()
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return _tabela.Rows(_linha)(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim quantos = Math.Min(values.Length, FieldCount)
        Array.Copy(_tabela.Rows(_linha).ItemArray, values, quantos)
        Return quantos
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return GetValue(ordinal) Is DBNull.Value
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return _tabela.Columns(ordinal).ColumnName
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Return _tabela.Columns(name).Ordinal
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return _tabela.Columns(ordinal).DataType
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return GetFieldType(ordinal).Name
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return Convert.ToChar(GetValue(ordinal))
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return Convert.ToDateTime(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal))
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return GetValue(ordinal)
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return Convert.ToString(GetValue(ordinal))
    End Function

    ''' <summary>
    ''' GetBytes and GetChars throw NotSupportedException, unlike SqlCeDataReader, which copies a
    ''' range of a binary or text column into the buffer.
    ''' </summary>
    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Throw New NotSupportedException
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Throw New NotSupportedException
    End Function

End Class
