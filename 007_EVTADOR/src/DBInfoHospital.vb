' Reads, writes and deletes INFO_HOSPITAIS rows for BOInfoHospital objects with parameterized SQL
' Server commands. Carrega and CarregaArray build on the column list from SqlSelect and copy each
' row onto the object with CarregaDR. CarregaDT returns a joined DataTable for display instead.
' CarregaArray and CarregaDT both add their WHERE conditions through MontaFiltros. Each public
' method takes an optional transaction: without one it opens its own connection and releases it at
' the end, and with one it reuses that transaction's connection and leaves it open. Salva uses
' TSTAMP to refuse updates to rows changed since they were loaded, and SalvaInfo runs several
' saves in one transaction.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBInfoHospital
    Friend BOInfoHospital As Object

    ''' <summary>
    ''' Fills obj from the row whose COD_INFO_HOSPITAL equals CodInfoHospital and returns True when
    ''' a row is found. When no row matches, it returns False and leaves obj's fields unchanged. The
    ''' database comes from obj.CurrentDB.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As EVTADOR.BOInfoHospital _
                                  , ByVal CodInfoHospital As Integer _
                                  , Optional ByVal Trans As Object = Nothing _
                                  ) As Boolean
        Dim oDB As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExcep As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bEnc As Boolean = False

        ' Without a transaction, a connection of its own is opened. A failure here is thrown at
        ' once because there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            End Try
        Else
            oDB = CType(Trans.Connection, SqlConnection)
        End If

        Try

            sSQL = New StringBuilder
            sSQL.Append(SqlSelect)
            ' SqlSelect ends with "FROM INFO_HOSPITAIS AS P " and a trailing space, so the WHERE
            ' can be appended directly.
            sSQL.Append("WHERE  COD_INFO_HOSPITAL = @COD_INFO_HOSPITAL ")

            Using oCmd As SqlCommand = New SqlCommand(sSQL.ToString, oDB)
                oCmd.Parameters.AddWithValue("@COD_INFO_HOSPITAL", CodInfoHospital)
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                oDR = oCmd.ExecuteReader

                ' Only the first row is read, and any further rows are ignored.
                If oDR.Read Then
                    bEnc = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)
        If Not (oExcep Is Nothing) Then Throw oExcep

        Carrega = bEnc
    End Function
    ''' <summary>
    ''' Returns every row that matches Filtro as a new BOInfoHospital, or an empty array when none
    ''' match. An nMaxReg of zero or less means no row limit. The connection is chosen by UseDB
    ''' rather than by an object's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoHospital _
                              , Optional ByVal nMaxReg As Integer = 0 _
                              , Optional ByVal Trans As Object = Nothing _
                              , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
                              ) As BOInfoHospital()
        Dim oDB As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExcep As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oAL As New ArrayList
        Dim obj As BOInfoHospital

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            End Try
        Else
            oDB = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' At this point the builder holds only SqlSelect's text, which has one
                    ' "SELECT". StringBuilder.Replace is case-sensitive, so the lowercase "select"
                    ' in the join below would not be touched anyway. For example, nMaxReg = 50
                    ' turns the start into "SELECT TOP 50\tP.COD_HOSPITAL".
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' ApenasUltimos keeps, per hospital, only the rows whose DATA_HORA equals that
                ' hospital's latest DATA_HORA, and ties are all kept. For example, hospital 7 with
                ' rows at 08:00 and 10:00 yields just the 10:00 row. The maximum is taken over the
                ' whole table before any filter applies. A DataHoraF earlier than a hospital's
                ' latest row therefore drops that hospital entirely.
                If Filtro IsNot Nothing AndAlso Filtro.ApenasUltimos Then
                    sSQL.Append(vbTab + "inner join (select cod_hospital, max(data_hora) as max_data_hora from info_hospitais group by cod_hospital) m on p.COD_HOSPITAL = m.COD_HOSPITAL and p.DATA_HORA = m.max_data_hora ")
                End If

                ' The join must be appended before MontaFiltros because WHERE has to follow the
                ' FROM and JOIN clauses. bWhere starts False, so the first condition opens the
                ' WHERE.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                While oDR.Read
                    ' A fresh object per row, since CarregaDR overwrites every field it maps.
                    obj = New BOInfoHospital()
                    CarregaDR(oDR, obj)
                    oAL.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)
        If Not (oExcep Is Nothing) Then Throw oExcep
        ' ArrayList.ToArray(Type) builds a typed array, so the cast to BOInfoHospital() succeeds.
        Return CType(oAL.ToArray(GetType(BOInfoHospital)), BOInfoHospital())
    End Function
    ''' <summary>
    ''' Returns a DataTable for display that adds the responsible person's NOME and the hospital
    ''' name as HOSPITAL, and leaves out TSTAMP. The INNER JOINs drop info rows with no matching
    ''' user, person or hospital. The ApenasUltimos option is not applied here. The error message
    ''' key is the same one Carrega uses.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroInfoHospital _
                              , Optional ByVal nMaxReg As Integer = 0 _
                              , Optional ByVal Trans As Object = Nothing _
                              , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
                              ) As System.Data.DataTable
        Dim oDB As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExcep As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            End Try
        Else
            oDB = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSQL = New StringBuilder
                sSQL.Append("SELECT	")

                If nMaxReg > 0 Then
                    ' TOP goes straight after SELECT. For example, nMaxReg = 20 gives "SELECT\tTOP
                    ' 20 \t P.COD_INFO_HOSPITAL".
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sSQL.Append("	 P.COD_INFO_HOSPITAL ")
                sSQL.Append(" ,P.COD_HOSPITAL ")
                sSQL.Append("	,P.COD_RESPONSAVEL ")
                sSQL.Append("	,P.DATA_HORA ")
                sSQL.Append("	,P.SITUACAO ")
                sSQL.Append("	,P.VALIDADE ")
                sSQL.Append("	,P.RESTRICAO ")
                sSQL.Append(" ,P1.NOME ")
                sSQL.Append(" ,H.NOME as HOSPITAL ")
                sSQL.Append("FROM	INFO_HOSPITAIS AS P ")
                sSQL.Append("     INNER JOIN USUARIOS U       ON P.COD_RESPONSAVEL = U.COD_USUARIO ")
                sSQL.Append("     INNER JOIN PESSOAS P1       ON U.COD_PESSOA = P1.COD_PESSOA ")
                sSQL.Append("     INNER JOIN HOSPITAIS H      ON P.COD_HOSPITAL = H.COD_HOSPITAL ")

                ' The filters refer to alias P, which is defined on the FROM line above.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                ' ORDER BY must come after the WHERE that MontaFiltros may add. Positions 3 and 2
                ' are COD_RESPONSAVEL and COD_HOSPITAL in this select list, so reordering the
                ' columns changes the sort.
                sSQL.Append("ORDER BY 3,2 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                oDT = New DataTable

                Dim Dad As New SqlDataAdapter(oCmd)
                Dad.Fill(oDT)
                Dad.Dispose()
            End Using
        Catch ex As Exception
            oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)
        If Not (oExcep Is Nothing) Then Throw oExcep
        Return oDT
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroInfoHospital _
                                    , ByRef sb As StringBuilder _
                                    , ByRef oCmd As SqlCommand _
                                    , ByRef bWhere As Boolean)
        If Filtro Is Nothing Then
            Exit Sub
        End If

        If Not Filtro.CodHospital Is Nothing Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL = @CodHospital ")
            oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
        End If

        If Not (Filtro.CodHospitalI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")
            oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
        End If

        If Not (Filtro.CodHospitalF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")
            oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
        End If

        If Not (Filtro.CodInfoHospital Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_HOSPITAL = @CodInfoHospital ")
            oCmd.Parameters.AddWithValue("@CodInfoHospital", Filtro.CodInfoHospital.Value)
        End If

        If Not (Filtro.CodInfoHospitalI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_HOSPITAL >= @CodInfoHospitalI ")
            oCmd.Parameters.AddWithValue("@CodInfoHospitalI", Filtro.CodInfoHospitalI.Value)
        End If

        If Not (Filtro.CodInfoHospitalF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_HOSPITAL <= @CodInfoHospitalF ")
            oCmd.Parameters.AddWithValue("@CodInfoHospitalF", Filtro.CodInfoHospitalF.Value)
        End If

        If Not (Filtro.CodResponsavel Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_RESPONSAVEL = @CodResponsavel ")
            oCmd.Parameters.AddWithValue("@CodResponsavel", Filtro.CodResponsavel.Value)
        End If

        If Not (Filtro.CodResponsavelI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_RESPONSAVEL >= @CodResponsavelI ")
            oCmd.Parameters.AddWithValue("@CodResponsavelI", Filtro.CodResponsavelI.Value)
        End If

        If Not (Filtro.CodResponsavelF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_RESPONSAVEL <= @CodResponsavelF ")
            oCmd.Parameters.AddWithValue("@CodResponsavelF", Filtro.CodResponsavelF.Value)
        End If

        ' DataHora is matched exactly, including its time part. A day range needs DataHoraI and
        ' DataHoraF instead.
        If Not (Filtro.DataHora Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_HORA = @DataHora ")
            oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
        End If

        If Not (Filtro.DataHoraI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_HORA >= @DataHoraI ")
            oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
        End If

        If Not (Filtro.DataHoraF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_HORA <= @DataHoraF ")
            oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
        End If

        If Not (Filtro.Situacao Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SITUACAO = @Situacao ")
            oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
        End If

        If Not (Filtro.SituacaoI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SITUACAO >= @SituacaoI ")
            oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
        End If

        If Not (Filtro.SituacaoF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SITUACAO <= @SituacaoF ")
            oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
        End If

        If Not (Filtro.Validade Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALIDADE = @Validade ")
            oCmd.Parameters.AddWithValue("@Validade", Filtro.Validade.Value)
        End If

        If Not (Filtro.ValidadeI Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALIDADE >= @ValidadeI ")
            oCmd.Parameters.AddWithValue("@ValidadeI", Filtro.ValidadeI.Value)
        End If

        If Not (Filtro.ValidadeF Is Nothing) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.VALIDADE <= @ValidadeF ")
            oCmd.Parameters.AddWithValue("@ValidadeF", Filtro.ValidadeF.Value)
        End If

        ' In VB, a Nothing string compares equal to String.Empty, so both Nothing and "" skip this
        ' filter. The value goes to LIKE unchanged, so any % or _ wildcards must already be in
        ' Filtro.Restricao.
        If Filtro.Restricao <> String.Empty Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.RESTRICAO LIKE @Restricao ")
            oCmd.Parameters.AddWithValue("@Restricao", Filtro.Restricao)
        End If

    End Sub
    ''' <summary>
    ''' Column list shared by Carrega and CarregaArray. The aliases must match the names CarregaDR
    ''' reads. The text ends after FROM with no WHERE, so callers can append joins and conditions.
    ''' The leading "SELECT" is the token CarregaArray replaces to add TOP.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT	P.COD_HOSPITAL ")
        sSQL.Append("	,P.COD_INFO_HOSPITAL ")
        sSQL.Append("	,P.COD_RESPONSAVEL ")
        sSQL.Append("	,P.DATA_HORA ")
        sSQL.Append("	,P.SITUACAO ")
        sSQL.Append("	,P.VALIDADE ")
        sSQL.Append("	,P.RESTRICAO ")
        ' TSTAMP is read as INT so it fits BOInfoHospital._Tstamp. Salva compares it with
        ' CAST([TSTAMP] AS INT).
        sSQL.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sSQL.Append("FROM	INFO_HOSPITAIS AS P ")

        Return sSQL.ToString
    End Function
    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name, turning DBNull into
    ''' Nothing, or into String.Empty for RESTRICAO. All eight columns of SqlSelect must be present,
    ''' because a missing name makes the reader throw. For that reason it cannot be used on
    ''' CarregDT's query, which has no TSTAMP.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As EVTADOR.BOInfoHospital)
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
            obj._CodHospital = CType(oDR("COD_HOSPITAL"), Integer?)
        Else
            obj._CodHospital = Nothing
        End If
        If oDR("COD_INFO_HOSPITAL") IsNot DBNull.Value Then
            obj._CodInfoHospital = CType(oDR("COD_INFO_HOSPITAL"), Integer?)
        Else
            obj._CodInfoHospital = Nothing
        End If
        If oDR("COD_RESPONSAVEL") IsNot DBNull.Value Then
            obj._CodResponsavel = CType(oDR("COD_RESPONSAVEL"), Integer?)
        Else
            obj._CodResponsavel = Nothing
        End If
        If oDR("DATA_HORA") IsNot DBNull.Value Then
            obj._DataHora = CType(oDR("DATA_HORA"), DateTime?)
        Else
            obj._DataHora = Nothing
        End If
        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = CType(oDR("SITUACAO"), Integer?)
        Else
            obj._Situacao = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("VALIDADE") IsNot DBNull.Value Then
            obj._Validade = CType(oDR("VALIDADE"), DateTime?)
        Else
            obj._Validade = Nothing
        End If
        ' A NULL RESTRICAO becomes "". Salva writes "" back as NULL, so a load-then-save leaves
        ' the column unchanged.
        If oDR("RESTRICAO") IsNot DBNull.Value Then
            obj._Restricao = CType(oDR("RESTRICAO"), String)
        Else
            obj._Restricao = String.Empty
        End If

    End Sub


    ''' <summary>
    ''' Inserts when obj._CodInfoHospital is Nothing. Otherwise it updates the row with that key,
    ''' but only if its TSTAMP still equals obj._Tstamp. When the command affects no row, it throws
    ''' WDadoAlteradoM. After a successful write it reads back the new key for an insert and the
    ''' stored TSTAMP. Without a caller's transaction, everything runs and commits in a local one.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As EVTADOR.BOInfoHospital _
                           , Optional ByVal Trans As Object = Nothing _
                           )
        Dim oDB As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExcep As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim bExt As Boolean

        If Trans Is Nothing Then
            bExt = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            End Try
        Else
            bExt = True
            oDB = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' The local transaction is stored in Trans, so the code below treats both cases the
            ' same way. bExt records who owns the transaction and therefore who commits or rolls
            ' it back.
            If Not bExt Then Trans = oDB.BeginTransaction()
            Using oCmd As New SqlCommand
                oCmd.Connection = oDB
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sSQL = New StringBuilder
                With oCmd
                    If obj._CodInfoHospital Is Nothing Then
                        bInsert = True
                        sSQL.Append("INSERT INTO INFO_HOSPITAIS( ")
                        sSQL.Append("	COD_HOSPITAL ")
                        sSQL.Append("	,COD_RESPONSAVEL ")
                        sSQL.Append("	,DATA_HORA ")
                        sSQL.Append("	,SITUACAO ")
                        sSQL.Append("	,VALIDADE ")
                        sSQL.Append("	,RESTRICAO ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_HOSPITAL ")
                        sSQL.Append("	,@COD_RESPONSAVEL ")
                        sSQL.Append("	,@DATA_HORA ")
                        sSQL.Append("	,@SITUACAO ")
                        sSQL.Append("	,@VALIDADE ")
                        sSQL.Append("	,@RESTRICAO ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE INFO_HOSPITAIS SET ")
                        sSQL.Append("	COD_HOSPITAL = @COD_HOSPITAL ")
                        sSQL.Append("	,COD_RESPONSAVEL = @COD_RESPONSAVEL ")
                        sSQL.Append("	,DATA_HORA = @DATA_HORA ")
                        sSQL.Append("	,SITUACAO = @SITUACAO ")
                        sSQL.Append("	,VALIDADE = @VALIDADE ")
                        sSQL.Append("	,RESTRICAO = @RESTRICAO ")
                        sSQL.Append("WHERE	COD_INFO_HOSPITAL = @COD_INFO_HOSPITAL ")
                        .Parameters.AddWithValue("@COD_INFO_HOSPITAL", obj._CodInfoHospital.Value)

                        ' This is what keeps updates from overwriting newer data. If another save
                        ' changed the row after obj was loaded, the stored TSTAMP no longer equals
                        ' obj._Tstamp, the WHERE matches nothing and ExecuteNonQuery returns 0.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' A missing value is sent as DBNull.Value on a parameter with an explicit
                    ' SqlDbType, so the column is written as NULL. The same pattern repeats for
                    ' the other nullable fields.
                    If obj._CodHospital Is Nothing Then
                        .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    End If

                    If obj._CodResponsavel Is Nothing Then
                        .Parameters.Add("@COD_RESPONSAVEL", SqlDbType.Int)
                        .Parameters("@COD_RESPONSAVEL").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@COD_RESPONSAVEL", obj._CodResponsavel.Value)
                    End If

                    If obj._DataHora Is Nothing Then
                        .Parameters.Add("@DATA_HORA", SqlDbType.DateTime)
                        .Parameters("@DATA_HORA").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
                    End If

                    If obj._Situacao Is Nothing Then
                        .Parameters.Add("@SITUACAO", SqlDbType.Int)
                        .Parameters("@SITUACAO").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
                    End If

                    If obj._Validade Is Nothing Then
                        .Parameters.Add("@VALIDADE", SqlDbType.DateTime)
                        .Parameters("@VALIDADE").Value = DBNull.Value
                    Else
                        .Parameters.AddWithValue("@VALIDADE", obj._Validade.Value)
                    End If

                    ' Both "" and Nothing are stored as NULL, which mirrors how CarregaDR reads
                    ' NULL back as "".
                    If obj._Restricao <> String.Empty Then
                        .Parameters.AddWithValue("@RESTRICAO", obj._Restricao)
                    Else
                        .Parameters.Add("@RESTRICAO", SqlDbType.VarChar)
                        .Parameters("@RESTRICAO").Value = DBNull.Value
                    End If

                    .CommandText = sSQL.ToString
                    If .ExecuteNonQuery = 0 Then
                        oExcep = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINFO_HOSPITAISSingular")))
                        If Not bExt Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo Retorno
                    End If
                End With
                If bInsert Then
                    ' The insert's parameters are cleared so the next query is sent with none.
                    ' SELECT @@IDENTITY runs on the same connection and transaction, and returns
                    ' the last identity value generated in that session.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodInfoHospital = CType(oCmd.ExecuteScalar, Integer)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INFO_HOSPITAIS WHERE COD_INFO_HOSPITAL = @COD_INFO_HOSPITAL"
                oCmd.Parameters.AddWithValue("@COD_INFO_HOSPITAL", obj._CodInfoHospital.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            ' Commit only when this method opened the transaction. A caller's transaction stays
            ' open for its other work.
            If Not bExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
Retorno:
        Catch sqlex As SqlException
            ' Duplicate-key errors get the "already registered" message, and any other
            ' SqlException gets the generic write error.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcep = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINFO_HOSPITAISSingular"), String.Empty), sqlex)
            Else
                oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAISSingular")), sqlex)
            End If
            If Not bExt AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has already ended, for
                ' example after a severe server error. Calling Rollback then would throw and hide
                ' the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs Finally, which resets obj and releases the
            ' connection.
            Throw oExcep
        Catch ex As Exception
            oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            If Not bExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcep
        Finally
            ' In a single-line If, both statements after Then are conditional. A failed insert
            ' therefore clears both the key and the timestamp, so obj still counts as new and the
            ' next Salva inserts again.
            If bInsert AndAlso oExcep IsNot Nothing Then obj._CodInfoHospital = Nothing : obj._Tstamp = Nothing
            If Not bExt Then DBControl.ReleaseDBConnection(oDB)
        End Try

        ' Only the GoTo Retorno path gets here with an exception, since both Catch blocks throw on
        ' their own.
        If Not (oExcep Is Nothing) Then Throw oExcep
    End Sub
    ''' <summary>
    ''' Deletes the row keyed by obj._CodInfoHospital without checking TSTAMP, and affecting no row
    ''' is not an error. A Nothing key throws inside the Try and comes back as the
    ''' WErroDuranteRemocaoDo error. obj's fields are left as they were.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As EVTADOR.BOInfoHospital _
                           , Optional ByVal Trans As Object = Nothing _
                           )
        Dim oDB As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oExcep As ApplicationException = Nothing
        Dim bExt As Boolean

        If Trans Is Nothing Then
            bExt = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            End Try
        Else
            bExt = True
            oDB = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExt Then Trans = oDB.BeginTransaction()
            Using oCmd As New SqlCommand
                oCmd.Connection = oDB
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    sSQL = New StringBuilder
                    sSQL.Append("DELETE FROM INFO_HOSPITAIS ")
                    sSQL.Append("WHERE	COD_INFO_HOSPITAL = @COD_INFO_HOSPITAL ")

                    .Parameters.AddWithValue("@COD_INFO_HOSPITAL", obj._CodInfoHospital.Value)
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets the dependency message, for a row that other data still
            ' refers to. Any other SqlException gets the generic removal error.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcep = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINFO_HOSPITAISSingular")), sqlex)
            Else
                oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAISSingular")), sqlex)
            End If
            If Not bExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcep = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
            If Not bExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The connection is released before the stored exception is thrown. With a caller's
        ' transaction, the connection is left open for the caller.
        If Not bExt Then DBControl.ReleaseDBConnection(oDB)
        If Not (oExcep Is Nothing) Then Throw oExcep
    End Sub

    ''' <summary>
    ''' Saves obj, then each equipment and specialty entry, then points the hospital at this info
    ''' row, all in one transaction on the Producao database rather than obj.CurrentDB. Any failure
    ''' rolls back every step. obj may still keep the key and TSTAMP that its own Salva assigned
    ''' before the rollback. Nothing for oaEqu or oaEsp fails the For Each and rolls back, while
    ''' empty arrays are fine.
    ''' </summary>
    Public Shared Sub SalvaInfo(ByRef obj As EVTADOR.BOInfoHospital, ByVal oaEqu As BOInfoHospitalEquipamento(), oaEsp As BOInfoHospitalEspecialidade())
        Dim oDB As SqlConnection = Nothing
        Dim oTran As SqlTransaction = Nothing

        Try
            oDB = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAISSingular")), ex)
        End Try

        Try
            oTran = oDB.BeginTransaction()
            obj.Salva(oTran)

            For Each oEquI In oaEqu
                ' Each child entry gets the parent's CodResponsavel and DataHora before it is
                ' saved, so all rows written in this call share the same values.
                oEquI.CodResponsavel = obj.CodResponsavel
                oEquI.Datahora = obj.DataHora
                oEquI.Salva(oTran)
            Next

            For Each oEspI In oaEsp
                oEspI.CodResponsavel = obj.CodResponsavel
                oEspI.Datahora = obj.DataHora
                oEspI.Salva(oTran)
            Next

            Dim oH As New BOHospital
            ' The hospital is loaded inside the same transaction. If it is missing, an exception
            ' is thrown, and the Catch below rolls back everything saved so far.
            If Not oH.Carrega(obj.CodHospital.Value, oTran) Then
                Throw New ApplicationException(String.Format(ML.Valor("WNaoEncontrado"), ML.Valor("TabHOSPITAISSingular")), Nothing)
            Else
                oH.CodInfoHospital = obj.CodInfoHospital
                oH.Salva(oTran)
            End If

            oTran.Commit()
            oTran.Dispose()
            oTran = Nothing

        Catch ex As Exception
            If oTran IsNot Nothing Then
                ' Same guard as in Salva: Rollback is called only while the transaction still has
                ' a connection.
                If oTran.Connection IsNot Nothing Then oTran.Rollback()
                oTran.Dispose()
                oTran = Nothing
            End If
            ' Rethrown after the rollback. Finally then releases the connection on both success
            ' and failure.
            Throw ex
        Finally
            DBControl.ReleaseDBConnection(oDB)
        End Try
    End Sub
End Class
