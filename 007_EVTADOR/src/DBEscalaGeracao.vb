' Reads and writes rows of the ESCALAS_GERACAO table for BOEscalaGeracao objects. It also collects
' the observations and allocations that belong to the scales of one generation. Reads take the
' column list from SqlSelect, add an optional WHERE clause built by MontaFiltros from a
' FiltroEscalaGeracao, and use CarregaDR to copy each row into the object's fields. Salva inserts
' or updates depending on whether the key is set, and Remove deletes a generation together with
' its logs, observations, allocations and scales. Every data method accepts an optional
' transaction: when one is given, its connection is borrowed and the caller keeps commit, rollback
' and release; otherwise the method takes its own connection and, for writes, its own transaction.
Imports TeldeRex

Public Class DBEscalaGeracao

    Friend BOEscalaGeracao As Object

#Region "Implementação de Cache"

    ''' <summary>
    ''' Returns the observations chosen by the caller's filter whose scale belongs to the given
    ''' generation. It loads the generation's scales, records their codes in a dictionary used only
    ''' as a set (every value is Nothing), then loads the observations and keeps those whose
    ''' CodEscala is in that set. Example: if generation 7 owns scales 10 and 11 and the filter
    ''' yields observations for scales 10, 11 and 12, only those for 10 and 11 are returned.
    ''' </summary>
    Public Shared Function CarregaArrayCacheObservacoes(_Geracao As BOEscalaGeracao, theFiltroEscalasObservacao As FiltroEscalaObservacao) As BOEscalaObservacao()

        '-------------------------------------------------------------------------
        ' Carrega array de observações das escalas da geração informada
        ' parametro recebido é um BOEscalaGeracao
        '-------------------------------------------------------------------------

        Dim x As Integer
        Dim y As Integer

        Dim theFiltroEscalas As New FiltroEscala
        Dim theEscalas As BOEscala()
        Dim theEscalasObservacao As BOEscalaObservacao()

        ' Keyed by scale code so each membership test is a lookup and not a scan; Add throws
        ' ArgumentException if two loaded scales share a code, so scale codes must be unique
        ' within the generation.
        Dim dicCacheEscala As New SortedDictionary(Of Integer, BOEscala)

        Dim arlRetorno As New ArrayList

        ' Only the generation code is set on this filter, so every scale of the generation is
        ' loaded.
        theFiltroEscalas.CodGeracao = _Geracao.CodEscalasGeracao
        theEscalas = BOEscala.CarregaArray(theFiltroEscalas, _Geracao, 0, Nothing)

        ' For an empty array LBound is 0 and UBound is -1, so the loop does not run, no code
        ' enters the set, and the method returns an empty array.
        For x = LBound(theEscalas) To UBound(theEscalas)
            dicCacheEscala.Add(theEscalas(x).CodEscalas.Value, Nothing)
        Next

        ' The caller's filter decides which observations are read from the database; the
        ' generation test below is applied on top of it in memory.
        theEscalasObservacao = DBEscalaObservacao.CarregaArray(theFiltroEscalasObservacao, _Geracao, 0, Nothing)

        For y = LBound(theEscalasObservacao) To UBound(theEscalasObservacao)

            ' CodEscala is nullable; .Value throws if an observation has no scale code.
            If dicCacheEscala.ContainsKey(theEscalasObservacao(y).CodEscala.Value) Then
                arlRetorno.Add(theEscalasObservacao(y))
            End If

        Next

        ' ArrayList.ToArray with an element type builds a typed array, which CType then casts to
        ' BOEscalaObservacao().
        Return CType(arlRetorno.ToArray(GetType(BOEscalaObservacao)), BOEscalaObservacao())

    End Function

    ''' <summary>
    ''' Uses the same two steps as CarregaArrayCacheObservacoes but for allocations: it puts the
    ''' generation's scale codes in a set, loads allocations, and keeps those whose CodEscalas is in
    ''' the set. The allocation filter is a new FiltroEscalaAlocacao with no criteria set here, so
    ''' only the in-memory membership test decides which allocations are returned.
    ''' </summary>
    Public Shared Function CarregaArrayCacheAlocacoes(_Geracao As BOEscalaGeracao) As BOEscalaAlocacao()

        '-------------------------------------------------------------------------
        ' Carrega array de alocações das escalas da geração informada
        ' parametro recebido é um BOEscalaGeracao
        '-------------------------------------------------------------------------

        Dim x As Integer
        Dim y As Integer

        Dim theFiltroEscalas As New FiltroEscala
        Dim theFiltroAlocacao As New FiltroEscalaAlocacao
        Dim theEscalas As BOEscala()
        Dim theEscalasAlocacao As BOEscalaAlocacao()

        Dim dicCacheEscala As New SortedDictionary(Of Integer, BOEscala)

        Dim arlRetorno As New ArrayList

        theFiltroEscalas.CodGeracao = _Geracao.CodEscalasGeracao
        theEscalas = BOEscala.CarregaArray(theFiltroEscalas, _Geracao, 0, Nothing)

        For x = LBound(theEscalas) To UBound(theEscalas)
            ' A repeated scale code would make Add throw and abort the whole load.
            dicCacheEscala.Add(theEscalas(x).CodEscalas.Value, Nothing)
        Next

        theEscalasAlocacao = DBEscalaAlocacao.CarregaArray(theFiltroAlocacao, _Geracao, 0, Nothing)

        For y = LBound(theEscalasAlocacao) To UBound(theEscalasAlocacao)

            ' Matching is by scale code only; an allocation whose CodEscalas has no value throws
            ' on .Value.
            If dicCacheEscala.ContainsKey(theEscalasAlocacao(y).CodEscalas.Value) Then
                arlRetorno.Add(theEscalasAlocacao(y))
            End If

        Next

        Return CType(arlRetorno.ToArray(GetType(BOEscalaAlocacao)), BOEscalaAlocacao())

    End Function

#End Region

    ' Carrega objeto BOEscalaGeracao 
    Overloads Shared Function Carrega(ByRef obj As BOEscalaGeracao, ByVal CodEscalasGeracao As Integer, _
                                      Optional ByVal Trans As Object = Nothing) As Boolean

        ' Fills obj from the row whose key is CodEscalasGeracao and returns True. When no row
        ' matches, obj is left unchanged and False is returned.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        'Pega uma conexão com o BD
        If Trans Is Nothing Then
            ' Without a transaction, a connection to obj.CurrentDB is taken here and released at
            ' the end. With one, its connection is borrowed through late binding, since Trans is
            ' typed Object, and is left open for the caller.
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            sb = New Text.StringBuilder()
            ' SqlSelect ends with a space after the table name, so the WHERE clause can be
            ' appended directly.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_ESCALAS_GERACAO", CodEscalasGeracao)
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                ' Only the first row is read; the key is expected to match at most one row.
                If dr.Read Then
                    bRetorno = True
                    DBEscalaGeracao.CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' A query error is held instead of thrown at once, so the connection below is released
            ' first; the reader is closed through DBControl because it may still be open.
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        ' The wrapped error is rethrown only after cleanup, so callers always receive an
        ' ApplicationException with the SQL error as inner exception.
        If oException IsNot Nothing Then Throw oException

        Return bRetorno

    End Function

    ' Carrega um array de objetos BOEscalaGeracao
    Overloads Shared Function CarregaArray(ByVal Filtro As FiltroEscalaGeracao, Optional ByVal nMaxReg As Integer = 0, _
                                           Optional ByVal Trans As Object = Nothing) As BOEscalaGeracao()

        ' Returns every row matching Filtro, or all rows when Filtro is Nothing or sets no
        ' criteria, limited to nMaxReg rows when that is positive. Without a transaction it
        ' connects to eDatabases.Producao, whereas Carrega, Salva and Remove use obj.CurrentDB.
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oBO As BOEscalaGeracao
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arl As New ArrayList

        'Pega uma conexão com o BD
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("EscalaGeracao: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New Text.StringBuilder
                sb.Append(SqlSelect())

                ' aplica limitador de MaxReg
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' Must run after the TOP replacement and before CommandText is set, because it
                ' appends conditions to sb and adds parameters to oCmd.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                Do While dr.Read()
                    ' A new object per row, so the returned elements share no state.
                    oBO = New BOEscalaGeracao
                    DBEscalaGeracao.CarregaDR(dr, oBO)
                    arl.Add(oBO)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do array de EscalaGeracao. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If oException IsNot Nothing Then Throw oException

        ' With no matching rows the result is an empty array, not Nothing.
        Return CType(arl.ToArray(GetType(BOEscalaGeracao)), BOEscalaGeracao())

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaGeracao, ByRef sb As Text.StringBuilder, _
                ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

        If Filtro.AnoMes.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	ANO_MES = @AnoMes ")
            oCmd.Parameters.AddWithValue("@AnoMes", Filtro.AnoMes.Value)
        End If

        If Filtro.AnoMesI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	ANO_MES >= @AnoMesI ")
            oCmd.Parameters.AddWithValue("@AnoMesI", Filtro.AnoMesI.Value)
        End If

        If Filtro.AnoMesF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	ANO_MES <= @AnoMesF ")
            oCmd.Parameters.AddWithValue("@AnoMesF", Filtro.AnoMesF.Value)
        End If

        ' The key columns follow the same pattern, so CodEscalasGeracaoI and CodEscalasGeracaoF
        ' can select a range of generations.
        If Filtro.CodEscalasGeracao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO = @CodEscalasGeracao ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracao", Filtro.CodEscalasGeracao.Value)
        End If

        If Filtro.CodEscalasGeracaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO >= @CodEscalasGeracaoI ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracaoI", Filtro.CodEscalasGeracaoI.Value)
        End If

        If Filtro.CodEscalasGeracaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO <= @CodEscalasGeracaoF ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracaoF", Filtro.CodEscalasGeracaoF.Value)
        End If

        If Filtro.CodStatusGeracao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_STATUS_GERACAO = @CodStatusGeracao ")
            oCmd.Parameters.AddWithValue("@CodStatusGeracao", Filtro.CodStatusGeracao.Value)
        End If

        If Filtro.CodStatusGeracaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_STATUS_GERACAO >= @CodStatusGeracaoI ")
            oCmd.Parameters.AddWithValue("@CodStatusGeracaoI", Filtro.CodStatusGeracaoI.Value)
        End If

        If Filtro.CodStatusGeracaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_STATUS_GERACAO <= @CodStatusGeracaoF ")
            oCmd.Parameters.AddWithValue("@CodStatusGeracaoF", Filtro.CodStatusGeracaoF.Value)
        End If

        If Filtro.CodUsuarioResponsavel.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_USUARIO_RESPONSAVEL = @CodUsuarioResponsavel ")
            oCmd.Parameters.AddWithValue("@CodUsuarioResponsavel", Filtro.CodUsuarioResponsavel.Value)
        End If

        If Filtro.CodUsuarioResponsavelI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_USUARIO_RESPONSAVEL >= @CodUsuarioResponsavelI ")
            oCmd.Parameters.AddWithValue("@CodUsuarioResponsavelI", Filtro.CodUsuarioResponsavelI.Value)
        End If

        If Filtro.CodUsuarioResponsavelF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_USUARIO_RESPONSAVEL <= @CodUsuarioResponsavelF ")
            oCmd.Parameters.AddWithValue("@CodUsuarioResponsavelF", Filtro.CodUsuarioResponsavelF.Value)
        End If

        If Filtro.DataCriacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	DATA_CRIACAO = @DataCriacao ")
            oCmd.Parameters.AddWithValue("@DataCriacao", Filtro.DataCriacao.Value)
        End If

        If Filtro.DataCriacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	DATA_CRIACAO >= @DataCriacaoI ")
            oCmd.Parameters.AddWithValue("@DataCriacaoI", Filtro.DataCriacaoI.Value)
        End If

        If Filtro.DataCriacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	DATA_CRIACAO <= @DataCriacaoF ")
            oCmd.Parameters.AddWithValue("@DataCriacaoF", Filtro.DataCriacaoF.Value)
        End If

        ' In Visual Basic a Nothing string compares equal to String.Empty, so both skip this
        ' filter. LIKE uses the value as given, so the caller must include wildcards such as %;
        ' without them it works as an equality test.
        If Filtro.Descricao <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	DESCRICAO LIKE @Descricao ")
            oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
        End If

    End Sub

    ''' <summary>
    ''' Column list shared by Carrega and CarregaArray. CarregaDR reads these columns by name, so a
    ''' column added or removed here must be changed there too.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New Text.StringBuilder

        sb.Append("SELECT	ANO_MES ")
        sb.Append("	,COD_ESCALAS_GERACAO ")
        sb.Append("	,COD_STATUS_GERACAO ")
        sb.Append("	,COD_USUARIO_RESPONSAVEL ")
        sb.Append("	,DATA_CRIACAO ")
        sb.Append("	,DESCRICAO ")
        sb.Append("FROM	ESCALAS_GERACAO ")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies one row into the object's private fields. SQL NULL becomes Nothing for the nullable
    ''' fields and String.Empty for DESCRICAO; Salva turns an empty description back into NULL, so
    ''' empty and NULL descriptions are stored the same way.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEscalaGeracao)
        If (oDR("ANO_MES") IsNot DBNull.Value) Then
            obj._AnoMes = CType(oDR("ANO_MES"), Date)
        Else
            obj._AnoMes = Nothing
        End If
        If (oDR("COD_ESCALAS_GERACAO") IsNot DBNull.Value) Then
            obj._CodEscalasGeracao = CType(oDR("COD_ESCALAS_GERACAO"), Integer)
        Else
            obj._CodEscalasGeracao = Nothing
        End If
        If (oDR("COD_STATUS_GERACAO") IsNot DBNull.Value) Then
            obj._CodStatusGeracao = CType(oDR("COD_STATUS_GERACAO"), Integer)
        Else
            obj._CodStatusGeracao = Nothing
        End If
        If (oDR("COD_USUARIO_RESPONSAVEL") IsNot DBNull.Value) Then
            obj._CodUsuarioResponsavel = CType(oDR("COD_USUARIO_RESPONSAVEL"), Integer)
        Else
            obj._CodUsuarioResponsavel = Nothing
        End If
        If (oDR("DATA_CRIACAO") IsNot DBNull.Value) Then
            obj._DataCriacao = CType(oDR("DATA_CRIACAO"), Date)
        Else
            obj._DataCriacao = Nothing
        End If
        If (oDR("DESCRICAO") IsNot DBNull.Value) Then
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If
    End Sub

    ' Grava o registro na base de dados
    Overloads Shared Sub Salva(ByRef obj As BOEscalaGeracao, Optional ByVal Trans As Object = Nothing)

        ' Inserts obj when _CodEscalasGeracao has no value and writes the generated identity back
        ' into it; otherwise it updates the row with that key. All five non-key columns are
        ' written on both paths, and unset values are sent as NULL.
        Dim bSelectIdentity As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        ' Define uma UOWTransaction como sendo a transação global ou cria uma transação para o contexto local do método
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' Pega a conexão com o currentBD
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller passed Trans. In that case this method never
            ' commits, rolls back or releases the connection; the caller owns all three.
            bExternalTrans = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' Cria uma nova transação caso esta não tenha sido definida previamente
            If Not bExternalTrans Then
                ' An own transaction makes the write and the identity read below one unit, so both
                ' commit or neither does.
                Trans = oConn.BeginTransaction()
            End If

            ' Cria o comando do tipo SQLCommand
            Using oCmd As New SqlClient.SqlCommand

                ' Atribui a conexão do comando 
                oCmd.Connection = oConn

                ' Atribui a transação do comando
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                ' Monta o sql de insert ou Update
                sb = New Text.StringBuilder

                With oCmd

                    ' The presence of the key alone chooses insert or update; an object loaded by
                    ' Carrega or CarregaArray always has a key when the column is not null, so
                    ' saving it updates.
                    If Not obj._CodEscalasGeracao.HasValue Then
                        ' Caso propriedade da Chave esteja vazia o comando tem uma rotina de Insert
                        ' Nesse script é necessário selecionar novamente a chave primária 
                        bSelectIdentity = True

                        sb.Append("INSERT INTO ESCALAS_GERACAO( ")
                        sb.Append("	ANO_MES ")
                        sb.Append("	,COD_STATUS_GERACAO ")
                        sb.Append("	,COD_USUARIO_RESPONSAVEL ")
                        sb.Append("	,DATA_CRIACAO ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ANO_MES ")
                        sb.Append("	,@COD_STATUS_GERACAO ")
                        sb.Append("	,@COD_USUARIO_RESPONSAVEL ")
                        sb.Append("	,@DATA_CRIACAO ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append(") ")

                    Else
                        'Caso contrário o script tem uma rotina de update

                        sb.Append("UPDATE ESCALAS_GERACAO SET ")
                        sb.Append("	ANO_MES = @ANO_MES ")
                        sb.Append("	,COD_STATUS_GERACAO = @COD_STATUS_GERACAO ")
                        sb.Append("	,COD_USUARIO_RESPONSAVEL = @COD_USUARIO_RESPONSAVEL ")
                        sb.Append("	,DATA_CRIACAO = @DATA_CRIACAO ")
                        sb.Append("	,DESCRICAO = @DESCRICAO ")
                        sb.Append("WHERE	COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ")

                        ' The key parameter exists only on the update path; on insert the key
                        ' column is omitted and the database generates it.
                        .Parameters.AddWithValue("@COD_ESCALAS_GERACAO", obj._CodEscalasGeracao.Value)

                    End If

                    If obj._AnoMes.HasValue Then
                        .Parameters.AddWithValue("@ANO_MES", obj._AnoMes.Value)
                    Else
                        ' An unset value gets a parameter with an explicit SQL type holding
                        ' DBNull, so the column is written as NULL instead of the type being
                        ' inferred from a value.
                        .Parameters.Add("@ANO_MES", SqlDbType.DateTime)
                        .Parameters("@ANO_MES").Value = DBNull.Value
                    End If

                    If obj._CodStatusGeracao.HasValue Then
                        .Parameters.AddWithValue("@COD_STATUS_GERACAO", obj._CodStatusGeracao.Value)
                    Else
                        .Parameters.Add("@COD_STATUS_GERACAO", SqlDbType.Int)
                        .Parameters("@COD_STATUS_GERACAO").Value = DBNull.Value
                    End If

                    If obj._CodUsuarioResponsavel.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO_RESPONSAVEL", obj._CodUsuarioResponsavel.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO_RESPONSAVEL", SqlDbType.Int)
                        .Parameters("@COD_USUARIO_RESPONSAVEL").Value = DBNull.Value
                    End If

                    If obj._DataCriacao.HasValue Then
                        .Parameters.AddWithValue("@DATA_CRIACAO", obj._DataCriacao.Value)
                    Else
                        .Parameters.Add("@DATA_CRIACAO", SqlDbType.DateTime)
                        .Parameters("@DATA_CRIACAO").Value = DBNull.Value
                    End If

                    ' An empty or Nothing description is stored as NULL; CarregaDR maps it back to
                    ' String.Empty.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    ' Seta o SQL do comando
                    .CommandText = sb.ToString
                    ' Zero affected rows happens on update when no row has the key any more. The
                    ' error is recorded, an own transaction is rolled back, and Exit Try skips the
                    ' identity read and the commit. Finally still releases the connection, and the
                    ' error is thrown at the end of the method. With a caller's transaction
                    ' nothing is rolled back here; the caller decides.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_GERACAOSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                ' Em caso de insert, recupera a chave primária gerada
                If bSelectIdentity Then
                    ' The same command, connection and transaction are reused. @@IDENTITY returns
                    ' the last identity value this session generated in any table, read here right
                    ' after the insert.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEscalasGeracao = CType(oCmd.ExecuteScalar, Integer)
                End If

            End Using

            ' Commit happens only for an own transaction; a caller's transaction stays open until
            ' the caller commits it.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Duplicate-key error numbers become the "already registered" message, and any other
            ' SQL error becomes the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_GERACAOSingular"), String.Empty), ex)
            Else
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' After a commit or rollback a SqlTransaction's Connection is Nothing, so Rollback
                ' is called only while the transaction is still active.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the catch still runs Finally, so the connection is released before the
            ' caller sees the error.
            Throw oException
        Catch dbex As Exception
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_GERACAOSingular")), dbex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException
        Finally
            ' A connection borrowed from the caller's transaction is left open for the caller.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with an error only on the zero-rows path, which recorded it before Exit Try.
        If oException IsNot Nothing Then Throw oException

    End Sub

    ''' <summary>
    ''' Deletes the generation and the rows tied to it, children first: its log rows, the
    ''' observations and allocations of its scales, the scales themselves, then the ESCALAS_GERACAO
    ''' row. No row count is checked, so removing a key that has no rows completes without error.
    ''' With a caller's transaction, all five deletes join it and nothing is committed or rolled
    ''' back here.
    ''' </summary>
    Public Overloads Shared Sub Remove(ByRef obj As BOEscalaGeracao, Optional ByVal Trans As Object = Nothing)

        Dim theConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim theException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        ' Define uma UOWTransaction como sendo a transação global ou cria uma transação para o contexto local do método
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' Pega a conexão com o currentBD
                theConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            theConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            ' Cria uma nova transação caso esta não tenha sido definida previamente
            If Not bExternalTrans Then
                Trans = theConn.BeginTransaction()
            End If

            ' Cria o comando do tipo SQLCommand
            Using oCmd As New SqlClient.SqlCommand

                ' Atribui a conexão do comando 
                oCmd.Connection = theConn

                ' Atribui a transação do comando
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                ' Monta o sql de delete
                With oCmd

                    ' One @COD_ESCALAS_GERACAO parameter is added and shared by all five
                    ' statements, since only CommandText changes between them. If obj has no key,
                    ' .Value throws and the generic catch reports a removal error.
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM ESCALAS_LOG where COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO  ")

                    ' Seta o SQL do comando
                    .Parameters.AddWithValue("@COD_ESCALAS_GERACAO", obj._CodEscalasGeracao.Value)
                    .CommandText = sb.ToString

                    .ExecuteNonQuery()

                    sb = New Text.StringBuilder
                    ' Observations and allocations are found through a subquery on ESCALAS, so
                    ' these deletes must run while the scales still exist, before the ESCALAS
                    ' delete below.
                    sb.Append("DELETE FROM ESCALAS_OBSERVACOES where cod_Escala in (select cod_escalas from escalas where COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ) ")
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    sb = New Text.StringBuilder

                    sb.Append("DELETE FROM ESCALAS_ALOCACAO where cod_Escalas in (select cod_escalas from escalas where COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ) ")
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM ESCALAS where COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO  ")
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM ESCALAS_GERACAO WHERE	COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO  ")

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            ' Commit only for an own transaction, so the five deletes take effect together or not
            ' at all.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS maps to the dependency message, and other SQL errors map to
            ' the generic removal message. Unlike Salva, errors here are only recorded; the
            ' connection is released below and then the error is thrown.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                theException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            Else
                theException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            theException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_GERACAOSingular")), ex)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Release happens after both the success and the error paths, because neither catch block
        ' rethrows.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(theConn)
        End If

        If theException IsNot Nothing Then Throw theException

    End Sub

End Class
