' Reads and writes rows of the TIPOS_TRANSPORTE table for BOTipoTransporte objects through shared
' methods that all follow one pattern: when Trans is given they use the caller's transaction and
' its connection, and otherwise they open a connection with GetDBConnection and release it at the
' end. Queries start from SqlSelect or from their own column list, take their WHERE clause from
' MontaFiltros, and CarregaDR maps each row into an object. Salva and Remove change the main table
' and then repeat the change on a table of the same name in the database named by UserDW, inside
' one transaction, with ParametrosSqlCommand supplying the column values. Errors are wrapped in an
' ApplicationException with a localised message, and the owned connection is released before the
' exception reaches the caller.
Imports System.Text
Imports TeldeRex

Public Class DBTipoTransporte

   Friend BOTipoTransporte As Object

#Region "Rotinas de Carregamento"

#Region "CARGA UNICA"

   ''' <summary>
   ''' Loads the row whose COD_TPTRAN equals CodTptran into obj and returns True. If no row matches,
   ''' it returns False and leaves obj as it was. obj.CurrentDB picks the database only when Trans
   ''' is Nothing; with Trans, the caller's connection is used and is not released here.
   ''' </summary>
   Public Shared Function Carrega(ByRef obj As BOTipoTransporte, CodTptran As Integer, Optional Trans As Object = Nothing) As Boolean
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim DR As SqlClient.SqlDataReader = Nothing
       Dim bOK As Boolean = False

       If Trans Is Nothing Then
           'Conecta com o BD
           Try
               DBConn = GetDBConnection(obj.CurrentDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           DBConn = Trans.Connection
       End If

       Try
           sql = New StringBuilder
           sql.Append(SqlSelect())
           sql.Append("WHERE  COD_TPTRAN = @COD_TPTRAN ")
           Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql.ToString, DBConn)
               oCmd.Parameters.AddWithValue("@COD_TPTRAN", CodTptran)
               If Not Trans Is Nothing Then oCmd.Transaction = Trans

               DR = oCmd.ExecuteReader()
               If DR.Read Then
                   bOK = True
                   CarregaDR(DR, obj)
               End If
               DR.Close()
           End Using

       Catch ex As Exception
           ' The reader may still be open when the failure happens, so it is closed here. The
           ' error is kept in exFault rather than thrown, so the owned connection is released
           ' first at the next step.
           FechaDataReader(DR)
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), ex)
       End Try

       If Trans Is Nothing Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then
           Throw exFault
       End If

       Return bOK
   End Function

   ''' <summary>
   ''' Works like Carrega but matches on NOME. Only the first row read is loaded, and with no ORDER
   ''' BY the server decides which row that is when several rows share a name. The function has no
   ''' As clause, so the found flag comes back typed as Object.
   ''' </summary>
   Public Shared Function CarregaAK1(ByRef obj As BOTipoTransporte, Nome as String, Optional Trans As Object = Nothing)
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim DR As SqlClient.SqlDataReader = Nothing
       Dim bOK As Boolean = False

       If Trans Is Nothing Then
           'Conecta com o BD
           Try
               ' This lookup reads the database that obj.CurrentDB holds.
               DBConn = GetDBConnection(obj.CurrentDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           DBConn = Trans.Connection
       End If

       Try
           Using oCmd As New SqlClient.SqlCommand
               sql = New StringBuilder
               sql.Append(SqlSelect())
               sql.Append("WHERE  NOME = @NOME ")
               oCmd.Parameters.AddWithValue("@NOME", Nome)

               oCmd.CommandText = sql.ToString
               oCmd.Connection = DBConn
               If Not Trans Is Nothing Then oCmd.Transaction = Trans

               DR = oCmd.ExecuteReader()
               If DR.Read Then
                   bOK = True
                   CarregaDR(DR, obj)
               End If
               DR.Close()
               DR = Nothing
           End Using

       Catch ex As Exception
           FechaDataReader(DR)
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), ex)
       End Try

       If Trans Is Nothing Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then
           Throw exFault
       End If

       Return bOK
   End Function


