Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports SyleNia


Public Class DBQuestaoGrupoTipoEquipe


    ''' <summary>
    ''' Returns True and fills obj when the key is found. Otherwise it returns False and leaves obj
    ''' untouched. With a Trans, its connection is used and left open for the caller.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOQuestaoGrupoTipoEquipe, ByVal CodQuestaoGrupoTipoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcLoad As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        ' Se não foi passada uma transação, conceta com o BD
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            ' Monta o comando para carrega
            sbSQL = New StringBuilder()
            sbSQL.Append(SqlSelect())
            sbSQL.Append("WHERE  COD_QUESTAO_GRUPO_TIPO_EQUIPE = @COD_QUESTAO_GRUPO_TIPO_EQUIPE ")

            ' Carrega os dados
            Using oCmd As SqlCommand = New SqlCommand(sbSQL.ToString(), oDB)
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_EQUIPE", CodQuestaoGrupoTipoEquipe)
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                ' Only the first row returned is read.
                If oDR.Read() Then
                    ' Indica que conseguiu carregar o registro
                    bExiste = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' Fecha o data reader
            DBControl.FechaDataReader(oDR)
            oExcLoad = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), ex)
        End Try

        ' Libera a conexao com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        ' The error is thrown only after the connection is released, so a failed load does not
        ' keep a connection opened here.
        If Not oExcLoad Is Nothing Then Throw oExcLoad
        Return bExiste
    End Function

    ''' <summary>
    ''' Looks the link up by question group and team type. Both values are required: a Nothing
    ''' argument makes .Value throw, and that is reported as a load error.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestaoGrupoTipoEquipe, ByVal CodQuestaoGrupo As Nullable(Of Integer), ByVal CodTipoEquipe As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcLoad As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExiste As Boolean = False

        ' Se não foi passada uma transação, conceta com o BD
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            ' Monta o comando para carrega
            Using oCmd As New SqlCommand

                sbSQL = New StringBuilder()
                sbSQL.Append(SqlSelect())
                sbSQL.Append("WHERE  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                ' The key parameters are added while the text is built, so each placeholder has a
                ' value before the command runs.
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo.Value)
                sbSQL.Append("AND  COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                oCmd.Parameters.AddWithValue("@COD_TIPO_EQUIPE", CodTipoEquipe.Value)

                ' Carrega os dados
                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                If oDR.Read() Then
                    ' Indica que conseguiu carregar o registro
                    bExiste = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            ' Fecha o data reader
            DBControl.FechaDataReader(oDR)
            oExcLoad = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
        End Try

        ' Libera a conexao com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oExcLoad Is Nothing Then Throw oExcLoad
        Return bExiste
    End Function

    ''' <summary>
    ''' Preenche uma lista com os registros existentes no banco de dados, exceto os que já constam na lista de exceções.
    ''' </summary>
    ''' <param name="oList">Lista que receberá os registros.</param>
    ''' <param name="Filtro">Define o filtro que será aplicado à busca dos objetos</param>
    ''' <param name="oExceptionList">Lista com os itens que devem ser excluidos da lista.</param>
    ''' <param name="nMaxReg">Indica a quantidade máxima de registros para retornar, por default carrega todos.</param>
    ''' <param name="Trans">Se for passada uma transação, a manipulação será feita dentro dela, caso contrário será uma transação no próprio método.</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcLoadList As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Se não foi passada uma transação, conceta com o BD
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                ' Monta o Comando para carregar a lista
                sbSQL = New StringBuilder()
                sbSQL.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sbSQL.Append("COD_QUESTAO_GRUPO_TIPO_EQUIPE, CAST(COD_QUESTAO_GRUPO AS VARCHAR(11)) + ' - ' + CAST(COD_TIPO_EQUIPE AS VARCHAR(11)) ")
                sbSQL.Append("FROM" & vbTab & "QUESTOES_GRUPOS_TIPOS_EQUIPES AS P ")

                ' Monta os filtros da lista
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

                ' Monta filtro por exceções
                If (Not oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sbSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sbSQL.Append(" AND ")
                    End If

                    ' Each excluded item gets its own parameter. For three items the clause is
                    ' "NOT IN ( @Exc0,@Exc1,@Exc2 )". When the list is Nothing or empty, no clause
                    ' is added.
                    sbSQL.Append(" COD_QUESTAO_GRUPO_TIPO_EQUIPE NOT IN ( ")
                    Dim sbExc As New StringBuilder()
                    Dim nExc As Integer = 0
                    For Each li As ListItem In oExceptionList.Items
                        If sbExc.Length > 0 Then sbExc.Append(",")
                        sbExc.Append("@Exc" & nExc.ToString())
                        oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString(), li.Value)
                        nExc += 1
                    Next
                    sbSQL.Append(sbExc.ToString)
                    sbSQL.Append(" ) ")
                End If

                ' Rows are sorted by the second column, which is also the item text used below.
                sbSQL.Append("ORDER BY 2 ")

                ' Carrega a lista
                oCmd.CommandText = sbSQL.ToString()
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after the query has run. A failure while building or
                ' executing the query leaves the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read()
                    ' Column 1 becomes the display text and column 0, the link key, becomes the
                    ' item value.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch oExc As Exception
            DBControl.FechaDataReader(oDR)
            oExcLoadList = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExc)
        End Try

        ' Libera a conexao com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oExcLoadList Is Nothing Then Throw oExcLoadList
    End Sub

    ''' <summary>
    ''' Carrega em um Array os objetos do tipo BOQuestaoGrupoTipoEquipe
    ''' </summary>
    ''' <param name="Filtro">Filtro que será aplicado na pesquisa</param>
    ''' <param name="nMaxReg">Quantidade máxima de registros que poderão ser retornados</param>
    ''' <param name="Trans">Transação da qual a carga do Array deverá fazer parte</param>
    ''' <returns>Array contendo objetos do tipo BOQuestaoGrupoTipoEquipe</returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoTipoEquipe()
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcArray As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObjs As New ArrayList()

        ' Se não foi passada uma transação, conceta com o BD
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                ' Monta o Comando para carregar a lista
                sbSQL = New StringBuilder()
                sbSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace runs before MontaFiltros appends anything, so only the SELECT from
                    ' SqlSelect is rewritten. For example, nMaxReg = 50 gives "SELECT TOP
                    ' 50<tab>COD_QUESTAO_GRUPO ...". Zero or a negative value leaves the query
                    ' unlimited.
                    sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' Monta os filtros da lista
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

                ' Carrega a lista
                oCmd.CommandText = sbSQL.ToString()
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                Do While oDR.Read()
                    Dim tItem As New BOQuestaoGrupoTipoEquipe()
                    CarregaDR(oDR, tItem)
                    alObjs.Add(tItem)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch oExc As Exception
            ' Fecha o data reader
            DBControl.FechaDataReader(oDR)
            oExcArray = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExc)
        End Try

        ' Libera a conexao com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        ' Se ocorreu erro dispara exceçao
        If Not oExcArray Is Nothing Then Throw oExcArray

        ' When no row matches, this returns an empty array, not Nothing.
        Return CType(alObjs.ToArray(GetType(BOQuestaoGrupoTipoEquipe)), BOQuestaoGrupoTipoEquipe())
    End Function

    ''' <summary>
    ''' Carrega em um DataTable os objetos do tipo BOQuestaoGrupoTipoEquipe
    ''' </summary>
    ''' <param name="Filtro">Filtro que será aplicado na pesquisa</param>
    ''' <param name="nMaxReg">Quantidade máxima de registros que poderão ser retornados</param>
    ''' <param name="Trans">Transação da qual a carga do DataTable deverá fazer parte</param>
    ''' <returns>DataTable contendo objetos do tipo BOQuestaoGrupoTipoEquipe</returns>
    ''' <remarks>Este método pode ser usado para preencher uma tabela paginada na web</remarks>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcDT As ApplicationException = Nothing
        Dim oDT As New DataTable()
        Dim bWhere As Boolean = False

        ' Se não foi passada uma transação, conceta com o BD
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand
                ' Monta o Comando para carregar a lista
                sbSQL = New StringBuilder()
                sbSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' Monta os filtros da lista
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

                ' Carrega a lista
                oCmd.CommandText = sbSQL.ToString()
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using

        Catch oExc As Exception
            oExcDT = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExc)
        End Try

        ' Libera a conexao com o banco de dados
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        ' Se ocorreu erro dispara exceçao
        If Not oExcDT Is Nothing Then Throw oExcDT

        Return oDT
    End Function

    ''' <summary>
    ''' Each filter value that is set adds one condition, and all conditions are joined with AND. If
    ''' Filtro is Nothing or no value is set, no WHERE is added and every row is returned. bWhere is
    ''' ByRef so the caller knows whether to continue with WHERE or AND. Conditions use the alias P,
    ''' which every query here gives the table.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestaoGrupoTipoEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Se foi passado o objeto de filtro, monta a clausula where
        If Not Filtro Is Nothing Then
            If Filtro.CodQuestaoGrupo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
            End If

            If Filtro.CodQuestaoGrupoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
            End If

            If Filtro.CodQuestaoGrupoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
            End If

            If Filtro.CodQuestaoGrupoTipoEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO_TIPO_EQUIPE = @CodQuestaoGrupoTipoEquipe ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoEquipe", Filtro.CodQuestaoGrupoTipoEquipe.Value)
            End If

            If Filtro.CodQuestaoGrupoTipoEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO_TIPO_EQUIPE >= @CodQuestaoGrupoTipoEquipeI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoEquipeI", Filtro.CodQuestaoGrupoTipoEquipeI.Value)
            End If

            If Filtro.CodQuestaoGrupoTipoEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_QUESTAO_GRUPO_TIPO_EQUIPE <= @CodQuestaoGrupoTipoEquipeF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoTipoEquipeF", Filtro.CodQuestaoGrupoTipoEquipeF.Value)
            End If

            If Filtro.CodTipoEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
            End If

            If Filtro.CodTipoEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
            End If

            If Filtro.CodTipoEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
            End If

        End If
    End Sub

    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder()

        sb.Append("SELECT" & vbTab & "COD_QUESTAO_GRUPO ")
        sb.Append(vbTab & ",COD_QUESTAO_GRUPO_TIPO_EQUIPE ")
        sb.Append(vbTab & ",COD_TIPO_EQUIPE ")
        ' The stamp is cast to INT so CarregaDR can read it as an Integer. Salva compares it as INT for
        ' the concurrency check.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The trailing space lets callers append WHERE directly. CarregaDR reads these columns by
        ' name, so renaming one here requires the same change there.
        sb.Append("FROM" & vbTab & "QUESTOES_GRUPOS_TIPOS_EQUIPES P ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A DBNull column sets the matching field to Nothing, so every field is overwritten whatever
    ''' it held before.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOQuestaoGrupoTipoEquipe)
        If oDR.Item("COD_QUESTAO_GRUPO") IsNot DBNull.Value Then
            obj._CodQuestaoGrupo = CType(oDR.Item("COD_QUESTAO_GRUPO"), Integer)
        Else
            obj._CodQuestaoGrupo = Nothing
        End If
        If oDR.Item("COD_QUESTAO_GRUPO_TIPO_EQUIPE") IsNot DBNull.Value Then
            obj._CodQuestaoGrupoTipoEquipe = CType(oDR.Item("COD_QUESTAO_GRUPO_TIPO_EQUIPE"), Integer)
        Else
            obj._CodQuestaoGrupoTipoEquipe = Nothing
        End If
        If oDR.Item("COD_TIPO_EQUIPE") IsNot DBNull.Value Then
            obj._CodTipoEquipe = CType(oDR.Item("COD_TIPO_EQUIPE"), Integer)
        Else
            obj._CodTipoEquipe = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts or updates obj. On insert it stores the generated key back into obj. Without Trans,
    ''' the work runs in its own transaction that is committed or rolled back here.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOQuestaoGrupoTipoEquipe, Optional ByVal Trans As Object = Nothing)
        Dim bIncluiu As Boolean
        Dim bExternTrans As Boolean
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcSave As ApplicationException = Nothing

        ' Se não foi passada uma transação, cria uma, e dispara uma exceção se algo falhar
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            ' bExternTrans is True when the caller passed the transaction. In that case this
            ' method never commits, rolls back or releases the connection; all of that belongs to
            ' the caller.
            bExternTrans = True
            oDB = Trans.Connection
        End If

        Try
            ' A transaction is started only when the caller did not supply one.
            If Not bExternTrans Then Trans = oDB.BeginTransaction()

            Using oCmd As New SqlCommand
                ' Instancia um DbCommand
                oCmd.Connection = oDB
                ' SqlClient requires a command on a connection with an open transaction to be
                ' enlisted in it, so this is set before anything runs.
                oCmd.Transaction = Trans

                ' Monta a query de insert
                sbSQL = New StringBuilder
                With oCmd
                    ' A Nothing key marks a new row, which is inserted. The database generates the
                    ' key, and it is read back below. Any other key updates the existing row.
                    If obj._CodQuestaoGrupoTipoEquipe Is Nothing Then
                        bIncluiu = True
                        sbSQL.Append("INSERT INTO QUESTOES_GRUPOS_TIPOS_EQUIPES( ")
                        sbSQL.Append(vbTab & "COD_QUESTAO_GRUPO ")
                        sbSQL.Append(vbTab & ",COD_TIPO_EQUIPE ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append(vbTab & "@COD_QUESTAO_GRUPO ")
                        sbSQL.Append(vbTab & ",@COD_TIPO_EQUIPE ")
                        sbSQL.Append(") ")
                    Else
                        sbSQL.Append("UPDATE QUESTOES_GRUPOS_TIPOS_EQUIPES SET ")
                        sbSQL.Append(vbTab & "COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                        sbSQL.Append(vbTab & ",COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                        sbSQL.Append("WHERE" & vbTab & "COD_QUESTAO_GRUPO_TIPO_EQUIPE = @COD_QUESTAO_GRUPO_TIPO_EQUIPE ")
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_EQUIPE", obj._CodQuestaoGrupoTipoEquipe.Value)
                        ' The stamp was read as INT by SqlSelect, so the column is cast to INT
                        ' here to compare it with the stamp. If another save changed the row
                        ' after it was loaded, no row matches and the update affects zero rows.
                        sbSQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' A Nothing value is sent as an Int-typed DBNull, because no type can be
                    ' inferred from DBNull.Value alone.
                    If obj._CodQuestaoGrupo Is Nothing Then
                        .Parameters.Add("@COD_QUESTAO_GRUPO", SqlDbType.Int)
                        .Parameters("@COD_QUESTAO_GRUPO").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
                    End If
                    If obj._CodTipoEquipe Is Nothing Then
                        .Parameters.Add("@COD_TIPO_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_TIPO_EQUIPE").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
                    End If
                    .CommandText = sbSQL.ToString()

                    ' Dispara a exceçao se o registro nao existe mais
                    If .ExecuteNonQuery() = 0 Then
                        ' Zero rows means the row was deleted or its stamp no longer matches. The
                        ' same message covers both cases. When the transaction was opened here it
                        ' is rolled back now, and Exit Try skips the commit. With a caller's
                        ' transaction, rolling back is left to the caller.
                        oExcSave = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")))
                        If Not bExternTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' Recupera o código gerado na inclusão
                If bIncluiu Then
                    ' The insert parameters are cleared so the identity query runs alone. It
                    ' reuses the same command, connection and transaction right after the INSERT,
                    ' so it reads the key that insert generated.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodQuestaoGrupoTipoEquipe = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_GRUPOS_TIPOS_EQUIPES WHERE COD_QUESTAO_GRUPO_TIPO_EQUIPE = @COD_QUESTAO_GRUPO_TIPO_EQUIPE"
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_EQUIPE", obj._CodQuestaoGrupoTipoEquipe.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            ' Efetiva a transação
            If Not bExternTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oExcSql As SqlException
            ' These are SQL Server's duplicate key errors for a unique index (2601) and a unique
            ' constraint (2627). They become a message about repeated values instead of a generic
            ' save error.
            If oExcSql.Number = SQL_CHAVE_DUPLICADA Or oExcSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcSave = New ApplicationException( _
                    String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                    ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_QUESTAO"), ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_TIPO_EQUIPE"), ML.Valor("frmQuestoesGruposTiposSocorrosColDecisao"))), _
                    oExcSql)
            Else
                oExcSave = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExcSql)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs before this exception leaves the method, so a connection opened
            ' here is released.
            Throw oExcSave
        Catch oExc As Exception
            oExcSave = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExc)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcSave
        Finally
            If bIncluiu AndAlso oExcSave IsNot Nothing Then obj._CodQuestaoGrupoTipoEquipe = Nothing
            If Not bExternTrans Then DBControl.ReleaseDBConnection(oDB)
        End Try

        ' Se ocorreu erro dispara a exceçao
        If Not oExcSave Is Nothing Then Throw oExcSave
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key. Without Trans, the delete is committed here or rolled back
    ''' on error before the wrapped exception is thrown.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOQuestaoGrupoTipoEquipe, Optional ByVal Trans As Object = Nothing)
        Dim bExternTrans As Boolean
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oExcRem As ApplicationException = Nothing

        ' Se não foi passada uma transação, cria uma, e dispara uma exceção se algo falhar
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternTrans = True
            oDB = Trans.Connection
        End If

        Try
            If Not bExternTrans Then Trans = oDB.BeginTransaction()

            Using oCmd As New SqlCommand
                oCmd.Connection = oDB
                oCmd.Transaction = Trans

                With oCmd
                    sbSQL = New StringBuilder
                    sbSQL.Append("DELETE FROM QUESTOES_GRUPOS_TIPOS_EQUIPES ")
                    sbSQL.Append("WHERE" & vbTab & "COD_QUESTAO_GRUPO_TIPO_EQUIPE = @COD_QUESTAO_GRUPO_TIPO_EQUIPE ")
                    ' Removing requires a saved object. If the key is Nothing, .Value throws and
                    ' the generic Catch reports it as a removal error.
                    .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_TIPO_EQUIPE", obj._CodQuestaoGrupoTipoEquipe.Value)
                    .CommandText = sbSQL.ToString()
                    ' The affected row count is not checked, so deleting a row that no longer
                    ' exists does not raise an error.
                    .ExecuteNonQuery()
                End With
            End Using

            ' Efetiva a exclusão
            If Not bExternTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oExcSql As SqlException
            ' 547 is SQL Server's constraint conflict error. It is reported as a dependency error,
            ' for example when other rows still reference this link.
            If oExcSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcRem = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExcSql)
            Else
                oExcRem = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExcSql)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch oExc As Exception
            oExcRem = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_TIPOS_EQUIPESSingular")), oExc)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Libera a conexao do pool
        If Not bExternTrans Then DBControl.ReleaseDBConnection(oDB)
        If Not oExcRem Is Nothing Then Throw oExcRem

    End Sub

End Class
