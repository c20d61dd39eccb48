Imports log4net

''' <summary>
''' State lookups. Every query failure is logged and gives Nothing instead of an exception.
''' </summary>
Public Class DalEstado
    Inherits DalGenerics(Of VOL.EvimailContext.Estado)

    ''' <summary>
    ''' Buscar Estado pelo ID (Chave primária do estado)
    ''' </summary>
    ''' <param name="pCodEstado">ID do estado</param>
    ''' <returns>Estado encontrado</returns>
    Public Function BuscarPorIdentificador(ByVal pCodEstado As Integer) As VOL.EvimailContext.Estado

        Try

            ' Nothing when no state has this code.
            Return DalDB.getDb.Estados _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.Estado) obj.CodEstado = pCodEstado)
        Catch ex As Exception
            objLog.Error("BuscarPorIdentificador (DalEstado): " & ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Buscar Estado pelo Nome do estado
    ''' </summary>
    ''' <param name="pNomeEstado">Nome do estado</param>
    ''' <returns>Estado Encontrado</returns>
    Public Function BuscarPorNome(ByVal pNomeEstado As String) As VOL.EvimailContext.Estado

        Try

            ' Rows with a null or empty NomeEstado are skipped. The comparison runs in the
            ' database, so case handling follows its collation.
            Return DalDB.getDb.Estados _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.Estado) obj.NomeEstado <> "" AndAlso obj.NomeEstado.Equals(pNomeEstado))

        Catch ex As Exception
            objLog.Error("BuscarPorNome (DalEstado): " & ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Buscar Estado pela sua Sigla (ex; DF - Distrito Federal)
    ''' </summary>
    ''' <param name="pSiglaEstado">Sigla do estado</param>
    ''' <returns>Estado encontrado</returns>
    Public Function BuscarPorSigla(ByVal pSiglaEstado As String) As VOL.EvimailContext.Estado

        Try

            ' Same rules as the name lookup, applied to abbreviations such as DF. Rows without
            ' SiglaEstado never match.
            Return DalDB.getDb.Estados _
                   .FirstOrDefault(Function(obj As VOL.EvimailContext.Estado) obj.SiglaEstado <> "" AndAlso obj.SiglaEstado.Equals(pSiglaEstado))

        Catch ex As Exception
            objLog.Error("BuscarPorSigla (DalEstado): " & ex.Message)
        End Try

        Return Nothing

    End Function

End Class
