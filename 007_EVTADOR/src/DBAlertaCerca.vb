' Data access for the ALERTAS_CERCA table: it loads one record into a business object by code or
' by a six-column key, builds lists, typed arrays and a display DataTable from a shared filter,
' and saves or removes a record. SqlSelect supplies the column list that CarregaDR reads back by
' name. MontaFiltros appends WHERE/AND predicates and their parameters to a caller's StringBuilder
' and command, and a ByRef flag tells it whether a WHERE already exists. Every public method takes
' its own connection from DBControl, or uses the connection of the caller's transaction. It holds
' any failure until its own connection is released, then rethrows it. Salva keeps a TSTAMP value,
' read as INT, to detect concurrent changes.
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' All routines are Shared. Callers pass the business object in and get results back through it or
''' through the return value, so no instance of this class is needed.
''' </summary>
Public Class DBAlertaCerca

    Friend BOAlertaCerca As Object

#Region "Métodos Públicos"

    ''' <summary>
    ''' Reads the row whose COD_AC equals CodAc into obj and returns True. If no row matches, it
    ''' returns False and leaves obj's fields as they were. Without a transaction it connects to
    ''' obj.CurrentDB. With one, it runs on Trans.Connection and never releases that connection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAlertaCerca, _
                                   ByVal CodAc As Integer, _
                                   Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' Holds a query failure so the connection can be released before the error is rethrown at
        ' the end.
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bHasReg As Boolean = False
        '
        '   Acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '   Conexão de leitura (SomenteLeitura = True por default)
            Try
                ' A failure to connect is thrown at once, wrapped with the table's message text,
                ' because no connection exists yet that would need releasing.
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End Try
        Else
            '   Usa mesma transação da Base de Conhecimento
            oCn = Trans.Connection
        End If
        '
        Try
            '   Monta instrucao SQL
            sb = New StringBuilder
            ' SqlSelect ends with "FROM ALERTAS_CERCA P " and has no WHERE, so the clause appended
            ' next starts the filter.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_AC = @COD_AC ")
            '
            '   Pesquisa registro
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oCn)
                ' The code travels as a parameter and is never written into the SQL text.
                oCmd.Parameters.AddWithValue("@COD_AC", CodAc)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' that transaction, or SqlClient refuses to execute it.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                ' At most one row is read below. COD_AC identifies a record, so a second row is
                ' not expected.
                oDR = oCmd.ExecuteReader
                '   Verifica se leu o registro
                If oDR.Read Then
                    '   Sinaliza que leu registro
                    bHasReg = True
                    '   Carrega objeto com o registro
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed before the connection is released or handed back to the
                ' caller's transaction, which cannot run another command while a reader is open.
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed here as well, because an error after ExecuteReader skips the
            ' Close above. oDR is still Nothing if the command itself failed.
            DBControl.FechaDataReader(oDR)
            ' The error is kept, not thrown, so the connection release below still runs.
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
        End Try
        '
        '   Libera Conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Relanca excessao
        If Not oExc Is Nothing Then Throw oExc
        '
        '   Retorno da funcao
        Carrega = bHasReg
    End Function

    ''' <summary>
    ''' Loads obj by the combination of decision, team, event, location, date-time and alert type.
    ''' These are the same six columns named in Salva's duplicate-key message. Every argument must
    ''' have a value. Reading .Value on an empty Nullable throws InvalidOperationException inside
    ''' the Try, and it surfaces as the wrapped load error. If several rows match, only the first
    ''' one read is loaded. The result is the found flag, as in Carrega.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOAlertaCerca, _
                                      ByVal CodDecisao As Integer?, _
                                      ByVal CodEquipe As Integer?, _
                                      ByVal CodEvento As Integer?, _
                                      ByVal CodLocal As Integer?, _
                                      ByVal DataHora As Date?, _
                                      ByVal TipoAlerta As Integer?, _
                                      Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bHasReg As Boolean = False
        '
        '   Acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '   Conexão de leitura (SomenteLeitura = True por default)
            Try
                ' Same connection choice as Carrega: obj.CurrentDB when no transaction is given.
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End Try
        Else
            '   Usa mesma transação da Base de Conhecimento
            oCn = Trans.Connection
        End If
        '
        Try
            ' The command is created before the SQL text so that each clause and its parameter can
            ' be added together.
            Using oCmd As New SqlCommand
                '
                '   Monta instrucao SQL
                sb = New StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  COD_DECISAO = @COD_DECISAO ")
                ' A CodDecisao of Nothing throws here, before any database access. The same holds
                ' for the five arguments that follow.
                oCmd.Parameters.AddWithValue("@COD_DECISAO", CodDecisao.Value)
                sb.Append("AND  COD_EQUIPE = @COD_EQUIPE ")
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
                sb.Append("AND  COD_EVENTO = @COD_EVENTO ")
                oCmd.Parameters.AddWithValue("@COD_EVENTO", CodEvento.Value)
                sb.Append("AND  COD_LOCAL = @COD_LOCAL ")
                oCmd.Parameters.AddWithValue("@COD_LOCAL", CodLocal.Value)
                ' An exact equality on DATAHORA, so the time part must match as well as the date.
                sb.Append("AND  DATAHORA = @DATAHORA ")
                oCmd.Parameters.AddWithValue("@DATAHORA", DataHora.Value)
                sb.Append("AND  TIPO_ALERTA = @TIPO_ALERTA ")
                oCmd.Parameters.AddWithValue("@TIPO_ALERTA", TipoAlerta.Value)
                ' The text is assigned only after every clause is appended, since later Appends do
                ' not change a CommandText already set.
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                ' Executes on the caller's connection or on the one opened above. The transaction
                ' was enlisted on the line before.
                oDR = oCmd.ExecuteReader()
                '   Verifica se leu o registro
                If oDR.Read Then
                    '   Sinaliza que leu registro
                    bHasReg = True
                    '   Carrega objeto com o registro
                    CarregaDR(oDR, obj)
                End If
                ' Closing the reader frees the connection. Setting oDR to Nothing means that a
                ' failure after this point does not hand an already closed reader to
                ' FechaDataReader.
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' Reached with the reader still open only when reading or CarregaDR failed.
            DBControl.FechaDataReader(oDR)
            ' The failure is wrapped and held until the connection is released.
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
        End Try
        '
        '   Libera Conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Relanca excessao
        If Not oExc Is Nothing Then Throw oExc
        '
        '   Retorno da funcao
        CarregaAK1 = bHasReg
    End Function

    ''' <summary>
    ''' Fills oList.Items with one entry per matching row. The entry's text is the six key columns
    ''' joined with spaces, and its value is COD_AC. Rows are sorted by that text, limited by
    ''' Filtro, capped by nMaxReg, and the codes already present in oExceptionList are left out.
    ''' oList and oExceptionList are late-bound and must expose an Items collection. The database
    ''' comes from UseDB, not from a business object.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                             ByVal Filtro As FiltroAlertaCerca, _
                                             ByVal oExceptionList As Object, _
                                             Optional ByVal nMaxReg As Integer = 0, _
                                             Optional ByVal Trans As Object = Nothing, _
                                             Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Loop variable for the exception list; its Value is used as a code to exclude.
        Dim oItem As SyleNia.ListItem
        '
        '   Acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '   Conexão de leitura (SomenteLeitura = True por default)
            Try
                ' UseDB defaults to Producao, so callers choose the database explicitly only when
                ' they need another one.
                oCn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End Try
        Else
            '   Usa mesma transação da Base de Conhecimento
            oCn = Trans.Connection
        End If
        '
        Try
            ' Using on an existing variable still disposes the command when the block ends.
            Dim oCmd As New SqlClient.SqlCommand
            Using oCmd
                '   Monta instrucao SQL
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' A TOP clause is emitted only for a positive nMaxReg, so zero or a negative value
                ' means no limit. For nMaxReg = 50 the text becomes "SELECT TOP 50 COD_AC, ...".
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' Each key column is cast to text, and ISNULL turns a NULL into an empty string so
                ' the whole concatenation does not become NULL. For decision 3, team 7, event 12,
                ' location 5 and type 2, the text is "3 7 12 5 <date> 2". A NULL team gives "3  12
                ' ...", with two spaces.
                sb.Append("COD_AC, ISNULL(CAST(COD_DECISAO AS VARCHAR(11)), '') + ' ' + ISNULL(CAST(COD_EQUIPE AS VARCHAR(11)), '') + ' ' ")
                sb.Append("+ ISNULL(CAST(COD_EVENTO AS VARCHAR(11)), '') + ' ' + ISNULL(CAST(COD_LOCAL AS VARCHAR(11)), '') + ' ' ")
                ' CONVERT style 120 writes the date-time as yyyy-mm-dd hh:mi:ss, which is exactly
                ' 19 characters and fits VARCHAR(19).
                sb.Append("+ ISNULL(CONVERT(VARCHAR(19), DATAHORA, 120), '') + ' ' + ISNULL(CAST(TIPO_ALERTA AS VARCHAR(11)), '') ")
                ' The alias P is required because MontaFiltros qualifies every column with "P.".
                sb.Append("FROM	ALERTAS_CERCA AS P ")
                '
                '   Aplica filtros
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                '
                '   Caso tenha ExceptionList aplica filtro para trazê-los
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Each excluded code gets its own parameter. With three items the clause reads
                    ' "COD_AC NOT IN ( @Excecao0,@Excecao1,@Excecao2 )". These names cannot
                    ' collide with the ones MontaFiltros adds.
                    sb.Append(" COD_AC NOT IN ( ")
                    Dim oSb2 = New StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each oItem In oExceptionList.Items
                        ' A comma goes only between entries, never before the first one.
                        If oSb2.Length > 0 Then oSb2.Append(",")
                        oSb2.Append("@Excecao" & nExcecao.ToString)
                        ' The parameter number is taken before the increment, so the name in the
                        ' SQL text and the parameter added here always agree.
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, oItem.Value)
                        nExcecao += 1
                    Next
                    sb.Append(oSb2.ToString)
                    sb.Append(" ) ")
                End If
                '
                '   Monta instrucao ORDER BY
                sb.Append("ORDER BY 2 ")
                '
                '   Pesquisa registros
                oCmd.CommandText = sb.ToString
                ' The statement is complete at this point. ORDER BY 2 sorts by the second select
                ' column, the joined text. That is character order, so "10 ..." comes before "9
                ' ...".
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                ' The list is cleared only after the query has run. A failing query therefore
                ' leaves the earlier items in place, while a failure during reading leaves a
                ' partial list.
                oDR = oCmd.ExecuteReader()
                '
                '   Carrega lista
                oList.Items.Clear()
                Do While oDR.Read()
                    ' oDR(1) is the joined text and oDR(0) the code. They are passed to the list
                    ' item in that order, text first.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                Loop
                ' The reader is closed and cleared, as in CarregaAK1, so the catch block only sees
                ' a reader that is still open.
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' The reader is closed when the error came after ExecuteReader.
            DBControl.FechaDataReader(oDR)
            ' The error is wrapped with the plural table text and held until the connection is
            ' released.
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"), TeldeRex.ML.Valor("TabALERTAS_CERCAPlural")), ex)
        End Try
        '
        '   Libera Conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Relanca excessao
        If Not oExc Is Nothing Then Throw oExc
    End Sub

