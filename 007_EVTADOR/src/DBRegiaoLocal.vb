' Reads and writes REGIOES_LOCAIS rows, each linking a neighbourhood (COD_BAIRRO) to a region
' (COD_REGIAO) under the key COD_REGIAO_LOCAL, and fills tree nodes that browse regions, cities
' and neighbourhoods. Most methods follow one pattern: they open a connection unless a transaction
' object is passed, in which case its Connection is reused. They then keep any failure in ex,
' release only a connection they opened, and throw ex last. Salva and Remove write the main table
' and the mirror table named by TabelaDW inside one transaction. Query text is shared through
' SqlSelect and MontaFiltros, with ResolveWhere and a whereExists flag deciding between WHERE and
' AND.
Imports System.Windows.Forms
Imports TeldeRex

Public Class DBRegiaoLocal

#Region "Tabela Espelho DW"
    ''' <summary>
    ''' Builds the mirror table name on every read as UserDW.dbo.REGIOES_LOCAIS. When
    ''' UtilizarLinkServer is set it adds SAPH_Historico in front, which turns the three-part name
    ''' into a four-part linked-server name.
    ''' </summary>
    Private Shared ReadOnly Property TabelaDW() As String
        Get
            Dim _TabelaDW As String = $"{UserDW}.dbo.REGIOES_LOCAIS"
            If UtilizarLinkServer Then
                _TabelaDW = $"SAPH_Historico.{_TabelaDW}"
            End If
            Return _TabelaDW
        End Get
    End Property
#End Region

#Region " Carrega "

    ''' <summary>
    ''' Fills obj by primary key. It returns True when a row is found and False otherwise, and on
    ''' False obj is left untouched. trans is late-bound: its Connection is reused and it is cast to
    ''' SqlTransaction for the command. Without trans the database comes from obj.Database.
    ''' </summary>
    Public Overloads Shared Function Carrega(ByRef obj As BORegiaoLocal, ByVal codRegiaoLocal As Int32, Optional ByVal trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim achou As Boolean = False

        If trans Is Nothing Then
            Try
                ' A failed open throws at once, because no connection exists yet that would need
                ' releasing.
                cn = GetDBConnection(obj.Database)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            ' SqlSelect ends with the alias P, which lets the appended WHERE name
            ' P.COD_REGIAO_LOCAL.
            Dim sql As String = String.Format("
            {0}
            WHERE  P.COD_REGIAO_LOCAL = @COD_REGIAO_LOCAL ", SqlSelect())

            Using cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@COD_REGIAO_LOCAL", codRegiaoLocal)
                If Not trans Is Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    achou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch exp As Exception
            ' The error is stored rather than thrown so that the connection release below still
            ' runs before the exception leaves the method.
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exp)
        End Try

        ' Only a connection opened here is released; a borrowed one belongs to the caller's
        ' transaction.
        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return achou

    End Function

    ''' <summary>
    ''' Looks up the link by its neighbourhood and region pair. Both arguments must have values; a
    ''' missing one makes .Value throw inside the Try, and it surfaces as a load error. Without
    ''' trans it reads the database that obj.Database holds.
    ''' </summary>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BORegiaoLocal, ByVal codBairro As Int32?, ByVal codRegiao As Int32?, Optional ByVal Trans As Object = Nothing)

        Dim cn As sqlClient.SqlConnection
        Dim ex As ApplicationException = Nothing
        Dim dr As sqlClient.SqlDataReader = Nothing
        Dim achou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = GetDBConnection(obj.Database)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New sqlClient.SqlCommand
                Dim sql As String = String.Format("
                {0}
                WHERE   P.COD_BAIRRO = @COD_BAIRRO 
                AND     P.COD_REGIAO = @COD_REGIAO ", SqlSelect())
                cmd.Parameters.AddWithValue("@COD_BAIRRO", codBairro.Value)
                cmd.Parameters.AddWithValue("@COD_REGIAO", codRegiao.Value)
                cmd.CommandText = sql
                cmd.Connection = cn
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    achou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr after Close means that if disposing the command throws, the Catch
                ' finds no reader to close again.
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exp)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return achou

    End Function

#End Region

#Region " CarregaLista - FK "

    ''' <summary>
    ''' Returns list items whose text is "COD_BAIRRO - COD_REGIAO" and whose value is
    ''' COD_REGIAO_LOCAL, leaving out the keys in excecoes. For example, neighbourhood 12 in region
    ''' 3 shows as "12 - 3". A maxReg of 0 or less means no TOP limit. The database comes from
    ''' useDB, not from an object.
    ''' </summary>
    Public Overloads Shared Function CarregaListaAK1Excecao(filtro As FiltroRegiaoLocal, excecoes As List(Of Int32),
                                                            Optional maxReg As Int32 = 0,
                                                            Optional trans As Object = Nothing, Optional useDB As eDatabases = eDatabases.Producao) As List(Of SyleNia.ListItem)


        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False
        Dim lista As New List(Of SyleNia.ListItem)

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(useDB)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If maxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", maxReg.ToString())
                End If
                sql.Append("COD_REGIAO_LOCAL, CAST(COD_BAIRRO AS VARCHAR(11)) + ' - ' + CAST(COD_REGIAO AS VARCHAR(11)) ")
                sql.Append("FROM	REGIOES_LOCAIS As P ")
                MontaFiltros(filtro, sql, cmd, whereExists)
                ' With a null list, excecoes?.Count is Nothing and the If treats it as False, so a
                ' null list and an empty list both skip the exclusion. The keys go into the SQL as
                ' integer text, so {4, 9} becomes "NOT IN ( 4,9 )".
                If excecoes?.Count > 0 Then
                    ResolveWhere(sql, whereExists)
                    sql.Append($" P.COD_REGIAO_LOCAL NOT IN ( {String.Join(",", excecoes)} )")
                End If
                ' ORDER BY 2 sorts on the built text column, so the order is by string, not by
                ' number: "10 - 1" sorts before "2 - 1".
                sql.Append("ORDER BY 2 ")

                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If trans IsNot Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                While dr.Read()
                    ' ListItem takes the text first and the value second, and both are converted
                    ' to String.
                    lista.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return lista
    End Function

#End Region

#Region " CarregaLista - Outras "

    ''' <summary>
    ''' Returns full BORegiaoLocal objects for the filter, each filled through CarregaDR. It always
    ''' reads the Producao database unless trans supplies a connection.
    ''' </summary>
    Public Overloads Shared Function CarregaLista(filtro As FiltroRegiaoLocal, Optional maxReg As Int32 = 0, Optional trans As Object = Nothing) As List(Of BORegiaoLocal)

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False
        Dim lista As New List(Of BORegiaoLocal)

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch excon As Exception
                Throw New ApplicationException(String.Format("{0}: Erro durante a conexão com o banco de dados. ", ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                sql.Append(SqlSelect())
                If maxReg > 0 Then
                    ' Replace acts on every "SELECT" in the builder. Here it runs before
                    ' MontaFiltros, so subqueries that the state or country filters append later
                    ' are not given TOP.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", maxReg.ToString()))
                End If
                MontaFiltros(filtro, sql, cmd, whereExists)
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Not trans Is Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                Dim obj As BORegiaoLocal
                While dr.Read()
                    obj = New BORegiaoLocal
                    CarregaDR(dr, obj)
                    lista.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format("Erro durante a carga da lista de {0}. ", ML.Valor("TabREGIOES_LOCAISPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return lista

    End Function

    ''' <summary>
    ''' Lists regions as items with COD_CENTRAL as text and COD_REGIAO as value. When dentro is True
    ''' it returns the regions linked to codBairro; when False it returns the regions not linked to
    ''' it.
    ''' </summary>
    Public Overloads Shared Function CarregaListaFKCodBairro(codBairro As Int32, dentro As Boolean, filtro As FiltroRegiaoLocal, Optional maxReg As Int32 = 0, Optional trans As Object = Nothing, Optional useDB As eDatabases = eDatabases.Producao) As List(Of SyleNia.ListItem)

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False
        Dim lista As New List(Of SyleNia.ListItem)

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(useDB)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If maxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", maxReg.ToString())
                End If
                sql.Append("P.COD_REGIAO, P.COD_CENTRAL ")
                sql.Append("FROM	REGIOES P ")
                ' With dentro, the join is added here, but its COD_BAIRRO condition waits until
                ' after the filters, once whereExists shows whether WHERE or AND is needed.
                If dentro Then
                    sql.Append(" INNER JOIN REGIOES_LOCAIS F    ON P.COD_REGIAO = F.COD_REGIAO ")
                Else
                    ' Without dentro, this branch opens the WHERE itself and sets whereExists, so
                    ' every filter condition after it is added with AND.
                    sql.Append(" WHERE   P.COD_REGIAO NOT IN ( ")
                    sql.Append("     SELECT  COD_REGIAO ")
                    sql.Append("     FROM    REGIOES_LOCAIS ")
                    sql.Append("     WHERE   COD_BAIRRO = @CodBairro ")
                    sql.Append(" ) ")
                    cmd.Parameters.AddWithValue("@CodBairro", codBairro)
                    whereExists = True
                End If
                ' The filter conditions refer to alias P, which in this query stands for REGIOES.
                MontaFiltros(filtro, sql, cmd, whereExists)
                If dentro Then
                    If Not whereExists Then
                        sql.Append(" WHERE ")
                        whereExists = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append("	F.COD_BAIRRO = @CodBairro ")
                    cmd.Parameters.AddWithValue("@CodBairro", codBairro)
                End If
                sql.Append("ORDER BY 2 ")
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Not trans Is Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return lista

    End Function

    ''' <summary>
    ''' Lists neighbourhoods as items with COD_BAIRRO as value. With dentro True it returns those
    ''' linked to codRegiao; with False it returns those not linked. The text shows more of the path
    ''' the less specific the filter is. With a city filter it is just the neighbourhood name; with
    ''' a state filter it is "City\Neighbourhood"; with a country filter it is
    ''' "State\City\Neighbourhood"; with none it is "Country\State\City\Neighbourhood".
    ''' </summary>
    Public Overloads Shared Function CarregaListaFKCodRegiao(codRegiao As Int32, dentro As Boolean, filtro As FiltroRegiaoLocal, Optional maxReg As Int32 = 0, Optional trans As Object = Nothing) As List(Of SyleNia.ListItem)

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False
        Dim lista As New List(Of SyleNia.ListItem)

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If maxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", maxReg.ToString())
                End If
                ' Only the most specific filter that is set picks the shape. A Nothing filtro
                ' makes every ?. test Nothing, so the query falls to the full-path Else.
                If filtro?.CodCidade.HasValue Then
                    sql.Append("P.COD_BAIRRO, P.NOME ")
                    sql.Append("FROM	BAIRROS AS P ")
                ElseIf filtro?.CodEstado.HasValue Then
                    ' MontaFiltros looks for the text "CIDADES C" and "ESTADOS E" to decide
                    ' whether it can test C or E directly. Renaming these aliases or changing
                    ' their spacing would switch it to its subquery form.
                    sql.Append("P.COD_BAIRRO, C.NOME + '\' + P.NOME ")
                    sql.Append("FROM	BAIRROS AS P ")
                    sql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                ElseIf filtro?.CodPais.HasValue Then
                    sql.Append("P.COD_BAIRRO, E.NOME + '\' + C.NOME + '\' + P.NOME ")
                    sql.Append("FROM	BAIRROS AS P ")
                    sql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                    sql.Append(" INNER JOIN ESTADOS E    ON C.COD_ESTADO = E.COD_ESTADO ")
                Else
                    sql.Append("P.COD_BAIRRO, PA.NOME + '\' + E.NOME + '\' + C.NOME + '\' + P.NOME ")
                    sql.Append("FROM	BAIRROS AS P ")
                    sql.Append(" INNER JOIN CIDADES C    ON P.COD_CIDADE = C.COD_CIDADE ")
                    sql.Append(" INNER JOIN ESTADOS E    ON C.COD_ESTADO = E.COD_ESTADO ")
                    sql.Append(" INNER JOIN PAISES PA    ON E.COD_PAIS = PA.COD_PAIS ")
                End If
                ' dentro joins on the link table here and narrows it to the region after the
                ' filters; otherwise NOT IN leaves out the neighbourhoods already linked to
                ' codRegiao.
                If dentro Then
                    sql.Append(" INNER JOIN REGIOES_LOCAIS F    ON P.COD_BAIRRO = F.COD_BAIRRO ")
                Else
                    sql.Append(" WHERE   P.COD_BAIRRO NOT IN ( ")
                    sql.Append("     SELECT  COD_BAIRRO ")
                    sql.Append("     FROM    REGIOES_LOCAIS ")
                    sql.Append("     WHERE   COD_REGIAO = @CodRegiao ")
                    sql.Append(" ) ")
                    cmd.Parameters.AddWithValue("@CodRegiao", codRegiao)
                    whereExists = True
                End If
                MontaFiltros(filtro, sql, cmd, whereExists)
                If dentro Then
                    ResolveWhere(sql, whereExists)
                    sql.Append("	F.COD_REGIAO = @CodRegiao ")
                    cmd.Parameters.AddWithValue("@CodRegiao", codRegiao)
                End If
                sql.Append("ORDER BY 2 ")
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If trans IsNot Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return lista

    End Function

    ''' <summary>
    ''' Writes into infoDados the number of filtered rows and their highest TSTAMP as an INT. With
    ''' no matching rows, nConta becomes 0 and nMaxTS becomes Nothing, because MAX over an empty set
    ''' is NULL.
    ''' </summary>
    Public Overloads Shared Sub InfoDados(ByRef infoDados As CacheInfoDados, filtro As FiltroRegiaoLocal, Optional trans As Object = Nothing, Optional useDB As eDatabases = eDatabases.Producao)

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(useDB)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder("
                SELECT	
                    COUNT(*) CONTA,   
                    CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS 
                FROM	
                    REGIOES_LOCAIS AS P ")
                MontaFiltros(filtro, sql, cmd, whereExists)
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If Not trans Is Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                If dr.Read() Then
                    ' COUNT(*) always returns one non-null row, so this check only guards. MAX_TS
                    ' is the column that can really be NULL.
                    If dr.Item("CONTA") IsNot DBNull.Value Then
                        infoDados.nConta = CType(dr.Item("CONTA"), Int32)
                    End If
                    If dr.Item("MAX_TS") IsNot DBNull.Value Then
                        infoDados.nMaxTS = CType(dr.Item("MAX_TS"), Int32?)
                    Else
                        infoDados.nMaxTS = Nothing
                    End If
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabREGIOES_LOCAISPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

    End Sub

#End Region

#Region " Salva "

    ''' <summary>
    ''' Inserts when obj._CodRegiaoLocal has no value and updates otherwise, then writes the same
    ''' change to the mirror table and reads back TSTAMP. Without trans it opens, commits or rolls
    ''' back its own transaction. With trans it leaves the commit and the rollback to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BORegiaoLocal, Optional ByVal trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As String
        Dim ex As ApplicationException = Nothing
        Dim insert As Boolean
        Dim vemDeTransacao As Boolean
        If trans Is Nothing Then
            vemDeTransacao = False
            Try
                cn = GetDBConnection(obj.Database)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            vemDeTransacao = True
            cn = trans.Connection
        End If

        Try
            If Not vemDeTransacao Then trans = cn.BeginTransaction

            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = cn
                    .Transaction = CType(trans, SqlClient.SqlTransaction)

                    ' SET XACT_ABORT ON makes a runtime error roll back the whole transaction. SQL
                    ' Server requires it for writes through a linked server inside a transaction.
                    If UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    If Not obj._CodRegiaoLocal.HasValue Then
                        insert = True
                        sql = "
                        INSERT INTO REGIOES_LOCAIS( 
                            COD_BAIRRO 
                            ,COD_REGIAO 
                        ) VALUES ( 
                            @COD_BAIRRO 
                            ,@COD_REGIAO 
                        ) "
                    Else
                        ' The update only matches while TSTAMP still holds the value that was
                        ' loaded. TSTAMP is read as CAST(... AS INT) and compared in that form here, so both
                        ' casts must stay in step.
                        sql = "
                        UPDATE 
                            REGIOES_LOCAIS 
                        SET 
                            COD_BAIRRO = @COD_BAIRRO 
                            ,COD_REGIAO = @COD_REGIAO 
                        WHERE	COD_REGIAO_LOCAL = @COD_REGIAO_LOCAL 
                        AND	    @TSTAMP = CAST([TSTAMP] AS INT) "
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' @COD_REGIAO_LOCAL is added only when the key has a value, so on insert it is
                    ' absent and the INSERT text does not use it.
                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = sql
                    ' Zero rows on the update means TSTAMP has changed or the row has gone since
                    ' the load. Exit Try passes through Finally, and ex is thrown after End Try. A
                    ' caller's transaction is not rolled back here.
                    If .ExecuteNonQuery() = 0 Then
                        ' registro alterado ou excluido
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabREGIOES_LOCAISSingular")))
                        If Not vemDeTransacao Then
                            trans.Rollback()
                            trans.Dispose()
                            trans = Nothing
                        End If
                        Exit Try
                    End If

                    If insert Then
                        ' esta sendo inserido, portanto eh preciso capturar o ID gerado
                        .Parameters.Clear()
                        ' @@IDENTITY returns the last identity value made on this connection in
                        ' any scope, including one made by a trigger.
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodRegiaoLocal = CType(cmd.ExecuteScalar(), Int32)
                        ' The mirror row gets the same COD_REGIAO_LOCAL explicitly, so the keys of
                        ' the two tables match.
                        sql = String.Format("
                        INSERT INTO {0}(
                            COD_BAIRRO, 
                            COD_REGIAO, 
                            COD_REGIAO_LOCAL 
                        ) VALUES ( 
                            @COD_BAIRRO 
                            ,@COD_REGIAO 
                            ,@COD_REGIAO_LOCAL 
                        ) ", TabelaDW)
                    Else
                        ' Clearing drops @TSTAMP, which the mirror update does not use;
                        ' ParametrosSqlCommand then adds the rest back.
                        .Parameters.Clear()
                        sql = String.Format("
                        UPDATE 
                            {0} 
                        SET 
                            COD_BAIRRO = @COD_BAIRRO 
                            ,COD_REGIAO = @COD_REGIAO 
                        WHERE	COD_REGIAO_LOCAL = @COD_REGIAO_LOCAL ", TabelaDW)
                    End If
                    ParametrosSqlCommand(cmd, obj)
                    cmd.CommandText = sql
                    ' Zero rows here means the mirror has no row with that key, and it is handled
                    ' like a concurrency failure.
                    If cmd.ExecuteNonQuery() = 0 Then
                        ' registro alterado ou excluido
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabREGIOES_LOCAISSingular")))
                        If Not vemDeTransacao Then
                            trans.Rollback()
                            trans.Dispose()
                            trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value.
                    .Parameters.Clear()
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM REGIOES_LOCAIS WHERE COD_REGIAO_LOCAL = @COD_REGIAO_LOCAL"
                    .Parameters.AddWithValue("@COD_REGIAO_LOCAL", obj._CodRegiaoLocal.Value)
                    obj._Tstamp = CInt(.ExecuteScalar())
                End With
            End Using

            If Not vemDeTransacao Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If

        Catch exsql As SqlClient.SqlException
            ' A duplicate-key error is reported as a repeated pair of neighbourhood and region,
            ' the two columns named in the message.
            If exsql.Number = SQL_CHAVE_DUPLICADA Or exsql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("werrojacadastradof"), ML.Valor("TabREGIOES_LOCAISSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRegioesLocaisColCOD_BAIRRO"), ML.Valor("frmRegioesLocaisColCOD_REGIAO"))), exsql)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exsql)
            End If
            If Not vemDeTransacao AndAlso trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already ended on the server, and
                ' calling Rollback on it would throw.
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            Throw ex
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exp)
            If Not vemDeTransacao AndAlso trans IsNot Nothing Then
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            Throw ex
        Finally
            ' On a failed insert the key may already be set from @@IDENTITY, as when the mirror
            ' insert fails. Resetting it makes a retry insert again instead of updating. _Tstamp
            ' is not reset.
            If insert AndAlso ex IsNot Nothing Then obj._CodRegiaoLocal = Nothing
            If Not vemDeTransacao Then ReleaseDBConnection(cn)
        End Try

        If Not ex Is Nothing Then
            Throw ex
        End If

    End Sub

