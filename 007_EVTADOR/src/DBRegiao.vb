Imports TeldeRex

''' <summary>
''' Static data access for REGIOES. Every method that takes trans uses the caller's connection and
''' transaction and never releases or commits them. Without trans it opens its own connection and
''' releases it before returning or throwing.
''' </summary>
Public Class DBRegiao

#Region " Carrega "

    ''' <summary>
    ''' Loads one region by its key into obj. Returns False and leaves obj unchanged when no row
    ''' matches.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BORegiao, ByVal codRegiao As Int32, Optional ByVal trans As Object = Nothing) As Boolean
        Return CopiaPrimeira(CarregaLista(New FiltroRegiao With {.CodRegiao = codRegiao}, 0, trans, obj.Database), obj)
    End Function

    ''' <summary>
    ''' Looks up the region by its central and name, the alternate key.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BORegiao, ByVal codCentral As Int32?, ByVal nome As String, Optional ByVal trans As Object = Nothing) As Boolean
        Return CopiaPrimeira(CarregaLista(New FiltroRegiao With {.CodCentral = codCentral, .Nome = nome}, 0, trans, obj.Database), obj)
    End Function

    Private Shared Function CopiaPrimeira(lista As List(Of BORegiao), obj As BORegiao) As Boolean
        If lista.Count = 0 Then Return False
        obj._CodCentral = lista(0)._CodCentral
        obj._CodRegiao = lista(0)._CodRegiao
        obj._Nome = lista(0)._Nome
        obj._Tstamp = lista(0)._Tstamp
        Return True
    End Function

#End Region