#End Region

#Region "Métodos Friend"

#End Region

#Region "Métodos Protegidos"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAlertaCerca, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)
        '
        If Not Filtro Is Nothing Then
            ' Exact code. It can be combined with the bounds below, and then all conditions must
            ' hold.
            If Filtro.CodAc.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AC = @CodAc ")
                oCmd.Parameters.AddWithValue("@CodAc", Filtro.CodAc.Value)
            End If
            ' Lower bound, inclusive: 10 keeps the code 10.
            If Filtro.CodAcI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AC >= @CodAcI ")
                oCmd.Parameters.AddWithValue("@CodAcI", Filtro.CodAcI.Value)
            End If
            ' Upper bound, inclusive. An upper bound below the lower bound matches nothing.
            If Filtro.CodAcF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AC <= @CodAcF ")
                oCmd.Parameters.AddWithValue("@CodAcF", Filtro.CodAcF.Value)
            End If
            ' The same three forms repeat for COD_BASE, each with its own parameter name, so
            ' several can coexist in one command.
            If Filtro.CodBase.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE = @CodBase ")
                oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodBase.Value)
            End If
            If Filtro.CodBaseI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE >= @CodBaseI ")
                oCmd.Parameters.AddWithValue("@CodBaseI", Filtro.CodBaseI.Value)
            End If
            If Filtro.CodBaseF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE <= @CodBaseF ")
                oCmd.Parameters.AddWithValue("@CodBaseF", Filtro.CodBaseF.Value)
            End If
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Filtro.CodChamadoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Filtro.CodChamadoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            ' Decision code filters. In SQL a NULL COD_DECISAO fails every one of these
            ' comparisons, so setting any of them drops the rows that have no decision.
            If Filtro.CodDecisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO = @CodDecisao ")
                oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
            End If
            If Filtro.CodDecisaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
                oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
            End If
            If Filtro.CodDecisaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
                oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
            End If
            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
            If Filtro.CodEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
                oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
            End If
            If Filtro.CodEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
                oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
            End If
            If Filtro.CodEvento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO = @CodEvento ")
                oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
            End If
            If Filtro.CodEventoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO >= @CodEventoI ")
                oCmd.Parameters.AddWithValue("@CodEventoI", Filtro.CodEventoI.Value)
            End If
            If Filtro.CodEventoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO <= @CodEventoF ")
                oCmd.Parameters.AddWithValue("@CodEventoF", Filtro.CodEventoF.Value)
            End If
            If Filtro.CodLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL = @CodLocal ")
                oCmd.Parameters.AddWithValue("@CodLocal", Filtro.CodLocal.Value)
            End If
            If Filtro.CodLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL >= @CodLocalI ")
                oCmd.Parameters.AddWithValue("@CodLocalI", Filtro.CodLocalI.Value)
            End If
            If Filtro.CodLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL <= @CodLocalF ")
                oCmd.Parameters.AddWithValue("@CodLocalF", Filtro.CodLocalF.Value)
            End If
            ' The hospital code follows the same pattern. Rows with a NULL COD_HOSPITAL are
            ' excluded once any of its three filters is set.
            If Filtro.CodHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            If Filtro.CodHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")
                oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
            End If
            If Filtro.CodHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")
                oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
            End If
            ' In VB, comparing a Nothing string with String.Empty gives True, so both Nothing and
            ' "" skip this filter. The value goes to LIKE as given: the caller supplies any % or _
            ' wildcards. Without them the match is an exact comparison.
            If Filtro.DadosAdicionais <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DADOS_ADICIONAIS LIKE @DadosAdicionais ")
                oCmd.Parameters.AddWithValue("@DadosAdicionais", Filtro.DadosAdicionais)
            End If
            ' Exact date-time match, including the time part.
            If Filtro.Datahora.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If
            ' Inclusive date-time range. An upper bound at midnight excludes later times on that
            ' same day, such as 14:30.
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If
            ' Same LIKE rule as DadosAdicionais: wildcards come from the caller, and an empty or
            ' Nothing text adds no clause.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            ' STATUS filters compare the stored integer, in the same three forms as the codes.
            If Filtro.Status.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.STATUS = @Status ")
                oCmd.Parameters.AddWithValue("@Status", Filtro.Status.Value)
            End If
            If Filtro.StatusI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.STATUS >= @StatusI ")
                oCmd.Parameters.AddWithValue("@StatusI", Filtro.StatusI.Value)
            End If
            If Filtro.StatusF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.STATUS <= @StatusF ")
                oCmd.Parameters.AddWithValue("@StatusF", Filtro.StatusF.Value)
            End If
            ' Alert type filters. The exact TipoAlerta here also feeds the AK1 list, which shows
            ' the type as the last part of its text.
            If Filtro.TipoAlerta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ALERTA = @TipoAlerta ")
                oCmd.Parameters.AddWithValue("@TipoAlerta", Filtro.TipoAlerta.Value)
            End If
            If Filtro.TipoAlertaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ALERTA >= @TipoAlertaI ")
                oCmd.Parameters.AddWithValue("@TipoAlertaI", Filtro.TipoAlertaI.Value)
            End If
            If Filtro.TipoAlertaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_ALERTA <= @TipoAlertaF ")
                oCmd.Parameters.AddWithValue("@TipoAlertaF", Filtro.TipoAlertaF.Value)
            End If
            ' The row version must be strictly greater than the given value, compared as INT just
            ' as SqlSelect reads it. With 5000, rows with a stamp of 5001 and up are returned. The
            ' value is written into the SQL text and no parameter is added for it.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
            ' Event date-time filters mirror the DATAHORA ones, with exact and inclusive-range
            ' forms.
            If Filtro.DatahoraEvento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO = @DatahoraEvento ")
                oCmd.Parameters.AddWithValue("@DatahoraEvento", Filtro.DatahoraEvento.Value)
            End If
            If Filtro.DatahoraEventoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO >= @DatahoraEventoI ")
                oCmd.Parameters.AddWithValue("@DatahoraEventoI", Filtro.DatahoraEventoI.Value)
            End If
            If Filtro.DatahoraEventoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO <= @DatahoraEventoF ")
                oCmd.Parameters.AddWithValue("@DatahoraEventoF", Filtro.DatahoraEventoF.Value)
            End If

            ' Applies only when Fechado is True. False or no value adds nothing, so it never
            ' selects just the open alerts. The Aberto value is written into the text as its
            ' integer. Rows with a NULL STATUS are also excluded, since "<>" with NULL is not
            ' true.
            If Filtro.Fechado.HasValue AndAlso Filtro.Fechado.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" P.STATUS <> {0} ", CInt(eAlertaCercaStatus.Aberto))
            End If

            ' Only a True value adds the clause. It keeps rows where both COD_DECISAO and
            ' COD_CHAMADO are NULL. The parentheses keep that pair together when later predicates
            ' are joined with AND.
            If Filtro.SemMissao.HasValue AndAlso Filtro.SemMissao.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" ( P.COD_DECISAO IS NULL AND P.COD_CHAMADO IS NULL) ")

            End If


        End If

    End Sub

    ''' <summary>
    ''' Builds the column list shared by Carrega, CarregaAK1 and CarregaArray. Each column name here
    ''' must match a name read by CarregaDR, so a new column needs both places changed. The text
    ''' ends at the FROM clause, so callers append their own WHERE.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As StringBuilder
        '
        '   Monta instrucao SQL
        sb = New StringBuilder
        ' CarregaArray finds "SELECT" in this text to insert its TOP clause, so the keyword must
        ' appear here exactly once.
        sb.Append("SELECT	P.COD_AC ")
        sb.Append("	,P.COD_BASE ")
        sb.Append("	,P.COD_CHAMADO ")
        sb.Append("	,P.COD_DECISAO ")
        sb.Append("	,P.COD_EQUIPE ")
        sb.Append("	,P.COD_EVENTO ")
        sb.Append("	,P.COD_LOCAL ")
        sb.Append("	,P.COD_HOSPITAL ")
        sb.Append("	,P.DADOS_ADICIONAIS ")
        sb.Append("	,P.DATAHORA ")
        sb.Append("	,P.DESCRICAO ")
        sb.Append("	,P.STATUS ")
        sb.Append("	,P.TIPO_ALERTA ")
        sb.Append("	,P.DATAHORA_EVENTO ")
        ' The row version is read as INT under the name TSTAMP. CarregaDR reads it by that
        ' name, Salva compares it as INT for its concurrency check, and the Timestamp filter
        ' compares the same INT.
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        ' The trailing space lets an appended "WHERE" or " WHERE " join correctly.
        sb.Append("FROM	ALERTAS_CERCA P ")
        '
        SqlSelect = sb.ToString
    End Function

    ''' <summary>
    ''' Returns a typed array holding one new BOAlertaCerca for each row that matches Filtro. The
    ''' array is empty when no row matches. Without a transaction it always connects to Producao. No
    ''' ORDER BY is added, so the server decides the order of the rows.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAlertaCerca, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOAlertaCerca()
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' An untyped ArrayList gathers the objects. ToArray with the element type at the end
        ' produces the BOAlertaCerca() return value.
        Dim oList As New ArrayList
        Dim obj As BOAlertaCerca
        '
        '   Acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '   Conexão de leitura (SomenteLeitura = True por default)
            Try
                ' Unlike Carrega, the database is fixed here rather than taken from an object or
                ' an argument.
                oCn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Equipes: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '   Usa mesma transação da Base de Conhecimento
            oCn = Trans.Connection
        End If
        '
        Try
            Using oCmd As New SqlClient.SqlCommand
                '
                '   Monta instrucao SQL
                sb = New StringBuilder
                ' Only the SqlSelect text is in the builder at this point, so the Replace below
                ' touches just its leading SELECT.
                sb.Append(SqlSelect)
                '
                '   Verifica se foi solicitado um numero maximo de registros
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                '
                '   Aplica filtros
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                '
                '   Pesquisa registros
                oCmd.CommandText = sb.ToString
                ' The connection is assigned after the text is built, which keeps the same order
                ' as the other readers.
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                ' Each row gets a fresh object, so the array entries share no state.
                Do While oDR.Read()
                    obj = New BOAlertaCerca
                    CarregaDR(oDR, obj)
                    oList.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' The reader is closed if reading or loading a row failed.
            DBControl.FechaDataReader(oDR)
            ' Any partial list is discarded, because the exception is rethrown after the release.
            oExc = New ApplicationException("Erro durante a carga do array de Equipes. ", ex)
        End Try
        '
        '   Libera Conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Relanca excessao
        If Not oExc Is Nothing Then Throw oExc
        '
        '   Retorna o lista
        CarregaArray = oList.ToArray(GetType(BOAlertaCerca))
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's private fields by column name. The reader must
    ''' supply all fifteen names in SqlSelect, or indexing by a missing name throws. Database NULL
    ''' becomes Nothing for nullable fields and String.Empty for the two text fields. The list query
    ''' in CarregaListaAK1Excecao lacks these columns, so its reader cannot be passed here.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOAlertaCerca)
        If oDR("COD_AC") IsNot DBNull.Value Then obj._CodAc = oDR("COD_AC") Else obj._CodAc = Nothing
        If oDR("COD_BASE") IsNot DBNull.Value Then obj._CodBase = oDR("COD_BASE") Else obj._CodBase = Nothing
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then obj._CodChamado = oDR("COD_CHAMADO") Else obj._CodChamado = Nothing
        If oDR("COD_DECISAO") IsNot DBNull.Value Then obj._CodDecisao = oDR("COD_DECISAO") Else obj._CodDecisao = Nothing
        If oDR("COD_EQUIPE") IsNot DBNull.Value Then obj._CodEquipe = oDR("COD_EQUIPE") Else obj._CodEquipe = Nothing
        If oDR("COD_EVENTO") IsNot DBNull.Value Then obj._CodEvento = oDR("COD_EVENTO") Else obj._CodEvento = Nothing
        If oDR("COD_LOCAL") IsNot DBNull.Value Then obj._CodLocal = oDR("COD_LOCAL") Else obj._CodLocal = Nothing
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then obj._CodHospital = oDR("COD_HOSPITAL") Else obj._CodHospital = Nothing
        ' An empty string stands for NULL text. ParametrosSqlCommand turns it back into NULL on
        ' save, so loading and saving round-trip consistently.
        If oDR("DADOS_ADICIONAIS") IsNot DBNull.Value Then obj._DadosAdicionais = oDR("DADOS_ADICIONAIS") Else obj._DadosAdicionais = String.Empty
        If oDR("DATAHORA") IsNot DBNull.Value Then obj._Datahora = oDR("DATAHORA") Else obj._Datahora = Nothing
        ' Same NULL-to-empty rule as DADOS_ADICIONAIS.
        If oDR("DESCRICAO") IsNot DBNull.Value Then obj._Descricao = oDR("DESCRICAO") Else obj._Descricao = String.Empty
        If oDR("STATUS") IsNot DBNull.Value Then obj._Status = oDR("STATUS") Else obj._Status = Nothing
        If oDR("TIPO_ALERTA") IsNot DBNull.Value Then obj._TipoAlerta = oDR("TIPO_ALERTA") Else obj._TipoAlerta = Nothing
        ' TSTAMP arrives as the INT produced by SqlSelect's cast. Salva later compares this value
        ' in its concurrency check.
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing
        If oDR("DATAHORA_EVENTO") IsNot DBNull.Value Then obj._DatahoraEvento = oDR("DATAHORA_EVENTO") Else obj._DatahoraEvento = Nothing
    End Sub


    ''' <summary>
    ''' Returns a DataTable of seven display columns. The team name is taken from EQUIPES by
    ''' COD_EQUIPE, then an optional exact team name and Filtro are applied, and rows are ordered by
    ''' DATAHORA. The INNER JOIN drops alerts whose COD_EQUIPE is NULL or matches no team row.
    ''' </summary>
    Public Shared Function CarregaDTConsulta(Filtro As FiltroAlertaCerca, _
                                             sEquipeNome As String, _
                                            Optional nMaxReg As Integer = 0, _
                                             Optional Trans As Object = Nothing, _
                                             Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable


        '
        '   Acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '
            '   Conexão de leitura (SomenteLeitura = True por default)
            Try
                ' The database comes from UseDB, which defaults to Producao.
                oCn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
            End Try
        Else
            '
            '   Usa mesma transação da Base de Conhecimento
            oCn = Trans.Connection
        End If
        '
        Try
            Using oCmd As New SqlClient.SqlCommand
                '
                '   Monta instrucao SQL
                sb = New System.Text.StringBuilder
                ' The builder holds only "SELECT " here, so the Replace just below changes this
                ' word alone. For nMaxReg = 100 the text becomes "SELECT TOP 100 ".
                sb.Append("SELECT ")
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' The leading tab-space keeps a separator between the keyword or the TOP clause
                ' and the first column.
                sb.Append("	 P.COD_AC ")
                sb.Append("	,E.NOME ")
                sb.Append("	,P.TIPO_ALERTA ")
                sb.Append("	,P.STATUS ")
                sb.Append("	,P.DATAHORA ")
                sb.Append("	,P.COD_CHAMADO ")
                sb.Append("	,P.DESCRICAO ")
                sb.Append(" FROM	ALERTAS_CERCA P ")
                ' The aliases matter: MontaFiltros writes "P." columns, and the team name filter
                ' uses "E.".
                sb.Append(" INNER JOIN EQUIPES E ON E.COD_EQUIPE = P.COD_EQUIPE ")

                ' The team name is compared exactly, not with LIKE. Setting bWhere before
                ' MontaFiltros makes its first predicate start with AND. An empty or Nothing name
                ' adds no clause.
                If sEquipeNome <> String.Empty Then
                    bWhere = True
                    sb.Append(" WHERE ")
                    sb.Append("	E.NOME = @EquipeNome ")
                    oCmd.Parameters.AddWithValue("@EquipeNome", sEquipeNome)
                End If

                ' The filters are appended after the optional team clause and before ORDER BY,
                ' which must stay last.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                sb.Append(" ORDER BY P.DATAHORA ")

                '   Pesquisa registros
                oCmd.CommandText = sb.ToString
                ' The transaction and connection are set on the command that the adapter uses as
                ' its select command.
                oCmd.Connection = oCn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                ' A new table replaces the one created at declaration. On failure it is never
                ' returned, because the exception is rethrown.
                dt = New DataTable
                ' Fill executes oCmd and adds one DataTable column per select item, using the
                ' item's column name.
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            ' The exception is wrapped with message text looked up by key and held until the
            ' connection is released.
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), ex)
        End Try
        '
        '   Libera Conexao
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Relanca excessao
        If Not oExc Is Nothing Then Throw oExc
        '
        CarregaDTConsulta = dt
    End Function

    ''' <summary>
    ''' Writes obj as a single INSERT or UPDATE, in its own transaction that it commits, or in the
    ''' caller's transaction, which it leaves open. An update matches only while the stored stamp is
    ''' unchanged. A statement that affects zero rows raises the "data changed" error and rolls back
    ''' the method's own transaction. After success it stores the new code for a plain insert and
    ''' refreshes _Tstamp, except for a SaveAs copy. Duplicate-key errors become a message naming
    ''' the six key columns.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAlertaCerca, _
                            Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean '   Indica se deverá inserir o registro com uma nova chave
        ' This flag decides who commits or rolls back and who releases the connection: this method
        ' only when it opened them itself.
        Dim bExternalTransaction As Boolean
        Dim oCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExc As ApplicationException = Nothing
        '
        '   Detecta se está sendo utilizada uma transação externa
        '   e acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '
            '   Não está sendo utilizada transação externa
            bExternalTransaction = False
            '
            '   Abre conexao de gravacao
            Try
                ' The write connection targets obj.CurrentDB.
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End Try
        Else
            '
            '   Está sendo utilizada uma transação externa
            bExternalTransaction = True
            ' The caller keeps ownership of this connection and its transaction. Nothing below
            ' commits, disposes or releases them.
            oCn = Trans.Connection
        End If
        '
        Try
            '   Cria uma transacao
            If Not bExternalTransaction Then Trans = oCn.BeginTransaction
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                '   Acerta a conexao e a transaction no oCmd
                oCmd.Connection = oCn
                ' Both branches reach this with Trans set, so every command here runs inside a
                ' transaction. Trans is late-bound, so the assignment resolves at run time.
                oCmd.Transaction = Trans
                '
                '   Determina se irá inserir o registro com uma nova chave
                sb = New System.Text.StringBuilder
                ' Inserts when there is no code yet, or when SaveAs asks for a copy under the
                ' code already set; every other case updates by COD_AC. bInsert ends up True
                ' only for the insert whose new code comes from the database.
                If Not obj._CodAc.HasValue Or (obj.SaveAs And obj._CodAc.HasValue) Then
                    ' True at first for both insert forms. The SaveAs branch below lowers it,
                    ' because that copy already has its code.
                    bInsert = True
                    '
                    '   SQL para inclusão do registro
                    sb.Append("INSERT INTO ALERTAS_CERCA( ")
                    ' COD_AC is left out so the database assigns it, and it is read back with
                    ' @@IDENTITY afterwards. TSTAMP is never written by this class.
                    sb.Append("	COD_BASE ")
                    sb.Append("	,COD_CHAMADO ")
                    sb.Append("	,COD_DECISAO ")
                    sb.Append("	,COD_EQUIPE ")
                    sb.Append("	,COD_EVENTO ")
                    sb.Append("	,COD_LOCAL ")
                    sb.Append("	,COD_HOSPITAL ")
                    sb.Append("	,DADOS_ADICIONAIS ")
                    sb.Append("	,DATAHORA ")
                    sb.Append("	,DESCRICAO ")
                    sb.Append("	,STATUS ")
                    sb.Append("	,TIPO_ALERTA ")
                    sb.Append("	,DATAHORA_EVENTO ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@COD_BASE ")
                    sb.Append("	,@COD_CHAMADO ")
                    sb.Append("	,@COD_DECISAO ")
                    sb.Append("	,@COD_EQUIPE ")
                    sb.Append("	,@COD_EVENTO ")
                    sb.Append("	,@COD_LOCAL ")
                    sb.Append("	,@COD_HOSPITAL ")
                    sb.Append("	,@DADOS_ADICIONAIS ")
                    sb.Append("	,@DATAHORA ")
                    sb.Append("	,@DESCRICAO ")
                    sb.Append("	,@STATUS ")
                    sb.Append("	,@TIPO_ALERTA ")
                    sb.Append("	,@DATAHORA_EVENTO ")
                    sb.Append(") ")
                    '
                    '   Verifica se o registro deverá ser inserido com uma nova chave
                    If obj.SaveAs AndAlso obj._CodAc.HasValue Then
                        ' No identity read is needed, since the code is supplied.
                        bInsert = False
                        '
                        '   Inclui CodAc na montagem do SQL
                        sb.Replace(",TIPO_ALERTA", ",TIPO_ALERTA ,COD_AC ")
                        sb.Replace(",@TIPO_ALERTA", ",@TIPO_ALERTA ,@COD_AC ")
                    End If
                Else
                    '
                    '   SQL para alteração do registro
                    sb.Append("UPDATE ALERTAS_CERCA SET ")
                    ' Every data column is overwritten. A field left Nothing or empty in obj
                    ' clears the stored value to NULL.
                    sb.Append("	COD_BASE = @COD_BASE ")
                    sb.Append("	,COD_CHAMADO = @COD_CHAMADO ")
                    sb.Append("	,COD_DECISAO = @COD_DECISAO ")
                    sb.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                    sb.Append("	,COD_EVENTO = @COD_EVENTO ")
                    sb.Append("	,COD_LOCAL = @COD_LOCAL ")
                    sb.Append("	,COD_HOSPITAL = @COD_HOSPITAL ")
                    sb.Append("	,DADOS_ADICIONAIS = @DADOS_ADICIONAIS ")
                    sb.Append("	,DATAHORA = @DATAHORA ")
                    sb.Append("	,DESCRICAO = @DESCRICAO ")
                    sb.Append("	,STATUS = @STATUS ")
                    sb.Append("	,TIPO_ALERTA = @TIPO_ALERTA ")
                    sb.Append("	,DATAHORA_EVENTO = @DATAHORA_EVENTO ")
                    sb.Append("WHERE	COD_AC = @COD_AC ")
                    ' @COD_AC is added here only for updates. ParametrosSqlCommand adds it only
                    ' for SaveAs copies, so no path defines the name twice.
                    oCmd.Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
                    ' The update matches only while the stored row version still equals the
                    ' one loaded by SqlSelect, where it was cast to INT. Casting the stored
                    ' version to INT too makes the two comparable. A row changed or deleted by
                    ' someone else since the load matches nothing.
                    sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    ' With a loaded stamp of 4711, the update changes the row only if
                    ' CAST([TSTAMP] AS INT) is still 4711.
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If
                ' The column parameters are added last. Named parameters do not depend on the
                ' order in which they are added.
                ParametrosSqlCommand(oCmd, obj)
                '
                '   Executa instrução SQL
                oCmd.CommandText = sb.ToString
                ' For an update, zero rows means the row changed or vanished since it was loaded.
                ' The method rolls back only its own transaction. Exit Try skips the identity
                ' read, the stamp read and the commit. Finally then runs, and the held error is
                ' thrown at the end of the method. A caller's transaction is left for the caller
                ' to roll back.
                If oCmd.ExecuteNonQuery() = 0 Then
                    oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")))
                    If Not bExternalTransaction Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                '
                '   Verifica se deverá atualizar o Codigo aps a inclusão do registro
                If bInsert Then
                    ' The parameters are cleared because the scalar query takes none. @@IDENTITY
                    ' gives the last identity value produced in this session, which is stored as
                    ' the new COD_AC.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAc = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' The same command is reused inside the same transaction, so the stamp read
                    ' sees this method's own uncommitted change.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ALERTAS_CERCA WHERE COD_AC = @COD_AC"
                    oCmd.Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
                    ' This covers a plain insert and an update. A failed update never reaches
                    ' here, because Exit Try skipped it.
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            '
            '   Aplica as alterações e encerra a transação
            If Not bExternalTransaction Then
                ' Only a transaction this method began is committed. A caller's transaction stays
                ' open.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Either of the two duplicate-key error numbers becomes the "already registered"
            ' message listing the six key columns. Every other SQL error gets the generic save
            ' message.
            If (ex.Number = SQL_CHAVE_DUPLICADA) Or (ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), _
                                                              TeldeRex.ML.Valor("TabALERTAS_CERCASingular"), _
                                                              String.Format("{0} {1},{2},{3},{4},{5},{6}.", _
                                                                            TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColCOD_DECISAO"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColCOD_EQUIPE"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColCOD_EVENTO"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColCOD_LOCAL"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColDATAHORA"), _
                                                                            TeldeRex.ML.Valor("frmAlertasCercasColTIPO_ALERTA"))), ex)
            Else
                oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), _
                                                              TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End If
            ' Trans is still Nothing when BeginTransaction itself failed. A transaction whose
            ' Connection is Nothing was already completed or ended by the server, and calling
            ' Rollback on it would throw.
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally runs before this propagates. It clears the code and stamp for a failed
            ' insert and releases the connection.
            Throw oExc
        Catch ex As Exception
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), _
                                                          TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            ' Same rollback guard as for SQL errors, applied to any other failure.
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The exception leaves after Finally. The final Throw at the end of the method is
            ' reached only through Exit Try.
            Throw oExc
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso oExc IsNot Nothing Then obj._CodAc = Nothing : obj._Tstamp = Nothing
            '
            '   Libera a conexão
            If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oCn)
        End Try
        '
        '   Verifica se houve alguma excessão
        If Not oExc Is Nothing Then Throw oExc
    End Sub

    ''' <summary>
    ''' Adds one named parameter per data column. A value goes through AddWithValue, which infers
    ''' the SQL type from the .NET value. An absent value gets an explicitly typed parameter holding
    ''' DBNull.Value, which stores NULL. Empty strings count as absent, so "" is saved as NULL, and
    ''' CarregaDR turns it back into String.Empty.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, _
                                            ByVal obj As BOAlertaCerca)
        '
        With oCmd
            ' Only a SaveAs copy sends its code. Plain inserts let the database assign it, and
            ' updates add @COD_AC themselves.
            If obj.SaveAs AndAlso obj._CodAc.HasValue Then .Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
            ' When _CodBase is Nothing, @COD_BASE becomes an Int parameter set to DBNull.Value.
            ' The lines below follow the same pattern, each with its column's type.
            If obj._CodBase.HasValue Then .Parameters.AddWithValue("@COD_BASE", obj._CodBase.Value) Else .Parameters.Add("@COD_BASE", SqlDbType.Int) : .Parameters("@COD_BASE").Value = DBNull.Value
            If obj._CodChamado.HasValue Then .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value) Else .Parameters.Add("@COD_CHAMADO", SqlDbType.Int) : .Parameters("@COD_CHAMADO").Value = DBNull.Value
            If obj._CodDecisao.HasValue Then .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value) Else .Parameters.Add("@COD_DECISAO", SqlDbType.Int) : .Parameters("@COD_DECISAO").Value = DBNull.Value
            If obj._CodEquipe.HasValue Then .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value) Else .Parameters.Add("@COD_EQUIPE", SqlDbType.Int) : .Parameters("@COD_EQUIPE").Value = DBNull.Value
            If obj._CodEvento.HasValue Then .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value) Else .Parameters.Add("@COD_EVENTO", SqlDbType.Int) : .Parameters("@COD_EVENTO").Value = DBNull.Value
            If obj._CodLocal.HasValue Then .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value) Else .Parameters.Add("@COD_LOCAL", SqlDbType.Int) : .Parameters("@COD_LOCAL").Value = DBNull.Value
            If obj._CodHospital.HasValue Then .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value) Else .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int) : .Parameters("@COD_HOSPITAL").Value = DBNull.Value
            ' A description or extra text of "" is stored as NULL, not as an empty string.
            If obj._DadosAdicionais <> String.Empty Then .Parameters.AddWithValue("@DADOS_ADICIONAIS", obj._DadosAdicionais) Else .Parameters.Add("@DADOS_ADICIONAIS", SqlDbType.VarChar) : .Parameters("@DADOS_ADICIONAIS").Value = DBNull.Value
            ' A missing date-time is sent as a typed DateTime NULL.
            If obj._Datahora.HasValue Then .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value) Else .Parameters.Add("@DATAHORA", SqlDbType.DateTime) : .Parameters("@DATAHORA").Value = DBNull.Value
            If obj._Descricao <> String.Empty Then .Parameters.AddWithValue("@DESCRICAO", obj._Descricao) Else .Parameters.Add("@DESCRICAO", SqlDbType.VarChar) : .Parameters("@DESCRICAO").Value = DBNull.Value
            If obj._Status.HasValue Then .Parameters.AddWithValue("@STATUS", obj._Status.Value) Else .Parameters.Add("@STATUS", SqlDbType.Int) : .Parameters("@STATUS").Value = DBNull.Value
            If obj._TipoAlerta.HasValue Then .Parameters.AddWithValue("@TIPO_ALERTA", obj._TipoAlerta.Value) Else .Parameters.Add("@TIPO_ALERTA", SqlDbType.Int) : .Parameters("@TIPO_ALERTA").Value = DBNull.Value
            If obj._DatahoraEvento.HasValue Then .Parameters.AddWithValue("@DATAHORA_EVENTO", obj._DatahoraEvento.Value) Else .Parameters.Add("@DATAHORA_EVENTO", SqlDbType.Int) : .Parameters("@DATAHORA_EVENTO").Value = DBNull.Value

        End With
    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_AC matches obj, in its own transaction or the caller's. An empty
    ''' _CodAc throws on .Value inside the Try and surfaces as the removal error. The count from
    ''' ExecuteNonQuery is not examined, so a code with no row completes without error. obj's
    ''' fields, including its code, are left unchanged.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAlertaCerca, _
                             Optional ByVal Trans As Object = Nothing)
        Dim bExternalTransaction As Boolean
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExc As ApplicationException = Nothing
        '
        '   Detecta se está sendo utilizada uma transação externa
        '   e acerta conexao a ser utilizada
        If Trans Is Nothing Then
            '
            '   Não está sendo utilizada transação externa
            bExternalTransaction = False
            '
            '   Abre conexao de gravacao
            Try
                ' As in Salva, the connection is opened on obj.CurrentDB.
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End Try
        Else
            '
            '   Está sendo utilizada uma transação externa
            bExternalTransaction = True
            ' The caller owns this connection. It is neither released nor committed here.
            oCn = Trans.Connection
        End If
        '
        Try
            '   Cria uma transacao
            If Not bExternalTransaction Then Trans = oCn.BeginTransaction
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                '   Acerta a conexao e a transaction no oCmd
                oCmd.Connection = oCn
                ' The command joins whichever transaction is active: the one begun just above, or
                ' the caller's.
                oCmd.Transaction = Trans
                '
                With oCmd
                    '
                    '   Monta instrucao SQL
                    sb = New StringBuilder
                    sb.Append("DELETE FROM ALERTAS_CERCA ")
                    sb.Append("WHERE	COD_AC = @COD_AC ")
                    ' The code comes from obj. No stamp check is made, so the row is removed even
                    ' if it changed since it was loaded.
                    .Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
                    '
                    '   Executa instrução SQL
                    .CommandText = sb.ToString
                    ' The delete runs inside the transaction, so a later failure in this method
                    ' rolls it back.
                    .ExecuteNonQuery()
                End With
            End Using
            '
            '   Aplica as alterações e encerra a transação
            If Not bExternalTransaction Then
                ' Only this method's own transaction is committed and disposed.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Rows that depend on this record produce the dependency error number, which is mapped
            ' to its own message. Every other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            Else
                oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            End If
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                ' Same guard as in Salva: Rollback is skipped when the transaction no longer has a
                ' connection, and a caller's transaction is never touched.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ' Any other failure, including an empty code, gets the generic removal message. The
            ' error is held until the connection is released, then thrown.
            oExc = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCASingular")), ex)
            If Not bExternalTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        '
        '   Libera a conexão
        If Not bExternalTransaction Then DBControl.ReleaseDBConnection(oCn)
        '
        '   Verifica se houve erro durante remoção do banco
        If Not oExc Is Nothing Then Throw oExc
    End Sub
#End Region

End Class
