' Reads, lists, saves and deletes rows of the SETUP_AERONAVES table for EVTADOR.BOSetupAeronave
' objects. Every public method takes an optional transaction object: if one is given, its
' connection is used and committing or rolling back is left to the caller; if not, the method
' opens its own connection through DBControl and releases it before returning. Carrega builds on
' SqlSelect and fills the object through CarregaDR, while the list method builds its own joined
' query and adds criteria through MontaFiltros. Salva and Remove run inside a transaction and turn
' database errors into ApplicationException messages from ML. The INT row version that Carrega
' loads is the one Salva checks on update.
Option Explicit On

Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
Imports SAPHPBO

Public Class DBSetupAeronave
    Friend BOSetupAeronave As Object

#Region " Load Methods "
    ''' <summary>
    ''' Loads one row by its COD_SETUP into obj and returns True, or returns False and leaves obj
    ''' untouched when no row matches. Failures while reading are stored in e1 and thrown only after
    ''' the connection is released, so an own connection is not leaked by a bad query.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As EVTADOR.BOSetupAeronave, ByVal CodSetup As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder

        Dim e1 As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bOK As Boolean = False

        If Trans Is Nothing Then
            Try
                ' Only this branch opens a connection, which is why the release further down is
                ' also limited to the case where no transaction was passed.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sSQL = New StringBuilder
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE can be
            ' appended directly after it.
            sSQL.Append(SqlSelect)
            sSQL.Append("WHERE  COD_SETUP = @COD_SETUP ")
            Using oCmd As New SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_SETUP", CodSetup)
                If Not Trans Is Nothing Then
                    ' A command on a connection that has an open transaction must be enlisted in
                    ' it, otherwise SqlClient refuses to run it.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                If dr.Read() Then
                    bOK = True
                    ' Only the first row is read; COD_SETUP is matched by equality, so at most one
                    ' row is expected.
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not e1 Is Nothing Then
            Throw e1
        End If

        Return bOK

    End Function
    ''' <summary>
    ''' Fills oList with one item per setup, where the text is a display path and the value is
    ''' COD_SETUP as a string, sorted by that text. Setups whose codes appear in oExceptionList are
    ''' left out. nMaxReg above zero limits the row count with TOP, and zero or a negative value
    ''' means no limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSetupAeronave, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oCmd As SqlCommand

        Dim e1 As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCIDADESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Filtro Is Nothing Then
                ' With no filter, an empty one is used, so only the exception list can narrow the
                ' result.
                Filtro = New FiltroSetupAeronave
            End If
            oCmd = New SqlCommand
            Try
                '
                ' CAMPOS
                '
                sSQL = New StringBuilder
                sSQL.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' Example: nMaxReg = 50 gives "SELECT TOP 50 ".
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The second column's text depends on how narrow the filter is. For one aircraft
                ' only the setup name is shown. For one air transport it is aircraft\setup.
                ' Otherwise it is transport\aircraft\setup, e.g. TA.NOME "X", A.NOME "Y" and
                ' P.NOME NULL give "X\Y\". All three branches join the same tables with aliases P,
                ' A and TA, which MontaFiltros relies on.
                If Filtro.CodNave.HasValue Then
                    sSQL.Append("P.COD_SETUP, ISNULL(P.NOME, ''), P.COD_NAVE ")
                    sSQL.Append("FROM	SETUP_AERONAVES AS P ")
                    sSQL.Append(" INNER JOIN AERONAVES A ")
                    sSQL.Append("   ON P.COD_NAVE = A.COD_NAVE ")
                    sSQL.Append(" INNER JOIN TRANSPORTES_AEREOS TA ")
                    sSQL.Append("   ON TA.COD_TRANSP_AEREO = A.COD_TRANSP_AEREO ")

                ElseIf Filtro.COD_TRANS_AEREO.HasValue Then
                    sSQL.Append("P.COD_SETUP, A.NOME + '\' + ISNULL(P.NOME, ''), P.COD_NAVE ")
                    sSQL.Append("FROM	SETUP_AERONAVES AS P ")
                    sSQL.Append(" INNER JOIN AERONAVES A ")
                    sSQL.Append("   ON P.COD_NAVE = A.COD_NAVE ")
                    sSQL.Append(" INNER JOIN TRANSPORTES_AEREOS TA ")
                    sSQL.Append("   ON TA.COD_TRANSP_AEREO = A.COD_TRANSP_AEREO ")

                Else
                    sSQL.Append("P.COD_SETUP, TA.NOME + '\' + A.NOME + '\' + ISNULL(P.NOME, ''), P.COD_NAVE ")
                    sSQL.Append("FROM	SETUP_AERONAVES AS P ")
                    sSQL.Append(" INNER JOIN AERONAVES A ")
                    sSQL.Append("   ON P.COD_NAVE = A.COD_NAVE ")
                    sSQL.Append(" INNER JOIN TRANSPORTES_AEREOS TA ")
                    sSQL.Append("   ON TA.COD_TRANSP_AEREO = A.COD_TRANSP_AEREO ")
                End If

                '
                ' FILTROS
                '
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)


                ' Each excluded code becomes its own parameter. Example: two items give
                ' "P.COD_SETUP NOT IN ( @EXC0,@EXC1 )", with @EXC0 and @EXC1 taking the items'
                ' Value. An empty list adds no clause at all.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" P.COD_SETUP NOT IN ( ")
                    Dim sSQLIn As StringBuilder = New StringBuilder
                    Dim nExc As Integer = 0
                    For Each item As SyleNia.ListItem In oExceptionList.Items
                        If sSQLIn.Length > 0 Then
                            sSQLIn.Append(",")
                        End If
                        sSQLIn.Append("@EXC" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, item.Value)
                        nExc += 1
                    Next

                    sSQL.Append(sSQLIn.ToString)
                    sSQL.Append(" ) ")
                End If

                ' Sorts by the second selected column, the display text, whichever of the three
                ' forms was chosen.
                sSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = oCmd.ExecuteReader()
                ' The list is cleared only after the reader has opened, so a failing query leaves
                ' the old items in place.
                oList.Items.Clear()
                While dr.Read()
                    ' Column 1 is the item text and column 0, the code, is the item value.
                    oList.Items.Add(New SyleNia.ListItem(CType(dr(1), String), CType(dr(0), String)))
                End While
                dr.Close()
                dr = Nothing

            Finally
                ' The Finally disposes the command on success and on failure; the outer Catch then
                ' wraps the error once the reader is closed.
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSETUP_AERONAVESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not e1 Is Nothing Then
            Throw e1
        End If

    End Sub
    ''' <summary>
    ''' Adds one condition to sb for each criterion that is set in Filtro, and a matching parameter
    ''' to oCmd. The first condition writes WHERE and sets bWhere; later ones write AND, so the
    ''' caller can keep chaining. Conditions use the aliases P and TA, so the query must define
    ''' them, as the list query does.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSetupAeronave, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

        If Filtro.Ativo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If
        ' A range is built from separate lower (I) and upper (F) bounds, each of which can be used
        ' alone. Example: CargaMaxI = 10 and CargaMaxF = 20 give "P.CARGA_MAX >= @CargaMaxI AND
        ' P.CARGA_MAX <= @CargaMaxF", and adding CargaMax as well also requires equality.
        If Filtro.CargaMax.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CARGA_MAX = @CargaMax ")
            oCmd.Parameters.AddWithValue("@CargaMax", Filtro.CargaMax.Value)
        End If
        If Filtro.CargaMaxI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CARGA_MAX >= @CargaMaxI ")
            oCmd.Parameters.AddWithValue("@CargaMaxI", Filtro.CargaMaxI.Value)
        End If
        If Filtro.CargaMaxF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CARGA_MAX <= @CargaMaxF ")
            oCmd.Parameters.AddWithValue("@CargaMaxF", Filtro.CargaMaxF.Value)
        End If
        If Filtro.CodNave.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_NAVE = @CodNave ")
            oCmd.Parameters.AddWithValue("@CodNave", Filtro.CodNave.Value)
        End If
        If Filtro.CodNaveI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_NAVE >= @CodNaveI ")
            oCmd.Parameters.AddWithValue("@CodNaveI", Filtro.CodNaveI.Value)
        End If
        If Filtro.CodNaveF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_NAVE <= @CodNaveF ")
            oCmd.Parameters.AddWithValue("@CodNaveF", Filtro.CodNaveF.Value)
        End If
        If Filtro.CodSetup.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SETUP = @CodSetup ")
            oCmd.Parameters.AddWithValue("@CodSetup", Filtro.CodSetup.Value)
        End If
        If Filtro.CodSetupI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SETUP >= @CodSetupI ")
            oCmd.Parameters.AddWithValue("@CodSetupI", Filtro.CodSetupI.Value)
        End If
        If Filtro.CodSetupF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SETUP <= @CodSetupF ")
            oCmd.Parameters.AddWithValue("@CodSetupF", Filtro.CodSetupF.Value)
        End If
        If Filtro.Lotacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LOTACAO = @Lotacao ")
            oCmd.Parameters.AddWithValue("@Lotacao", Filtro.Lotacao.Value)
        End If
        If Filtro.LotacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LOTACAO >= @LotacaoI ")
            oCmd.Parameters.AddWithValue("@LotacaoI", Filtro.LotacaoI.Value)
        End If
        If Filtro.LotacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LOTACAO <= @LotacaoF ")
            oCmd.Parameters.AddWithValue("@LotacaoF", Filtro.LotacaoF.Value)
        End If
        ' In VB, a Nothing string compares equal to String.Empty, so both skip this filter. The
        ' value goes to LIKE unchanged, and no wildcards are added, so the caller must supply any,
        ' e.g. "ABC%" for a prefix match.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If
        ' The TA alias exists only in the joined list query.
        If Filtro.COD_TRANS_AEREO.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	TA.COD_TRANSP_AEREO = @COD_TRANSO_AEREO ")
            oCmd.Parameters.AddWithValue("@COD_TRANSO_AEREO", Filtro.COD_TRANS_AEREO)
        End If

    End Sub
    ''' <summary>
    ''' Builds the base SELECT used by Carrega, with no alias and no WHERE. The column names must
    ''' match the names CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sSQL As StringBuilder = New StringBuilder
        sSQL.Append("SELECT	ATIVO ")
        sSQL.Append("	,CARGA_MAX ")
        sSQL.Append("	,COD_NAVE ")
        sSQL.Append("	,COD_SETUP ")
        sSQL.Append("	,LOTACAO ")
        sSQL.Append("	,NOME ")
        ' The row version is cast to INT so that it fits the Int32 _Tstamp field and the same cast
        ' can be compared in Salva's UPDATE.
        sSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sSQL.Append("FROM	SETUP_AERONAVES ")

        Return sSQL.ToString
    End Function
    ''' <summary>
    ''' Copies the current reader row into obj's backing fields, turning DBNull into Nothing for the
    ''' nullable fields and into String.Empty for the name. Salva writes an empty name back as NULL,
    ''' so the name keeps its value through a load and save.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As EVTADOR.BOSetupAeronave)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("CARGA_MAX") IsNot DBNull.Value Then
            ' A SQL real column arrives as Single, which is why Salva passes a null value as
            ' SqlDbType.Real.
            obj._CargaMax = CType(oDR("CARGA_MAX"), Single)
        Else
            obj._CargaMax = Nothing
        End If
        If oDR("COD_NAVE") IsNot DBNull.Value Then
            obj._CodNave = CType(oDR("COD_NAVE"), Int32?)
        Else
            obj._CodNave = Nothing
        End If
        If oDR("COD_SETUP") IsNot DBNull.Value Then
            obj._CodSetup = CType(oDR("COD_SETUP"), Int32?)
        Else
            obj._CodSetup = Nothing
        End If
        If oDR("LOTACAO") IsNot DBNull.Value Then
            obj._Lotacao = CType(oDR("LOTACAO"), Int32?)
        Else
            obj._Lotacao = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Int32?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region

#Region " Save Methods "
    ''' <summary>
    ''' Inserts obj when _CodSetup has no value and updates it otherwise, then stores the new row
    ''' version in _Tstamp and, after an insert, the generated code in _CodSetup. Without a caller's
    ''' transaction it opens its own and commits only after every step succeeds.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As EVTADOR.BOSetupAeronave, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        Dim e1 As ApplicationException = Nothing

        Dim oCmd As SqlCommand
        Dim sSQL As StringBuilder
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                ' The own transaction covers the write and the follow-up reads, so the stored
                ' version and identity belong to the same unit of work.
                Trans = oConn.BeginTransaction()
            End If

            oCmd = New SqlCommand
            Try
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sSQL = New StringBuilder

                With oCmd
                    ' COD_SETUP is not in the column list because the database generates it; the
                    ' code is read back after the insert.
                    If (Not obj._CodSetup.HasValue) Then

                        bInsert = True
                        sSQL.Append("INSERT INTO SETUP_AERONAVES( ")
                        sSQL.Append("	ATIVO ")
                        sSQL.Append("	,CARGA_MAX ")
                        sSQL.Append("	,COD_NAVE ")
                        sSQL.Append("	,LOTACAO ")
                        sSQL.Append("	,NOME ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@ATIVO ")
                        sSQL.Append("	,@CARGA_MAX ")
                        sSQL.Append("	,@COD_NAVE ")
                        sSQL.Append("	,@LOTACAO ")
                        sSQL.Append("	,@NOME ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE SETUP_AERONAVES SET ")
                        sSQL.Append("	ATIVO = @ATIVO ")
                        sSQL.Append("	,CARGA_MAX = @CARGA_MAX ")
                        sSQL.Append("	,COD_NAVE = @COD_NAVE ")
                        sSQL.Append("	,LOTACAO = @LOTACAO ")
                        sSQL.Append("	,NOME = @NOME ")
                        sSQL.Append("WHERE	COD_SETUP = @COD_SETUP ")
                        .Parameters.AddWithValue("@COD_SETUP", obj._CodSetup.Value)
                        ' Optimistic concurrency check. [TSTAMP] is the row version read by
                        ' Carrega, kept as INT in _Tstamp and compared as INT here. If another
                        ' session changed or deleted the row since that load, the WHERE
                        ' matches nothing and no row is updated.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' A null value is added with an explicit SQL type, since a bare DBNull gives
                    ' no type to infer.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = System.DBNull.Value
                    End If
                    If obj._CargaMax.HasValue Then
                        .Parameters.AddWithValue("@CARGA_MAX", obj._CargaMax.Value)
                    Else
                        .Parameters.Add("@CARGA_MAX", SqlDbType.Real)
                        .Parameters("@CARGA_MAX").Value = System.DBNull.Value
                    End If
                    If obj._CodNave.HasValue Then
                        .Parameters.AddWithValue("@COD_NAVE", obj._CodNave.Value)
                    Else
                        .Parameters.Add("@COD_NAVE", SqlDbType.Int)
                        .Parameters("@COD_NAVE").Value = System.DBNull.Value
                    End If
                    If obj._Lotacao.HasValue Then
                        .Parameters.AddWithValue("@LOTACAO", obj._Lotacao.Value)
                    Else
                        .Parameters.Add("@LOTACAO", SqlDbType.Int)
                        .Parameters("@LOTACAO").Value = System.DBNull.Value
                    End If
                    ' An empty or Nothing name is stored as NULL rather than as an empty string.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = System.DBNull.Value
                    End If

                    .CommandText = sSQL.ToString

                    ' Zero affected rows happen on an update whose COD_SETUP or TSTAMP no longer
                    ' matches, and this is reported as data changed by someone else. Only an own
                    ' transaction is rolled back here; with a caller's transaction, rolling back
                    ' is left to the caller.
                    If .ExecuteNonQuery = 0 Then
                        e1 = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSETUP_AERONAVESSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Leaving the Try through GoTo still runs the Finally blocks, so the
                        ' command is disposed, an inserted code is cleared and an own connection
                        ' is released before Finish throws e1.
                        GoTo Finish
                    End If
                    ' Reads the new version so that a second Salva on the same object passes the
                    ' concurrency check. After an insert the row is found through @@IDENTITY, the
                    ' last identity value made on this connection.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SETUP_AERONAVES WHERE COD_SETUP = " & If(bInsert, "@@IDENTITY", "@COD_SETUP")
                    obj._Tstamp = CInt(.ExecuteScalar)

                End With

                '
                ' find generated id
                '
                If bInsert Then
                    ' The earlier parameters are cleared, since this command text uses none.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodSetup = CType(oCmd.ExecuteScalar, Int32)
                End If
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As System.Data.SqlClient.SqlException
            ' Duplicate-key errors become an "already registered" message; any other SQL error
            ' becomes a general save error.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                e1 = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSETUP_AERONAVESSingular"), String.Empty), ex)
            Else
                e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' The Connection check skips Rollback on a transaction that has already ended,
                ' because SqlTransaction.Connection becomes Nothing after commit or rollback.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e1

        Catch ex As Exception
            e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw e1
        Finally
            ' After a failed insert the object is set back to having no code, so it still counts
            ' as new and a retry inserts again instead of updating.
            If bInsert AndAlso e1 IsNot Nothing Then obj._CodSetup = Nothing
            If Not bExternalTrans Then
                ' The connection is released only if this method opened it, whether the save
                ' succeeded or failed.
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

Finish:
        ' Reached only through the GoTo on zero affected rows; the Catch blocks throw directly.
        If Not e1 Is Nothing Then
            Throw e1
        End If

    End Sub
#End Region

#Region " Remove Methods "

    ''' <summary>
    ''' Deletes the row with obj's COD_SETUP, inside its own transaction when none is given.
    ''' _CodSetup must have a value; otherwise the .Value access fails and is reported as a removal
    ''' error. A delete that matches no row is not treated as an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As EVTADOR.BOSetupAeronave, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        Dim e1 As ApplicationException = Nothing

        Dim oCmd As SqlCommand
        Dim sSQL As StringBuilder

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction()
            End If

            oCmd = New SqlCommand
            Try
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    sSQL = New StringBuilder
                    sSQL.Append("DELETE FROM SETUP_AERONAVES ")
                    sSQL.Append("WHERE	COD_SETUP = @COD_SETUP ")
                    ' Unlike Salva's update, the delete checks no row version, so it removes the
                    ' row even if it changed after it was loaded.
                    .Parameters.AddWithValue("@COD_SETUP", obj._CodSetup.Value)
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A dependency error number gets its own message, telling the user that other data
            ' still refers to this setup.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                e1 = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            Else
                e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            End If
            ' Here the Catch blocks only record e1 and clean up; the throw happens at the end,
            ' after an own connection has been released.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            e1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSETUP_AERONAVESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not e1 Is Nothing Then
            Throw e1
        End If

    End Sub
#End Region

End Class