#End Region


   ''' <summary>
   ''' Fills oList with one item per row that passes Filtro, sorted by name, and leaves out every
   ''' code listed in oExceptionList. UseDB chooses the database only when Trans is Nothing. An
   ''' nMaxReg of zero or less means no row limit.
   ''' </summary>
   Public Shared Sub CarregaListaAK1Excecao(oList as Object, Filtro As FiltroTipoTransporte, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim DR As SqlClient.SqlDataReader = Nothing
       Dim bWhere As Boolean = False

       If Trans Is Nothing Then
           'Conecta com o BD
           Try
               DBConn = GetDBConnection(UseDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           DBConn = Trans.Connection
       End If

       Try
           Using oCmd As New SqlClient.SqlCommand
               sql = New StringBuilder
               sql.Append("SELECT	")
               ' With nMaxReg = 50 the text becomes "SELECT TOP 50 COD_TPTRAN, NOME ...", with the
               ' number written into the SQL text itself.
               If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

               sql.Append("COD_TPTRAN, NOME ")
               ' The alias P is needed because MontaFiltros writes its conditions as P.column.
               sql.Append("FROM	TIPOS_TRANSPORTE AS P ")

               'Monta filtros
               MontaFiltros(Filtro, sql, oCmd, bWhere)

               'Monta Exceptions
               If oExceptionList IsNot Nothing AndAlso  oExceptionList.Items.count>0 then
                   ' bWhere comes back from MontaFiltros set to True if a WHERE was already written.
                   If Not bWhere Then
                       sql.Append(" WHERE ")
                       bWhere = True
                   Else
                       sql.Append(" AND ")
                   End If
                   ' Each exception value gets its own numbered parameter. With three items the
                   ' clause reads "COD_TPTRAN NOT IN ( @EXC0,@EXC1,@EXC2 )". A list that is
                   ' Nothing or empty adds no clause, so an empty IN list is never produced.
                   sql.Append(" COD_TPTRAN NOT IN ( ")
                   Dim sExc As New StringBuilder
                   Dim nExc As Integer = 0
                   ' Each item's Value is compared with COD_TPTRAN, so the exception list must
                   ' carry codes in Value.
                   For Each itm As SyleNia.ListItem In oExceptionList.Items
                       If sExc.Length > 0 Then sExc.Append(",")
                       sExc.Append("@EXC" & nExc.ToString)
                       oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, itm.Value)
                       nExc += 1
                   Next
                   sql.Append(sExc.ToString)
                   sql.Append(" ) ")
               End If
              
               ' ORDER BY 2 sorts on the second selected column, NOME.
               sql.Append("ORDER BY 2 ")

               oCmd.CommandText = sql.ToString
               oCmd.Connection = DBConn
               If Not Trans Is Nothing Then oCmd.Transaction = Trans

               DR = oCmd.ExecuteReader()
               ' The list is cleared only after the query has run, so a failing query leaves the
               ' previous items in place.
               oList.Items.Clear()

               Do While DR.Read
                   ' DR.Item(1) is NOME and DR.Item(0) is COD_TPTRAN, following the column order
                   ' written above.
                   oList.Items.Add( new SyleNia.ListItem( DR.Item(1), DR.Item(0)))
               Loop
               DR.Close()
               DR = Nothing
           End Using

       Catch ex As Exception
           FechaDataReader(DR)
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_TRANSPORTEPlural")), ex)
       End Try

       If Trans Is Nothing Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then
           Throw exFault
       End If
   End Sub

#Region "SELECT LISTA"

   ''' <summary>
   ''' Returns one new BOTipoTransporte for each row that passes Filtro, in the order the server
   ''' returns them, since no ORDER BY is added. The result is an empty array when nothing matches.
   ''' </summary>
   Public Shared Function CarregaArray(Filtro As FiltroTipoTransporte, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOTipoTransporte()
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim DR As SqlClient.SqlDataReader = Nothing
       Dim bWhere As Boolean = False
       Dim ListReturn As New ArrayList

       If Trans Is Nothing Then
           'Conecta com o BD
           Try
               DBConn = GetDBConnection(UseDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           DBConn = Trans.Connection
       End If

       Try
           Dim obj As BOTipoTransporte
           Using oCmd As New SqlClient.SqlCommand
               sql = New StringBuilder
               sql.Append(SqlSelect())

               If nMaxReg > 0 Then
                   ' Replace changes every "SELECT" in the builder. SqlSelect contains the word
                   ' once, at the start, and this runs before MontaFiltros adds any text, so only
                   ' the head becomes "SELECT TOP n".
                   sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
               End If

               'Monta filtros
               MontaFiltros(Filtro, sql, oCmd, bWhere)

               oCmd.CommandText = sql.ToString
               oCmd.Connection = DBConn
               If Not Trans Is Nothing Then oCmd.Transaction = Trans

               DR = oCmd.ExecuteReader()
               Do While DR.Read
                   obj = New BOTipoTransporte
                   CarregaDR(DR, obj)
                   ' Rows are collected in an untyped ArrayList, and ToArray with the element type
                   ' then turns them into the typed array returned at the end.
                   ListReturn.Add(obj)
               Loop
               DR.Close()
               DR = Nothing
           End Using

       Catch ex As Exception
           FechaDataReader(DR)
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_TRANSPORTEPlural")), ex)
       End Try

       If Trans Is Nothing Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then
           Throw exFault
       End If

       Return CType(ListReturn.ToArray(GetType(BOTipoTransporte)), BOTipoTransporte())
   End Function

   ''' <summary>
   ''' Fills oDados with the number of rows that pass oFiltro and the largest TSTAMP among them,
   ''' cast to INT.
   ''' </summary>
   Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, oFiltro As FiltroTipoTransporte, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim DR As SqlClient.SqlDataReader = Nothing
       Dim bWhere As Boolean = False

       If Trans Is Nothing Then
           'Conecta com o BD
           Try
               DBConn = GetDBConnection(UseDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           DBConn = Trans.Connection
       End If

       Try
           Using oCmd As New SqlClient.SqlCommand
               sql = New StringBuilder
               sql.Append("SELECT	")
               sql.Append("COUNT(*) CONTA,   ")
               ' An aggregate query without GROUP BY always returns exactly one row. When nothing
               ' matches, CONTA is 0 and MAX_TS is NULL.
               sql.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
               sql.Append("FROM	TIPOS_TRANSPORTE AS P ")

               'Monta filtros
               MontaFiltros(oFiltro, sql, oCmd, bWhere)

               oCmd.CommandText = sql.ToString
               oCmd.Connection = DBConn
               If Not Trans Is Nothing Then oCmd.Transaction = Trans

               DR = oCmd.ExecuteReader()
               If DR.Read Then
                   If Not DR.Item("CONTA") Is DBNull.Value Then oDados.nConta = CType(DR.Item("CONTA"), Integer)
                   If Not DR.Item("MAX_TS") Is DBNull.Value Then
                       oDados.nMaxTS = DR.Item("MAX_TS")
                   Else
                       ' A NULL maximum, meaning no rows matched, is stored as Nothing.
                       oDados.nMaxTS = Nothing
                   End If
               End If
               DR.Close()
               DR = Nothing
           End Using

       Catch ex As Exception
           FechaDataReader(DR)
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_TRANSPORTEPlural")), ex)
       End Try

       If Trans Is Nothing Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then
           Throw exFault
       End If
   End Sub

#End Region

   'Monta filtros
   Protected Shared Sub MontaFiltros(Filtro As FiltroTipoTransporte, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
       ' Adds one condition, and its parameter on oCmd, for each filter value that is set, so sb
       ' and oCmd must belong to the same query. A Nothing Filtro adds nothing. For example, Ativo
       ' = True with CodTptranI = 5 produces " WHERE P.ATIVO = @Ativo AND P.COD_TPTRAN >=
       ' @CodTptranI".
       If Not Filtro Is Nothing Then

           If (Not Filtro.Ativo Is Nothing) Then
               If Not bWhere Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.ATIVO = @Ativo ")
               oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
           End If

           If (Not Filtro.CodTptran Is Nothing) Then
               If Not bWhere Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_TPTRAN = @CodTptran ")
               oCmd.Parameters.AddWithValue("@CodTptran", Filtro.CodTptran.Value)
           End If
           If (Not Filtro.CodTptranI Is Nothing) Then
               If Not bWhere Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               ' CodTptranI and CodTptranF are inclusive bounds. They can be combined with each
               ' other and with CodTptran.
               sb.Append("	P.COD_TPTRAN >= @CodTptranI ")
               oCmd.Parameters.AddWithValue("@CodTptranI", Filtro.CodTptranI.Value)
           End If
           If (Not Filtro.CodTptranF Is Nothing) Then
               If Not bWhere Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_TPTRAN <= @CodTptranF ")
               oCmd.Parameters.AddWithValue("@CodTptranF", Filtro.CodTptranF.Value)
           End If
           ' In VB a Nothing string compares equal to String.Empty, so a Nome that is not set adds
           ' no condition. LIKE uses the value exactly as given, so a Nome without wildcard
           ' characters acts as an equality test.
           If  (Filtro.Nome <> String.Empty) Then
               If Not bWhere Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.NOME LIKE @Nome ")
               oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
           End If

       End If

   End Sub

#Region "SELECT UNICO"

   ''' <summary>
   ''' Builds the column list that Carrega, CarregaAK1 and CarregaArray share and that CarregaDR
   ''' reads by name. It contains "SELECT" once, at the start, which CarregaArray's TOP replacement
   ''' depends on.
   ''' </summary>
   Protected Shared Function SqlSelect() As String
       Dim sql As New StringBuilder
       sql.Append("SELECT	ATIVO ")
       sql.Append("	,COD_TPTRAN ")
       sql.Append("	,NOME ")
       ' TSTAMP is cast to INT so obj._Tstamp can hold it as a number, and Salva compares it in
       ' the same form.
       sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
       sql.Append("FROM	TIPOS_TRANSPORTE AS P ")
       Return sql.ToString
   End Function

   ''' <summary>
   ''' Copies the current reader row into obj's fields by column name. NULL columns become Nothing,
   ''' except NOME, which becomes String.Empty. ParametrosSqlCommand turns an empty name back into
   ''' NULL, so a NULL name stays NULL after a load and a save.
   ''' </summary>
   Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOTipoTransporte)
       If oDR.Item("ATIVO") IsNot DBNull.value Then obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?) Else obj._Ativo = Nothing
       If oDR.Item("COD_TPTRAN") IsNot DBNull.value Then obj._CodTptran = oDR.Item("COD_TPTRAN") Else obj._CodTptran = Nothing
       If oDR.Item("NOME") IsNot DBNull.value Then obj._Nome = CType(oDR.Item("NOME"), String) Else obj._Nome = String.Empty
       If oDR.Item("TSTAMP") IsNot DBNull.value Then obj._Tstamp = oDR.Item("TSTAMP") Else obj._Tstamp = nothing
   End Sub

#End Region

#End Region

#Region "Rotinas de Gravação"

   ''' <summary>
   ''' Inserts obj when _CodTptran is Nothing and otherwise updates that row. It then applies the
   ''' same change to the copy table and reads the new TSTAMP back into obj. Without Trans, it opens
   ''' its own connection and transaction and commits at the end; with Trans, committing or rolling
   ''' back is left to the caller.
   ''' </summary>
   Public Shared Sub Salva(ByRef obj As BOTipoTransporte, Optional Trans As Object = Nothing)
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim bCriar As Boolean
       Dim bExternalTrans As Boolean


       If Trans Is Nothing Then
           bExternalTrans = False

           'Conecta com o BD
           Try
               DBConn = GetDBConnection(obj.CurrentDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           bExternalTrans = True
           DBConn = Trans.Connection
       End If

       Try
           If Not bExternalTrans Then Trans = DBConn.BeginTransaction
           Using oCmd As New SqlClient.SqlCommand
               oCmd.Connection = DBConn
               oCmd.Transaction = Trans
               If UtilizarLinkServer Then
                   ' SET XACT_ABORT ON makes any runtime error roll back the whole transaction,
                   ' which SQL Server requires for writes to a linked server inside a transaction.
                   oCmd.CommandText = "SET XACT_ABORT ON"
                   oCmd.ExecuteNonQuery()
               End If

               sql = New StringBuilder
               With oCmd
                   If obj._CodTptran Is Nothing Then
                       bCriar = True
                       sql.Append("INSERT INTO TIPOS_TRANSPORTE( ")
                       sql.Append("	ATIVO ")
                       sql.Append("	,NOME ")
                       sql.Append(") VALUES ( ")
                       sql.Append("	@ATIVO ")
                       sql.Append("	,@NOME ")
                       sql.Append(") ")
                   Else
                       sql.Append("UPDATE TIPOS_TRANSPORTE SET ")
                       sql.Append("	ATIVO = @ATIVO ")
                       sql.Append("	,NOME = @NOME ")
                       sql.Append("WHERE	COD_TPTRAN = @COD_TPTRAN ")
                       ' Optimistic concurrency check. TSTAMP was read as INT by SqlSelect and is
                       ' compared in that form, so obj must come from Carrega, CarregaAK1 or
                       ' CarregaArray for the values to match.
                       sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                       .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                   End If
                   ParametrosSqlCommand(oCmd, obj)
                   .CommandText = sql.ToString
                   ' An update that touches zero rows means COD_TPTRAN is gone or its TSTAMP
                   ' differs from obj._Tstamp. Only a transaction opened here is rolled back. Exit
                   ' Try skips the remaining writes; Finally still runs, and the last line of the
                   ' method throws exFault.
                   If .ExecuteNonQuery() = 0 Then 'Dado alterado por outro usuário 
                       exFault = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_TRANSPORTESingular")))
                       If Not bExternalTrans Then
                           Trans.Rollback()
                           Trans.Dispose()
                           Trans = Nothing
                       End If
                       Exit Try
                   End If
               End With

               Dim sTabHist As String
               If UtilizarLinkServer Then
                   ' The copy table lives in the database named by UserDW. When UtilizarLinkServer
                   ' is set, it is reached through the SAPH_Historico linked server.
                   sTabHist = String.Format("SAPH_Historico.{0}.dbo.TIPOS_TRANSPORTE", UserDW)
               Else
                   sTabHist = String.Format("{0}.dbo.TIPOS_TRANSPORTE", UserDW)
               End If

               sql = New StringBuilder
               If bCriar Then
                   oCmd.Parameters.Clear()
                   ' The parameters are cleared because this query takes none. @@IDENTITY gives
                   ' the last identity value created on this connection, and it becomes obj's new
                   ' code.
                   oCmd.CommandText = "SELECT @@IDENTITY"
                   obj._CodTptran = CType(oCmd.ExecuteScalar, Integer)

                   ' The copy row is written with the same COD_TPTRAN as the row just inserted in
                   ' the main table.
                   sql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_TPTRAN, NOME ", sTabHist))
                   sql.Append(") VALUES ( ")
                   sql.Append("	@ATIVO ")
                   sql.Append("	,@COD_TPTRAN ")
                   sql.Append("	,@NOME ")
                   sql.Append(") ")
               Else
                   oCmd.Parameters.Clear()
                   sql.Append(String.Format("UPDATE {0} SET ", sTabHist))
                   sql.Append("	ATIVO = @ATIVO ")
                   sql.Append("	,NOME = @NOME ")
                   sql.Append("WHERE	COD_TPTRAN = @COD_TPTRAN ")
               End If
               ' _CodTptran is set at this point on both paths, so ParametrosSqlCommand now also
               ' adds @COD_TPTRAN.
               ParametrosSqlCommand(oCmd, obj)
               oCmd.CommandText = sql.ToString
               If oCmd.ExecuteNonQuery() = 0 Then 'Esse erro nunca deveria acontecer. Se ocorrer, há um furo de concorrência
                   exFault = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_TRANSPORTESingular")))
                   If Not bExternalTrans Then
                       Trans.Rollback()
                       Trans.Dispose()
                       Trans = Nothing
                   End If
                   Exit Try
               End If
               ' The stored TSTAMP is read back, so a later Salva on this instance sends the
               ' current value.
               oCmd.Parameters.Clear()
               oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_TRANSPORTE WHERE COD_TPTRAN = @COD_TPTRAN"
               oCmd.Parameters.AddWithValue("@COD_TPTRAN", obj._CodTptran.Value)
               obj._Tstamp = CType(oCmd.ExecuteScalar, Integer)

           End Using

           If Not bExternalTrans Then
               Trans.Commit()
               Trans.Dispose()
               Trans = Nothing
           End If
       Catch dbexFault As SqlClient.SqlException
           ' Either duplicate-key error number produces a message saying that names may not
           ' repeat. Every other SQL error gets the generic save message.
           If dbexFault.Number = SQL_CHAVE_DUPLICADA Or dbexFault.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Registro Duplicado
               exFault = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTIPOS_TRANSPORTESingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposTransportesColNOME"))), dbexFault)
           Else
               exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), dbexFault)
           End If
           If Not bExternalTrans AndAlso Trans IsNot Nothing Then
               ' A SqlTransaction whose Connection is Nothing has already ended, and calling
               ' Rollback on it would throw, so only a transaction that is still open is rolled
               ' back.
               If Trans.Connection IsNot Nothing Then Trans.Rollback()
               Trans.Dispose()
               Trans = Nothing
           End If
           Throw exFault
       Catch ex As Exception
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), ex)
           If Not bExternalTrans AndAlso Trans IsNot Nothing Then
               If Trans.Connection IsNot Nothing Then Trans.Rollback()
               Trans.Dispose()
               Trans = Nothing
           End If
           Throw exFault
       Finally
           ' A failed insert leaves no row behind, so the object goes back to having no code.
           If bCriar AndAlso exFault IsNot Nothing Then obj._CodTptran = Nothing : obj._Tstamp = Nothing
           ' This runs on every path, including the throws in both Catch blocks, so an owned
           ' connection is always released.
           If Not bExternalTrans Then ReleaseDBConnection(DBConn)
       End Try
       If exFault IsNot Nothing Then Throw exFault
   End Sub

   ''' <summary>
   ''' Deletes obj's row from TIPOS_TRANSPORTE and then from the copy table, in its own transaction
   ''' when Trans is Nothing. Deleting zero rows is not treated as an error, and obj keeps its field
   ''' values afterwards.
   ''' </summary>
   Public Shared Sub Remove(ByRef obj As BOTipoTransporte, Optional Trans As Object = Nothing)
       Dim DBConn As SqlClient.SqlConnection = Nothing
       Dim sql As StringBuilder
       Dim exFault As ApplicationException = Nothing
       Dim bExternalTrans As Boolean

       If Trans Is Nothing Then
           bExternalTrans = False

           'Conecta com o BD
           Try
               DBConn = GetDBConnection(obj.CurrentDB)
           Catch exCON As Exception
               Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_TRANSPORTESingular")), exCON)
           End Try
       Else
           bExternalTrans = True
           DBConn = Trans.Connection
       End If

       Try
           If Not bExternalTrans Then Trans = DBConn.BeginTransaction
           Using oCmd As New SqlClient.SqlCommand
               oCmd.Connection = DBConn
               oCmd.Transaction = Trans
               With oCmd
                   If UtilizarLinkServer Then
                       oCmd.CommandText = "SET XACT_ABORT ON"
                       oCmd.ExecuteNonQuery()
                   End If

                   sql = New StringBuilder
                   sql.Append("DELETE FROM TIPOS_TRANSPORTE ")
                   sql.Append("WHERE	COD_TPTRAN = @COD_TPTRAN ")
                   ' If _CodTptran is Nothing, .Value throws inside the Try. That failure is
                   ' reported as a removal error, and a transaction opened here is rolled back.
                   .Parameters.AddWithValue("@COD_TPTRAN", obj._CodTptran.Value)
                   .CommandText = sql.ToString
                   .ExecuteNonQuery()

                   sql = New StringBuilder
                   If UtilizarLinkServer Then
                       ' The integer code is written directly into the SQL text, and the copy
                       ' table is named the same way as in Salva.
                       sql.Append(String.Format("DELETE FROM {1} WHERE COD_TPTRAN = {0} ", obj._CodTptran.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_TRANSPORTE", UserDW)))
                   Else
                       sql.Append(String.Format("DELETE FROM {1} WHERE COD_TPTRAN = {0} ", obj._CodTptran.Value, String.Format("{0}.dbo.TIPOS_TRANSPORTE", UserDW)))
                   End If
                   .CommandText = sql.ToString
                   .ExecuteNonQuery()
               End With
           End Using

           If Not bExternalTrans Then
               Trans.Commit()
               Trans.Dispose()
               Trans = Nothing
           End If
       Catch dbexFault As SqlClient.SqlException
           ' Any other SQL error gets the generic removal message instead of the dependency
           ' message.
           If dbexFault.Number = SQL_POSSUI_DEPENDENCIAS Then  'DELETE ou UPDATE instrução conflitando com TABELA REFERENCIA
               exFault = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTIPOS_TRANSPORTESingular")), dbexFault)
           Else
               exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), dbexFault)
           End If
           If Not bExternalTrans AndAlso Trans IsNot Nothing Then
               If Trans.Connection IsNot Nothing Then Trans.Rollback()
               Trans.Dispose()
               Trans = Nothing
           End If
       Catch ex As Exception
           exFault = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_TRANSPORTESingular")), ex)
           If Not bExternalTrans AndAlso Trans IsNot Nothing Then
               If Trans.Connection IsNot Nothing Then Trans.Rollback()
               Trans.Dispose()
               Trans = Nothing
           End If
       End Try

       ' Unlike Salva, Remove throws only here, after the owned connection has been released.
       If Not bExternalTrans Then ReleaseDBConnection(DBConn)

       If exFault IsNot Nothing Then Throw exFault
   End Sub

   Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOTipoTransporte)
       With oCmd
           If obj._Ativo Is Nothing then
               ' A null value is given an explicit SQL type, Bit here and VarChar for @NOME,
               ' because DBNull carries no type of its own.
               .Parameters.Add("@ATIVO", SqlDbType.Bit)
               .Parameters("@ATIVO").Value = DBNull.Value
           Else
               .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
           End If
           If obj._CodTptran IsNot Nothing Then .Parameters.AddWithValue("@COD_TPTRAN", obj._CodTptran.Value)
           ' A name that is empty or Nothing is stored as NULL, which matches how CarregaDR maps a
           ' NULL name to String.Empty.
           If obj._Nome <> String.Empty Then
               .Parameters.AddWithValue("@NOME", obj._Nome)
           Else
               .Parameters.Add("@NOME", SqlDbType.VarChar)
               .Parameters("@NOME").Value = DBNull.Value
           End If
       End With
   End Sub

#End Region
End Class