#Region " CarregaLista "

    ''' <summary>
    ''' Regions matching filtro ordered by name, as ListItems whose value is the region code,
    ''' leaving out the codes in excecoes.
    ''' </summary>
    Public Shared Function CarregaListaAK1Excecao(filtro As FiltroRegiao, excecoes As List(Of Int32), Optional maxReg As Int32 = 0, Optional trans As Object = Nothing) As List(Of SyleNia.ListItem)
        Return CarregaLista(filtro, maxReg, trans, eDatabases.Producao, excecoes).Select(Function(r) New SyleNia.ListItem(r.Nome, CStr(r.CodRegiao))).ToList()
    End Function

    ''' <summary>
    ''' Regions matching filtro ordered by name. A maxReg of 0 or less means no row limit.
    ''' </summary>
    Public Shared Function CarregaLista(filtro As FiltroRegiao, Optional maxReg As Int32 = 0, Optional trans As Object = Nothing, Optional useDB As eDatabases = eDatabases.Producao, Optional excecoes As List(Of Int32) = Nothing) As List(Of BORegiao)

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim whereExists As Boolean = False
        Dim lista As New List(Of BORegiao)

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(useDB)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOESSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder("SELECT ")
                If maxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", maxReg.ToString())
                End If
                sql.Append("P.COD_REGIAO, P.COD_CENTRAL, P.NOME, CAST(P.[TSTAMP] AS INT) AS [TSTAMP] FROM REGIOES P ")
                MontaFiltros(filtro, sql, cmd, whereExists)
                ' The ids are Int32, so joining them into the SQL text yields only digits and
                ' commas.
                If excecoes?.Count > 0 Then
                    ResolveWhere(sql, whereExists)
                    sql.Append($" P.COD_REGIAO NOT IN ( {String.Join(",", excecoes)} )")
                End If
                sql.Append(" ORDER BY P.NOME ")
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If trans IsNot Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim obj As New BORegiao With {.Database = useDB}
                    If Not dr("COD_REGIAO") Is DBNull.Value Then obj._CodRegiao = dr("COD_REGIAO") Else obj._CodRegiao = Nothing
                    If Not dr("COD_CENTRAL") Is DBNull.Value Then obj._CodCentral = dr("COD_CENTRAL") Else obj._CodCentral = Nothing
                    If Not dr("NOME") Is DBNull.Value Then obj._Nome = dr("NOME") Else obj._Nome = String.Empty
                    If Not dr("TSTAMP") Is DBNull.Value Then obj._Tstamp = dr("TSTAMP") Else obj._Tstamp = Nothing
                    lista.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch exp As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabREGIOESPlural")), exp)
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
    ''' One row per region and base, with the region's code and name and the base's code and name
    ''' (COD_REGIAO, NOME, COD_BASE, BASE). A region without bases gives one row with the base
    ''' columns NULL.
    ''' </summary>
    Public Shared Function CarregaDTRegioesBases(filtro As FiltroRegiao, Optional maxReg As Int32 = 0, Optional trans As Object = Nothing) As DataTable

        Dim cn As SqlClient.SqlConnection
        Dim sql As Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim whereExists As Boolean = False
        Dim dt As New DataTable

        If trans Is Nothing Then
            Try
                cn = GetDBConnection(eDatabases.Producao)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOESSingular")), excon)
            End Try
        Else
            cn = trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                sql = New Text.StringBuilder("SELECT ")
                If maxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", maxReg.ToString())
                End If
                sql.Append("P.COD_REGIAO, P.NOME, B.COD_BASE, B.NOME AS BASE FROM REGIOES P LEFT JOIN BASES B ON B.COD_REGIAO = P.COD_REGIAO ")
                MontaFiltros(filtro, sql, cmd, whereExists)
                sql.Append(" ORDER BY P.NOME, B.NOME ")
                cmd.CommandText = sql.ToString()
                cmd.Connection = cn
                If trans IsNot Nothing Then
                    cmd.Transaction = CType(trans, SqlClient.SqlTransaction)
                End If
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabREGIOESPlural")), exp)
        End Try

        If trans Is Nothing Then
            ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return dt

    End Function

#End Region

#Region " Salva e Remove "

    ''' <summary>
    ''' Inserts when obj has no key and updates otherwise, while TSTAMP still holds the value that
    ''' was loaded. Without trans it begins its own transaction and commits or rolls it back.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BORegiao, Optional ByVal trans As Object = Nothing)
        Dim regiao As BORegiao = obj
        Grava(regiao, trans, "WErroDuranteGravacaoDa",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@COD_CENTRAL", regiao._CodCentral.Value)
                cmd.Parameters.AddWithValue("@NOME", regiao._Nome)
                If Not regiao._CodRegiao.HasValue Then
                    cmd.CommandText = "INSERT INTO REGIOES (COD_CENTRAL, NOME) VALUES (@COD_CENTRAL, @NOME)"
                Else
                    cmd.CommandText = "UPDATE REGIOES SET COD_CENTRAL = @COD_CENTRAL, NOME = @NOME WHERE COD_REGIAO = @COD_REGIAO AND @TSTAMP = CAST([TSTAMP] AS INT)"
                    cmd.Parameters.AddWithValue("@COD_REGIAO", regiao._CodRegiao.Value)
                    cmd.Parameters.AddWithValue("@TSTAMP", regiao._Tstamp.Value)
                End If
                ' Zero rows means the row was changed or deleted after it was loaded.
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabREGIOESSingular")))
                End If
                If Not regiao._CodRegiao.HasValue Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    regiao._CodRegiao = CType(cmd.ExecuteScalar(), Int32)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM REGIOES WHERE COD_REGIAO = @COD_REGIAO"
                cmd.Parameters.AddWithValue("@COD_REGIAO", regiao._CodRegiao.Value)
                regiao._Tstamp = CInt(cmd.ExecuteScalar())
            End Sub)
    End Sub

    Public Shared Sub Remove(ByRef obj As BORegiao, Optional ByVal trans As Object = Nothing)
        Dim regiao As BORegiao = obj
        Grava(regiao, trans, "WErroDuranteRemocaoDa",
            Sub(cmd)
                cmd.CommandText = "DELETE FROM REGIOES WHERE COD_REGIAO = @COD_REGIAO"
                cmd.Parameters.AddWithValue("@COD_REGIAO", regiao._CodRegiao.Value)
                cmd.ExecuteNonQuery()
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs acao on trans, or on a transaction of its own. A duplicate name (2601, 2627) and rows
    ''' still pointing at the region (547) get their own messages.
    ''' </summary>
    Private Shared Sub Grava(obj As BORegiao, trans As Object, msgErro As String, acao As Action(Of SqlClient.SqlCommand))
        Dim cn As SqlClient.SqlConnection
        Dim ex As ApplicationException = Nothing
        Dim vemDeTransacao As Boolean = trans IsNot Nothing

        If vemDeTransacao Then
            cn = trans.Connection
        Else
            Try
                cn = GetDBConnection(obj.Database)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOESSingular")), excon)
            End Try
            trans = cn.BeginTransaction
        End If

        Try
            Using cmd As New SqlClient.SqlCommand With {.Connection = cn, .Transaction = CType(trans, SqlClient.SqlTransaction)}
                acao(cmd)
            End Using
            If Not vemDeTransacao Then trans.Commit()
        Catch exp As Exception
            If Not vemDeTransacao AndAlso trans.Connection IsNot Nothing Then trans.Rollback()
            Dim exsql As SqlClient.SqlException = TryCast(exp, SqlClient.SqlException)
            If TypeOf exp Is ApplicationException Then
                ex = CType(exp, ApplicationException)
            ElseIf exsql IsNot Nothing AndAlso (exsql.Number = SQL_CHAVE_DUPLICADA OrElse exsql.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabREGIOESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmRegioesColCOD_CENTRAL"), ML.Valor("frmRegioesColNOME"))), exsql)
            ElseIf exsql IsNot Nothing AndAlso exsql.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabREGIOESSingular")), exsql)
            Else
                ex = New ApplicationException(String.Format(ML.Valor(msgErro), ML.Valor("TabREGIOESSingular")), exp)
            End If
        End Try

        If Not vemDeTransacao Then ReleaseDBConnection(cn)

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

#End Region

#Region " Metodos Auxiliares "

    Private Shared Sub ResolveWhere(stringBuilder As Text.StringBuilder, ByRef existeWhere As Boolean)
        If Not existeWhere Then
            stringBuilder.Append(" WHERE ")
            existeWhere = True
        Else
            stringBuilder.Append(" AND ")
        End If
    End Sub

    ''' <summary>
    ''' Adds a condition against alias P for each field set in filtro. A Nome holding % or _ is
    ''' matched with LIKE, any other must match exactly. CodPessoa keeps the regions linked to that
    ''' person.
    ''' </summary>
    Private Shared Sub MontaFiltros(filtro As FiltroRegiao, ByRef stringBuilder As Text.StringBuilder, ByRef command As SqlClient.SqlCommand, ByRef existeWhere As Boolean)

        If filtro Is Nothing Then Return

        If filtro.CodCentral.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_CENTRAL = @CodCentral ")
            command.Parameters.AddWithValue("@CodCentral", filtro.CodCentral.Value)
        End If

        If filtro.CodRegiao.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_REGIAO = @CodRegiao ")
            command.Parameters.AddWithValue("@CodRegiao", filtro.CodRegiao.Value)
        End If

        If Not String.IsNullOrWhiteSpace(filtro.Nome) Then
            ResolveWhere(stringBuilder, existeWhere)
            If filtro.Nome.Contains("%") Or filtro.Nome.Contains("_") Then
                stringBuilder.Append("	P.NOME LIKE @Nome ")
            Else
                stringBuilder.Append("	P.NOME = @Nome ")
            End If
            command.Parameters.AddWithValue("@Nome", filtro.Nome)
        End If

        If filtro.Timestamp.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	CAST(P.[TSTAMP] AS INT) = @Timestamp ")
            command.Parameters.AddWithValue("@Timestamp", filtro.Timestamp.Value)
        End If

        If filtro.CodPessoa.HasValue Then
            ResolveWhere(stringBuilder, existeWhere)
            stringBuilder.Append("	P.COD_REGIAO IN ( SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa ) ")
            command.Parameters.AddWithValue("@CodPessoa", filtro.CodPessoa.Value)
        End If

    End Sub

#End Region

End Class
