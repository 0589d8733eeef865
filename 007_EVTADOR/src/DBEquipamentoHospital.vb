' Reads and writes rows of the EQUIPAMENTOS_HOSPITAIS table. It loads one row by key or by
' hospital and name, fills list controls and typed arrays from a filter, saves rows and deletes
' them. Every public method either opens its own connection through GetDBConnection or borrows the
' connection of the caller's Trans. It stores any failure in a local exception, releases only a
' connection it opened itself, and then throws. Queries are built from SqlSelect plus
' MontaFiltros, and rows are mapped by CarregaDR, so all three must agree on column names and the
' alias P. Salva and Remove keep a mirrored copy in a history table inside the same transaction.
Imports System.Text
Imports TeldeRex
Public Class DBEquipamentoHospital

    Friend BOEquipamentoHospital As Object

    ''' <summary>
    ''' Returns True and fills obj through CarregaDR when a row has key CodEqHosp. Returns False and
    ''' leaves obj untouched when no row matches. Without Trans, the database chosen by
    ''' obj.CurrentDB is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEquipamentoHospital, ByVal CodEqHosp As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        ' With no transaction this method owns the connection. A connection failure is rethrown at
        ' once because there is nothing yet to release.
        If (Trans Is Nothing) Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            ' With a transaction the connection is borrowed: it is never released here, and the
            ' command must join Trans to run on it.
            oConn = Trans.Connection
        End If
        Try
            sbSQL = New System.Text.StringBuilder
            sbSQL.Append(DBEquipamentoHospital.SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
            ' appended directly.
            sbSQL.Append("WHERE  COD_EQ_HOSP = @COD_EQ_HOSP ")
            Using oCmd As New SqlClient.SqlCommand(sbSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_EQ_HOSP", CodEqHosp)
                If (Not Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If (dr.Read) Then
                    bFound = True
                    DBEquipamentoHospital.CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch excpt As Exception
            ' dr is still Nothing if the failure happened before ExecuteReader returned.
            FechaDataReader(dr)
            ' The error is stored rather than thrown so the connection release below still runs
            ' before it reaches the caller.
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
        End Try
        If (Trans Is Nothing) Then
            ReleaseDBConnection(oConn)
        End If

        If Not exception Is Nothing Then
            Throw exception
        Else
            Return bFound
        End If
    End Function

    ''' <summary>
    ''' Returns True when the hospital and name pair matched a row, False otherwise. Like Carrega, it
    ''' reads the database that obj.CurrentDB holds.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEquipamentoHospital, ByVal CodHospital As Int32?, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If (Trans Is Nothing) Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New System.Text.StringBuilder
                sbSQL.Append(DBEquipamentoHospital.SqlSelect)
                sbSQL.Append("WHERE  COD_HOSPITAL = @COD_HOSPITAL ")
                ' If CodHospital has no value, .Value raises an exception inside the Try, so the
                ' caller sees it as the wrapped load error.
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL", CodHospital.Value)
                sbSQL.Append("AND  NOME = @NOME ")
                ' Nome is matched with =, not with the LIKE that MontaFiltros uses, so wildcards
                ' here are literal characters.
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                ' The command text is set only after both conditions and their parameters have
                ' been added, and before the command runs.
                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oConn
                If (Not Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                If (dr.Read) Then
                    bFound = True
                    DBEquipamentoHospital.CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch excpt As Exception
            FechaDataReader(dr)
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
        End Try
        If (Trans Is Nothing) Then
            ReleaseDBConnection(oConn)
        End If

        If Not exception Is Nothing Then
            Throw exception
        Else
            Return bFound
        End If
    End Function

    ''' <summary>
    ''' Fills oList.Items with ListItem pairs: the text comes from result column 1 and the value
    ''' from column 0. Rows whose key is a Value in oExceptionList are left out. Without Trans it
    ''' always reads eDatabases.Producao. oList and oExceptionList are late-bound and must expose an
    ''' Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEquipamentoHospital, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If (Trans Is Nothing) Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            ' A missing filter becomes an empty one so that CodHospital and HospitalIsNull can be
            ' read below without a null check.
            If (Filtro Is Nothing) Then
                Filtro = New FiltroEquipamentoHospital
            End If

            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT" & vbTab)
                ' TOP limits the final rows after ORDER BY, so with nMaxReg = 10 the first ten by
                ' display text are returned.
                If (nMaxReg > 0) Then
                    sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' Picks one of three result shapes. If HospitalIsNull is True, either branch
                ' returns distinct names numbered by row_number. If a hospital is given, the key
                ' and the plain name are returned. If not, the name is prefixed with the hospital
                ' name.
                If (Filtro.CodHospital.HasValue) Then
                    If Filtro.HospitalIsNull.GetValueOrDefault Then
                        ' In this shape column 0 is the row position in name order, not
                        ' COD_EQ_HOSP. The list values are then 1, 2, 3 and so on.
                        sbSQL.Append("row_number() over(order by nome), nome from (select  distinct NOME FROM EQUIPAMENTOS_HOSPITAIS AS P ) as x ")
                    Else
                        sbSQL.Append("COD_EQ_HOSP, NOME ")
                        sbSQL.Append("FROM EQUIPAMENTOS_HOSPITAIS AS P ")
                    End If

                Else
                    If Filtro.HospitalIsNull.GetValueOrDefault Then
                        sbSQL.Append("row_number() over(order by nome), nome from (select  distinct NOME FROM EQUIPAMENTOS_HOSPITAIS AS P ) as x ")
                    Else
                        ' Joining HOSPITAIS gives display text such as hospital "A" and equipment
                        ' "X" becoming "A\X", so equal names from different hospitals stay
                        ' distinct.
                        sbSQL.Append("P.COD_EQ_HOSP, H.NOME + '\' + P.NOME ")
                        sbSQL.Append("FROM EQUIPAMENTOS_HOSPITAIS AS P ")
                        sbSQL.Append(" INNER JOIN HOSPITAIS H  ON P.COD_HOSPITAL = H.COD_HOSPITAL ")
                    End If

                End If
                ' bWhere records whether WHERE has been written yet, so the exclusion clause knows
                ' whether to open with WHERE or AND.
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                ' Each excluded item's Value gets its own parameter. Two items produce
                ' "COD_EQ_HOSP NOT IN ( @Excecao0,@Excecao1 )". A Nothing or empty list adds no
                ' clause.
                If (Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0) Then
                    If (Not bWhere) Then
                        sbSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sbSQL.Append(" AND ")
                    End If
                    sbSQL.Append(" COD_EQ_HOSP NOT IN ( ")
                    Dim oExceptionFilter As StringBuilder = New StringBuilder
                    Dim nParam As Int32 = 0
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If oExceptionFilter.Length > 0 Then
                            oExceptionFilter.Append(",")
                        End If
                        oExceptionFilter.Append("@Excecao" & nParam.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nParam.ToString, li.Value)
                        nParam += 1
                    Next
                    sbSQL.Append(oExceptionFilter.ToString)
                    sbSQL.Append(" ) ")
                End If
                ' ORDER BY 2 sorts on the second selected column, which is the display text in
                ' every shape.
                sbSQL.Append("ORDER BY 2 ")
                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oConn
                If (Not Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                ' Items are cleared only after the query has run. A failing query leaves the old
                ' items, but a failure while reading leaves a partly filled list.
                oList.Items.Clear()
                While dr.Read
                    ' CStr turns the key or row number in column 0 into the string value the
                    ' ListItem carries.
                    oList.Items.Add(New SyleNia.ListItem(CStr(dr.Item(1)), CStr(dr.Item(0))))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch excpt As Exception
            FechaDataReader(dr)
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISPlural")), excpt)
        End Try
        If (Trans Is Nothing) Then
            ReleaseDBConnection(oConn)
        End If

        If Not exception Is Nothing Then
            Throw exception
        End If

    End Sub

    ''' <summary>
    ''' Returns one BOEquipamentoHospital per matching row, or an empty array when none match. UseDB
    ''' selects the database only when no Trans is given. A Nothing filter returns all rows, up to
    ''' nMaxReg.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipamentoHospital, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEquipamentoHospital()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bFirstWhere As Boolean = False
        Dim alObj As New ArrayList
        Dim obj As BOEquipamentoHospital

        If (Trans Is Nothing) Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(DBEquipamentoHospital.SqlSelect)
                If (nMaxReg > 0) Then
                    ' Replace changes every "SELECT" in the text, and SqlSelect has only the
                    ' leading one. With nMaxReg = 50 the query starts "SELECT TOP 50" followed by
                    ' a tab and COD_EQ_HOSP.
                    sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bFirstWhere starts False because SqlSelect has no WHERE of its own.
                MontaFiltros(Filtro, sbSQL, oCmd, bFirstWhere)
                oCmd.CommandText = sbSQL.ToString
                oCmd.Connection = oConn
                If (Not Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If
                dr = oCmd.ExecuteReader
                While dr.Read
                    obj = New BOEquipamentoHospital
                    DBEquipamentoHospital.CarregaDR(dr, obj)
                    alObj.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch excpt As Exception
            FechaDataReader(dr)
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
        End Try
        If (Trans Is Nothing) Then
            ReleaseDBConnection(oConn)
        End If

        If Not exception Is Nothing Then
            Throw exception
        Else
            ' ToArray with the element type builds a typed array, which DirectCast can then return
            ' as BOEquipamentoHospital().
            Return DirectCast(alObj.ToArray(GetType(BOEquipamentoHospital)), BOEquipamentoHospital())
        End If

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEquipamentoHospital, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If (Not Filtro Is Nothing) Then
            If Filtro.CodEqHosp.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_EQ_HOSP = @CodEqHosp ")
                oCmd.Parameters.AddWithValue("@CodEqHosp", Filtro.CodEqHosp.Value)
            End If
            If Filtro.CodEqHospI.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_EQ_HOSP >= @CodEqHospI ")
                oCmd.Parameters.AddWithValue("@CodEqHospI", Filtro.CodEqHospI.Value)
            End If
            If Filtro.CodEqHospF.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_EQ_HOSP <= @CodEqHospF ")
                oCmd.Parameters.AddWithValue("@CodEqHospF", Filtro.CodEqHospF.Value)
            End If
            If Filtro.CodHospital.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            If Filtro.CodHospitalI.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_HOSPITAL >= @CodHospitalI ")
                oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
            End If
            If Filtro.CodHospitalF.HasValue Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_HOSPITAL <= @CodHospitalF ")
                oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
            End If
            ' In Visual Basic a Nothing string equals String.Empty, so a Nothing Nome also adds no
            ' condition.
            If (Filtro.Nome <> String.Empty) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is used unchanged as the LIKE pattern, so callers supply any % or _
                ' wildcards; without them the match is exact.
                sb.Append(vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list that CarregaDR reads by name. It ends with the FROM clause
    ''' using alias P and no WHERE, so callers can append filters or replace the leading SELECT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT" & vbTab & "COD_EQ_HOSP ")
        sb.Append(vbTab & ",COD_HOSPITAL ")
        sb.Append(vbTab & ",NOME ")
        ' The rowversion is read as INT so CarregaDR can unbox it to Int32?. Salva compares it in
        ' that INT form for its concurrency check.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "EQUIPAMENTOS_HOSPITAIS P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields. A DBNull integer becomes an empty Int32?,
    ''' and a NULL NOME becomes String.Empty, so NULL and empty names load alike. DirectCast to
    ''' Int32? works because a boxed Int32 unboxes to the nullable type. The reader must come from a
    ''' query that returns the SqlSelect column names.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEquipamentoHospital)
        If (oDR.Item("COD_EQ_HOSP") IsNot System.DBNull.Value) Then
            obj._CodEqHosp = DirectCast(oDR.Item("COD_EQ_HOSP"), Int32?)
        Else
            obj._CodEqHosp = New Int32?
        End If
        If (oDR.Item("COD_HOSPITAL") IsNot System.DBNull.Value) Then
            obj._CodHospital = DirectCast(oDR.Item("COD_HOSPITAL"), Int32?)
        Else
            obj._CodHospital = New Int32?
        End If
        If (oDR.Item("NOME") IsNot System.DBNull.Value) Then
            obj._Nome = CStr(oDR.Item("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If (oDR.Item("TSTAMP") IsNot System.DBNull.Value) Then
            obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Int32?)
        Else
            obj._Tstamp = New Int32?
        End If
    End Sub

    ''' <summary>
    ''' Inserts when obj._CodEqHosp has no value and updates otherwise. It then writes the same row
    ''' to the history table and reads back TSTAMP, all in one transaction. Any failure is rethrown
    ''' as ApplicationException. A zero-row write is reported as a changed-data error.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEquipamentoHospital, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        ' bExternalTransaction is True when the caller passed Trans. In that case this method never
        ' commits, rolls back or releases the connection; the caller owns all of that.
        Dim bExternalTransaction As Boolean
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing
        Dim bInsert As Boolean

        If (Trans Is Nothing) Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            bExternalTransaction = True
            oConn = Trans.Connection
        End If
        Try
            If Not bExternalTransaction Then
                ' The transaction is started on the method's own connection so the main write and
                ' the history write commit or roll back together.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                ' XACT_ABORT ON makes any runtime error abort and roll back the whole transaction,
                ' which SQL Server requires for most data changes through a linked server.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sbSQL = New System.Text.StringBuilder
                With oCmd
                    If Not (obj._CodEqHosp.HasValue) Then
                        bInsert = True
                        sbSQL.Append("INSERT INTO EQUIPAMENTOS_HOSPITAIS( ")
                        sbSQL.Append(vbTab & "COD_HOSPITAL ")
                        sbSQL.Append(vbTab & ",NOME ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append(vbTab & "@COD_HOSPITAL ")
                        sbSQL.Append(vbTab & ",@NOME ")
                        sbSQL.Append(") ")
                    Else
                        sbSQL.Append("UPDATE EQUIPAMENTOS_HOSPITAIS SET ")
                        sbSQL.Append(vbTab & "COD_HOSPITAL = @COD_HOSPITAL ")
                        sbSQL.Append(vbTab & ",NOME = @NOME ")
                        sbSQL.Append("WHERE" & vbTab & "COD_EQ_HOSP = @COD_EQ_HOSP ")
                        ' The update matches only while the stored TSTAMP still equals the value
                        ' loaded into obj. If someone else saved the row since, no row is
                        ' affected, which triggers the error below.
                        sbSQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' @COD_EQ_HOSP is added only when the key has a value, so the INSERT receives
                    ' just @COD_HOSPITAL and @NOME.
                    DBEquipamentoHospital.ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sbSQL.ToString
                    ' Zero rows means the row was deleted or changed since it was loaded. Exit Try
                    ' skips the history write and the commit, runs Finally, and the stored
                    ' exception is thrown at the end.
                    If (.ExecuteNonQuery = 0) Then
                        'Se não alterou nenhum registro gera excessão
                        exception = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")))
                        If (Not bExternalTransaction) Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' Inclui/Atualiza também no Historico
                Dim Historico As String
                If DBControl.UtilizarLinkServer Then
                    ' The history database is named by DBControl.UserDW. With a linked server it
                    ' is reached through SAPH_Historico as a four-part name; otherwise it is a
                    ' three-part name on the same server.
                    Historico = String.Format("SAPH_Historico.{0}.dbo.EQUIPAMENTOS_HOSPITAIS", DBControl.UserDW)
                Else
                    Historico = String.Format("{0}.dbo.EQUIPAMENTOS_HOSPITAIS", DBControl.UserDW)
                End If
                sbSQL = New System.Text.StringBuilder
                If bInsert Then
                    ' Parameters are cleared because SELECT @@IDENTITY takes none and
                    ' ParametrosSqlCommand must add them again. The history row then gets the
                    ' newly generated key.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = ("SELECT @@IDENTITY")
                    ' @@IDENTITY returns the last identity value created in this session in any
                    ' scope. The history insert needs it as its explicit COD_EQ_HOSP.
                    obj._CodEqHosp = CInt(oCmd.ExecuteScalar)
                    sbSQL.Append(String.Format("INSERT INTO {0}(COD_EQ_HOSP, COD_HOSPITAL, NOME ", Historico))
                    sbSQL.Append(") VALUES ( ")
                    sbSQL.Append(vbTab & "@COD_EQ_HOSP ")
                    sbSQL.Append(vbTab & ",@COD_HOSPITAL ")
                    sbSQL.Append(vbTab & ",@NOME ")
                    sbSQL.Append(") ")
                Else
                    ' Clearing removes @TSTAMP and the earlier parameters so ParametrosSqlCommand
                    ' can add them again without duplicate names.
                    oCmd.Parameters.Clear()
                    sbSQL.Append(String.Format("UPDATE {0} SET ", Historico))
                    sbSQL.Append(vbTab & "COD_HOSPITAL = @COD_HOSPITAL ")
                    sbSQL.Append(vbTab & ",NOME = @NOME ")
                    sbSQL.Append("WHERE" & vbTab & "COD_EQ_HOSP = @COD_EQ_HOSP ")
                End If
                DBEquipamentoHospital.ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = (sbSQL.ToString)
                ' A history write that affects no rows gets the same changed-data error. With an
                ' own transaction, this rollback also undoes the main table write.
                If (oCmd.ExecuteNonQuery() = 0) Then
                    ' Se não alterou nenhum registro gera excessão
                    exception = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")))
                    If (Not bExternalTransaction) Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' TSTAMP is read from the main table, which is the table the UPDATE concurrency
                ' check compares against.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM EQUIPAMENTOS_HOSPITAIS WHERE COD_EQ_HOSP = @COD_EQ_HOSP"
                oCmd.Parameters.AddWithValue("@COD_EQ_HOSP", obj._CodEqHosp.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using
            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch excpt As SqlClient.SqlException
            ' The two duplicate-key error numbers become a message saying the COD_HOSPITAL and
            ' NOME pair may not repeat. Every other SQL error becomes the general save error.
            If ((excpt.Number = SQL_CHAVE_DUPLICADA) Or (excpt.Number = SQL_CHAVE_INDICE_DUPLICADA)) Then
                exception = New System.ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEquipamentosHospitaisColCOD_HOSPITAL"), ML.Valor("frmEquipamentosHospitaisColNOME"))), excpt)
            Else
                exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End If
            ' The transaction's Connection is Nothing once the transaction has already ended, so
            ' Rollback is called only while it can still run.
            If (Not bExternalTransaction) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs Finally first, so the key reset and connection
            ' release happen before the caller sees the error.
            Throw exception
        Catch excpt As Exception
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            If (Not bExternalTransaction) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exception
        Finally
            ' After a failed insert the key taken from @@IDENTITY is cleared. The object then
            ' still reads as new, and a retry takes the insert path again.
            If bInsert AndAlso exception IsNot Nothing Then obj._CodEqHosp = Nothing
            ' Only a connection opened here is released; a caller's Trans keeps its connection
            ' open.
            If (Not bExternalTransaction) Then
                ReleaseDBConnection(oConn)
            End If
        End Try
        ' Reached only through the Exit Try paths, where the exception was stored but not yet
        ' thrown.
        If Not exception Is Nothing Then
            Throw exception
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row by key from the main table and then its mirrored row from the history table,
    ''' in one transaction. obj._CodEqHosp must have a value; otherwise .Value fails inside the Try
    ''' and is reported as a removal error. Row counts are not checked, so deleting a row that no
    ''' longer exists completes without error. Errors are stored in the Catch blocks and thrown
    ''' after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEquipamentoHospital, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim bExternalTransaction As Boolean
        Dim sbSQL As System.Text.StringBuilder
        Dim exception As ApplicationException = Nothing

        If (Trans Is Nothing) Then
            bExternalTransaction = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch excpt As Exception
                Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End Try
        Else
            bExternalTransaction = True
            oConn = Trans.Connection
        End If
        Try
            If Not bExternalTransaction Then
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    ' The same linked-server setting as in Salva is applied before either delete.
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    sbSQL = New System.Text.StringBuilder
                    sbSQL.Append("DELETE FROM EQUIPAMENTOS_HOSPITAIS ")
                    sbSQL.Append("WHERE" & vbTab & "COD_EQ_HOSP = @COD_EQ_HOSP ")
                    .Parameters.AddWithValue("@COD_EQ_HOSP", obj._CodEqHosp.Value)
                    .CommandText = sbSQL.ToString
                    ' The main table row is deleted first, so a dependency error stops the method
                    ' before the history row is touched.
                    .ExecuteNonQuery()

                    ' Remove também do Historico
                    sbSQL = New System.Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The key is written into the text as an integer literal, so key 42 gives
                        ' "DELETE FROM ... WHERE COD_EQ_HOSP = 42".
                        sbSQL.Append(String.Format("DELETE FROM {1} WHERE COD_EQ_HOSP = {0} ", obj._CodEqHosp.Value, String.Format("SAPH_Historico.{0}.dbo.EQUIPAMENTOS_HOSPITAIS", DBControl.UserDW)))
                    Else
                        sbSQL.Append(String.Format("DELETE FROM {1} WHERE COD_EQ_HOSP = {0} ", obj._CodEqHosp.Value, String.Format("{0}.dbo.EQUIPAMENTOS_HOSPITAIS", DBControl.UserDW)))
                    End If
                    .CommandText = (sbSQL.ToString)
                    .ExecuteNonQuery()

                End With
            End Using
            If Not bExternalTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch excpt As SqlClient.SqlException
            ' The dependency error number becomes a message saying other records still refer to
            ' this row. Other SQL errors become the general removal error.
            If excpt.Number = SQL_POSSUI_DEPENDENCIAS Then
                exception = New System.ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            Else
                exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            End If
            If (Not bExternalTransaction) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch excpt As Exception
            exception = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPAMENTOS_HOSPITAISSingular")), excpt)
            If (Not bExternalTransaction) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, failures are not thrown inside the Catch blocks, so this release always
        ' runs before the stored exception is thrown.
        If (Not bExternalTransaction) Then
            ReleaseDBConnection(oConn)
        End If
        If Not exception Is Nothing Then
            Throw exception
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOEquipamentoHospital)
        With oCmd
            If (obj._CodEqHosp.HasValue) Then
                .Parameters.AddWithValue("@COD_EQ_HOSP", obj._CodEqHosp.Value)
            End If
            If (obj._CodHospital.HasValue) Then
                .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
            Else
                .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                .Parameters("@COD_HOSPITAL").Value = System.DBNull.Value
            End If
            If (obj._Nome <> String.Empty) Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = System.DBNull.Value
            End If
        End With
    End Sub

End Class