#End Region

#Region " Remove "

    ''' <summary>
    ''' Deletes the row from REGIOES_LOCAIS and then from the mirror table, in one transaction. An
    ''' empty _CodRegiaoLocal makes .Value throw, and that is reported as a removal error. Unlike
    ''' Salva, both Catch blocks only store ex, which is thrown after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BORegiaoLocal, Optional ByVal trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As String
        Dim ex As ApplicationException = Nothing
        Dim vemDeTransacao As Boolean

        If trans Is Nothing Then
            vemDeTransacao = False
            Try
                cn = DBControl.GetDBConnection(obj.Database)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), excon)
            End Try
        Else
            vemDeTransacao = True
            cn = trans.Connection
        End If

        Try
            If Not vemDeTransacao Then trans = cn.BeginTransaction

            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = cn
                    .Transaction = CType(trans, SqlClient.SqlTransaction)

                    If UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sql = "
                    DELETE FROM 
                        REGIOES_LOCAIS 
                    WHERE
                        COD_REGIAO_LOCAL = @COD_REGIAO_LOCAL "

                    .Parameters.AddWithValue("@COD_REGIAO_LOCAL", obj._CodRegiaoLocal.Value)

                    .CommandText = sql
                    .ExecuteNonQuery()

                    ' The key is written into the text as integer digits, which is the form the
                    ' interpolation of a filled Integer? gives.
                    .CommandText = $"DELETE FROM {TabelaDW} WHERE COD_REGIAO_LOCAL = {obj._CodRegiaoLocal}"
                    .ExecuteNonQuery()

                End With
            End Using

            If Not vemDeTransacao Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If

        Catch exsql As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a delete blocked by rows that still reference this
            ' one, and it gets the dependency message.
            If exsql.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' restricao de FKs
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabREGIOES_LOCAISSingular")), exsql)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exsql)
            End If
            If Not vemDeTransacao AndAlso trans IsNot Nothing Then
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_LOCAISSingular")), exp)
            If Not vemDeTransacao AndAlso trans IsNot Nothing Then
                If trans.Connection IsNot Nothing Then trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
        End Try

        If Not vemDeTransacao Then ReleaseDBConnection(cn)

        If Not ex Is Nothing Then
            Throw ex
        End If

    End Sub

#End Region

#Region " Metodos Auxiliares "

    ''' <summary>
    ''' The first call appends WHERE and sets the flag; each later call appends AND. Because the
    ''' flag is ByRef, the state carries across MontaFiltros and the calling method.
    ''' </summary>
    Private Shared Sub ResolveWhere(stringBuilder As Text.StringBuilder, ByRef existeWhere As Boolean)

        If Not existeWhere Then
            stringBuilder.Append(" WHERE ")
            existeWhere = True
        Else
            stringBuilder.Append(" AND ")
        End If

    End Sub

    ''' <summary>
    ''' Adds a condition on alias P for each of the neighbourhood, region and link keys that are
    ''' set, and these combine with AND. Of city, state and country, only the first one set is
    ''' applied, because each of them returns. For example, CodCidade 5 with CodEstado 2 filters on
    ''' P.COD_CIDADE alone. A Nothing filtro adds nothing.
    ''' </summary>
    Private Shared Sub MontaFiltros(filtro As FiltroRegiaoLocal, ByRef stringBuilder As Text.StringBuilder, ByRef command As SqlClient.SqlCommand, ByRef existeWhere As Boolean)

        If filtro Is Nothing Then Return

        If filtro.CodBairro.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_BAIRRO = @CodBairro ")
            command.Parameters.AddWithValue("@CodBairro", filtro.CodBairro.Value)
        End If

        If filtro.CodRegiao.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_REGIAO = @CodRegiao ")
            command.Parameters.AddWithValue("@CodRegiao", filtro.CodRegiao.Value)
        End If

        If filtro.CodRegiaoLocal.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_REGIAO_LOCAL = @CodRegiaoLocal ")
            command.Parameters.AddWithValue("@CodRegiaoLocal", filtro.CodRegiaoLocal.Value)
        End If

        If filtro.CodCidade.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            ' P must have a COD_CIDADE column, which holds when P is BAIRROS as in
            ' CarregaListaFKCodRegiao.
            stringBuilder.Append("	P.COD_CIDADE = @CodCidade ")
            command.Parameters.AddWithValue("@CodCidade", filtro.CodCidade.Value)
            Return
        End If

        If filtro.CodEstado.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            ' When the query already joins CIDADES as C, the state is tested on C directly.
            ' Otherwise it goes through a subquery of the neighbourhoods in that state.
            If stringBuilder.ToString.Contains("CIDADES AS C") Or stringBuilder.ToString.Contains("CIDADES C") Then
                stringBuilder.Append("	C.COD_ESTADO = @CodEstado ")
            Else
                stringBuilder.Append("
                    P.COD_BAIRRO IN ( 
                         SELECT BAIRROS.COD_BAIRRO 
                         FROM BAIRROS 
                             INNER JOIN CIDADES ON BAIRROS.COD_CIDADE = CIDADES.COD_CIDADE 
                         WHERE CIDADES.COD_ESTADO = @CodEstado ) ")
            End If
            command.Parameters.AddWithValue("@CodEstado", filtro.CodEstado.Value)
            Return
        End If

        If filtro.CodPais.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            ' The checks search the whole query built so far. E is used if it is joined, otherwise
            ' C through a subquery of states, otherwise a subquery of neighbourhoods.
            If stringBuilder.ToString.Contains("ESTADOS AS E") Or stringBuilder.ToString.Contains("ESTADOS E") Then
                stringBuilder.Append("	E.COD_PAIS = @CodPais ")
            ElseIf stringBuilder.ToString.Contains("CIDADES AS C") Or stringBuilder.ToString.Contains("CIDADES C") Then
                stringBuilder.Append("	C.COD_ESTADO IN ( SELECT COD_ESTADO FROM ESTADOS WHERE COD_PAIS = @CodPais ) ")
            Else
                stringBuilder.Append("
                    P.COD_BAIRRO IN ( 
                         SELECT BAIRROS.COD_BAIRRO 
                         FROM BAIRROS 
                             INNER JOIN CIDADES ON BAIRROS.COD_CIDADE = CIDADES.COD_CIDADE 
                             INNER JOIN ESTADOS ON CIDADES.COD_ESTADO = ESTADOS.COD_ESTADO 
                         WHERE ESTADOS.COD_PAIS = @CodPais ) ")
            End If
            command.Parameters.AddWithValue("@CodPais", filtro.CodPais.Value)
        End If

    End Sub

    ''' <summary>
    ''' Has exactly one SELECT keyword, on which the Replace in CarregaLista relies. The alias P is
    ''' used by the filters. TSTAMP is cast to INT so it fits obj._Tstamp and matches the cast
    ''' compared in Salva.
    ''' </summary>
    Private Shared Function SqlSelect() As String
        Return "
        SELECT  
            COD_BAIRRO
            ,COD_REGIAO 
            ,COD_REGIAO_LOCAL 
            ,CAST([TSTAMP] AS INT) AS [TSTAMP] 
        FROM
            REGIOES_LOCAIS P "
    End Function

    ''' <summary>
    ''' Copies each column by the name SqlSelect gives it, and turns DBNull into Nothing. Any reader
    ''' passed in must carry all four columns.
    ''' </summary>
    Private Shared Sub CarregaDR(ByVal dataReader As SqlClient.SqlDataReader, ByRef obj As BORegiaoLocal)

        If Not dataReader("COD_BAIRRO") Is DBNull.Value Then obj._CodBairro = dataReader("COD_BAIRRO") Else obj._CodBairro = Nothing
        If Not dataReader("COD_REGIAO") Is DBNull.Value Then obj._CodRegiao = dataReader("COD_REGIAO") Else obj._CodRegiao = Nothing
        If Not dataReader("COD_REGIAO_LOCAL") Is DBNull.Value Then obj._CodRegiaoLocal = dataReader("COD_REGIAO_LOCAL") Else obj._CodRegiaoLocal = Nothing
        If Not dataReader("TSTAMP") Is DBNull.Value Then obj._Tstamp = dataReader("TSTAMP") Else obj._Tstamp = Nothing

    End Sub

    ''' <summary>
    ''' A missing neighbourhood or region is sent as DBNull with an explicit SqlDbType.Int, so the
    ''' null parameter still has a defined type.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef command As SqlClient.SqlCommand, ByVal obj As BORegiaoLocal)

        With command
            If obj._CodRegiaoLocal.HasValue Then .Parameters.AddWithValue("@COD_REGIAO_LOCAL", obj._CodRegiaoLocal.Value)

            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters("@COD_BAIRRO").Value = DBNull.Value
            End If

            If obj._CodRegiao.HasValue Then
                .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
            Else
                .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                .Parameters("@COD_REGIAO").Value = DBNull.Value
            End If

        End With

    End Sub

    ''' <summary>
    ''' Replaces the children of the late-bound tree node nodoPai. Level 1 lists regions, level 2
    ''' lists the cities of region codPai, and level 3 lists the neighbourhoods of city codPai. Each
    ''' child gets the code as Tag and Name. A child whose FILHOS is non-zero also gets a "..."
    ''' placeholder child. regioes is a comma-separated list of region codes; when it is not empty
    ''' it limits level 1 and checks every node added.
    ''' </summary>
    Public Shared Sub CarregaNodoRegioes(nodoPai As Object, codPai As Integer?, nivel As Integer?, regioes As String, codPessoa As Integer?)

        Dim myConnection As SqlClient.SqlConnection = Nothing
        Dim mySqlString As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim myNode As TreeNode

        Try
            myConnection = DBControl.GetDBConnection(eDatabases.Producao)
        Catch exCon As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISSingular")), exCon)
        End Try

        ' The connection is already open, so it is released before this exception is thrown.
        If Not nivel.HasValue Then
            DBControl.ReleaseDBConnection(myConnection)
            Throw New Exception($"{ML.Valor("TabREGIOES_LOCAISSingular")}, Nível do Nodo não informado. ")
        End If

        Try
            Using myCommand As New SqlClient.SqlCommand
                mySqlString = New Text.StringBuilder

                ' A level outside 1 to 3 leaves the command text empty, and the reader call then
                ' fails and is reported as a load error.
                Select Case nivel.Value
                    Case 1
                        mySqlString.Append(" SELECT	")
                        mySqlString.Append(" R.COD_REGIAO AS CODIGO, R.NOME AS DESCRICAO, COUNT(DISTINCT B.COD_CIDADE) AS FILHOS	")
                        mySqlString.Append(" FROM BAIRROS B	")
                        mySqlString.Append("	INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        mySqlString.Append("	INNER JOIN REGIOES_LOCAIS RL ON RL.COD_BAIRRO = B.COD_BAIRRO ")
                        mySqlString.Append("	INNER JOIN REGIOES R ON R.COD_REGIAO = RL.COD_REGIAO ")
                        ' In VB, a Nothing string compares equal to String.Empty, so a Nothing
                        ' regioes is handled as an empty list.
                        If regioes <> String.Empty Then
                            Dim nomesParametros As New List(Of String)
                            ' Each part becomes its own parameter: "3, 7" gives @REGIAO0 = 3 and
                            ' @REGIAO1 = 7, and then "IN ( @REGIAO0, @REGIAO1 )". A part that is
                            ' not numeric makes Integer.Parse throw, which is reported as a load
                            ' error.
                            For Each parte As String In regioes.Split(","c)
                                Dim nomeParametro As String = $"@REGIAO{nomesParametros.Count}"
                                myCommand.Parameters.AddWithValue(nomeParametro, Integer.Parse(parte.Trim()))
                                nomesParametros.Add(nomeParametro)
                            Next
                            mySqlString.Append($"	WHERE RL.COD_REGIAO IN ( {String.Join(", ", nomesParametros)} ) ")
                        End If
                        mySqlString.Append("	GROUP BY R.COD_REGIAO, R.NOME ")
                        mySqlString.Append("	ORDER BY R.NOME ")
                    Case 2
                        mySqlString.Append(" SELECT	")
                        mySqlString.Append(" C.COD_CIDADE AS CODIGO, C.NOME AS DESCRICAO, COUNT(C.COD_CIDADE) AS FILHOS	")
                        mySqlString.Append(" FROM REGIOES_LOCAIS RL	")
                        mySqlString.Append("	LEFT OUTER JOIN BAIRROS B ON B.COD_BAIRRO = RL.COD_BAIRRO ")
                        mySqlString.Append("	LEFT OUTER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        mySqlString.Append("	WHERE RL.COD_REGIAO = @COD_REGIAO ")
                        myCommand.Parameters.AddWithValue("@COD_REGIAO", codPai.Value)
                        ' The extra narrowing to the person's city happens only when both
                        ' codPessoa and regioes are given.
                        If codPessoa.HasValue AndAlso regioes <> String.Empty Then
                            mySqlString.Append("	AND C.COD_CIDADE =  ")
                            mySqlString.Append("	       (SELECT C.COD_CIDADE FROM PESSOAS P ")
                            mySqlString.Append("	        INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                            mySqlString.Append("	        INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                            mySqlString.Append("         WHERE P.COD_PESSOA = @COD_PESSOA )	")
                            myCommand.Parameters.AddWithValue("@COD_PESSOA", codPessoa.Value)
                        End If
                        mySqlString.Append("	GROUP BY C.COD_CIDADE, C.NOME ")
                        mySqlString.Append("	ORDER BY C.NOME ")
                    Case 3
                        mySqlString.Append(" SELECT	")
                        mySqlString.Append(" B.COD_BAIRRO AS CODIGO, B.NOME AS DESCRICAO, 0 AS FILHOS	")
                        mySqlString.Append(" FROM REGIOES_LOCAIS RL	")
                        mySqlString.Append("	LEFT OUTER JOIN BAIRROS B ON B.COD_BAIRRO = RL.COD_BAIRRO ")
                        mySqlString.Append("	LEFT OUTER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        mySqlString.Append("	WHERE C.COD_CIDADE = @COD_CIDADE ")
                        myCommand.Parameters.AddWithValue("@COD_CIDADE", codPai.Value)
                        ' Level 1 nodes take the region code as their Name, so the grandparent's
                        ' Name restricts the neighbourhoods to that region. For example, a parent
                        ' named "4" adds "AND RL.COD_REGIAO = 4".
                        If nodoPai IsNot Nothing AndAlso nodoPai.Parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(nodoPai.Parent.Name) Then
                            mySqlString.Append($"	AND RL.COD_REGIAO = {Integer.Parse(nodoPai.Parent.Name)} ")
                        End If
                        mySqlString.Append("	GROUP BY B.COD_BAIRRO, B.NOME ")
                        mySqlString.Append("	ORDER BY B.NOME ")
                End Select
                myCommand.CommandText = mySqlString.ToString()
                myCommand.Connection = myConnection
                dr = myCommand.ExecuteReader()
                ' Clearing removes the old children, including any "..." placeholder, before the
                ' fresh rows are added.
                nodoPai.Nodes.Clear()
                While dr.Read()
                    myNode = nodoPai.Nodes.Add(dr("CODIGO"), dr("DESCRICAO"))
                    myNode.Tag = dr("CODIGO")
                    myNode.Name = dr("CODIGO")
                    ' Level 3 always returns 0 for FILHOS, so neighbourhood nodes never get a
                    ' placeholder.
                    If dr("FILHOS") <> 0 Then myNode.Nodes.Add("...")
                    If regioes <> String.Empty Then myNode.Checked = True
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch excommand As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabREGIOES_LOCAISPlural")), excommand)
        End Try

        DBControl.ReleaseDBConnection(myConnection)

        If ex IsNot Nothing Then Throw ex

    End Sub

    ''' <summary>
    ''' Appends to regioes the region of every link whose neighbourhood lies in the same city as the
    ''' person. The result is in the ", "-separated form that CarregaNodoRegioes splits. For
    ''' example, "" with rows 3 and 7 becomes "3, 7", and "1" becomes "1, 3, 7". There is no
    ''' DISTINCT, so a region linked to several neighbourhoods of that city appears more than once.
    ''' </summary>
    Public Shared Sub MontaFiltroRegioesPessoa(codPessoa As Integer, ByRef regioes As String)

        Dim myConnection As SqlClient.SqlConnection = Nothing
        Dim mySqlString As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            myConnection = DBControl.GetDBConnection(eDatabases.Producao)
        Catch exCon As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_LOCAISPlural")), exCon)
        End Try


        Try
            Using myCommand As New SqlClient.SqlCommand
                mySqlString = New Text.StringBuilder
                mySqlString.Append(" SELECT RL.COD_REGIAO AS REGIAO FROM REGIOES_LOCAIS RL	")
                mySqlString.Append(" INNER JOIN BAIRROS B ON RL.COD_BAIRRO = B.COD_BAIRRO	")
                ' When the person has no matching row, the subquery yields NULL, no rows come
                ' back, and regioes is left as it was.
                mySqlString.Append(" WHERE B.COD_CIDADE =	")
                mySqlString.Append(" (  SELECT C.COD_CIDADE FROM PESSOAS	P ")
                mySqlString.Append("    INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO	")
                mySqlString.Append("    INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE	")
                mySqlString.Append("    WHERE P.COD_PESSOA = @COD_PESSOA )	")

                myCommand.Parameters.AddWithValue("@COD_PESSOA", codPessoa)

                myCommand.CommandText = mySqlString.ToString()
                myCommand.Connection = myConnection
                dr = myCommand.ExecuteReader()
                ' A failure while reading is stored in ex, and the reader is still closed normally
                ' after this inner Try.
                Try
                    While dr.Read
                        If regioes = String.Empty Then
                            regioes = $"{dr("REGIAO")}"
                        Else
                            regioes = $"{regioes}, {dr("REGIAO")}"
                        End If
                    End While
                Catch exp As Exception
                    ex = New ApplicationException(String.Format(ML.Valor("Não foram encontradas Regioes. Contate o suporte."), ML.Valor("TabREGIOES_LOCAISPlural")), exp)
                End Try
                dr.Close()
                dr = Nothing
            End Using
        Catch excommand As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabREGIOES_LOCAISPlural")), excommand)
        End Try

        DBControl.ReleaseDBConnection(myConnection)

        If ex IsNot Nothing Then Throw ex

    End Sub

#End Region
End Class
