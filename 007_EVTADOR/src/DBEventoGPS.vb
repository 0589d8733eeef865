' Reads, writes and deletes rows of the EVENTOS_GPS table for BOEventoGPS objects through shared
' methods. Every query starts from the column list built by SqlSelect, and every loaded row passes
' through CarregaDR. Those two must stay in step with each other and with the INSERT/UPDATE column
' lists in Salva. Each public method takes an optional transaction: when one is given, its
' connection is used and the caller keeps commit, rollback and release. When none is given, the
' method gets its own DataWarehouse connection from DBControl, and Salva and Remove wrap their
' work in a transaction they finish themselves. Failures surface as ApplicationException wrapping
' the original error.
Imports System.Data.SqlClient
Imports System.Text
Public Class DBEventoGPS

#Region "Propriedades"
    Friend BOEventoGPS As Object
#End Region

#Region "Carregamento"
    ''' <summary>
    ''' Loads the row whose COD_EVENTO_GPS equals codEventoGPS into the existing obj and returns
    ''' True. When no row matches it returns False and leaves obj untouched. obj must already be an
    ''' instance, because CarregaDR only assigns its fields.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEventoGPS, ByVal codEventoGPS As Integer, Optional ByVal trans As Object = Nothing) As Boolean
        Dim cn As SqlConnection = Nothing
        Dim Erro As ApplicationException = Nothing, drC As SqlDataReader = Nothing, bAchou As Boolean = False

        ' Without a transaction the method gets its own connection and must release it; with one,
        ' it borrows trans.Connection and never releases it. trans is typed Object, so .Connection
        ' is resolved late, and trans must really be a SqlTransaction for the CType further down
        ' to succeed.
        If trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                ' A connection failure is thrown at once, since no connection exists yet that
                ' would need releasing.
                Throw New ApplicationException("EventoGPS: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = CType(trans.Connection, SqlConnection)
        End If

        Try
            Dim strSql As New StringBuilder

            'Comando de SELECT
            strSql.Append(SqlSelect())
            ' SqlSelect ends with a trailing space after the table alias, so the WHERE can be
            ' appended directly.
            strSql.Append("WHERE  COD_EVENTO_GPS = @COD_EVENTO_GPS ")

            'Executa o comando
            Using cm As New SqlCommand(strSql.ToString(), cn)
                'Adiciona o filtro pela chave
                cm.Parameters.AddWithValue("@COD_EVENTO_GPS", codEventoGPS)
                If Not trans Is Nothing Then
                    ' A command on a connection with a pending transaction has to be enlisted in
                    ' it, or SqlClient refuses to execute it.
                    cm.Transaction = CType(trans, SqlTransaction)
                End If

                ' Only the first row is read; a second row with the same COD_EVENTO_GPS, if one
                ' existed, would be ignored.
                drC = cm.ExecuteReader()

                'Carrega os dados para o objeto
                If drC.Read() Then
                    bAchou = True
                    CarregaDR(drC, obj)
                End If
                drC.Close()
            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown so that the connection below is released
            ' before it propagates. drC is handed to DBControl.FechaDataReader because a failure
            ' inside the Using can leave the reader open.
            DBControl.FechaDataReader(drC)
            Erro = New ApplicationException("Erro durante a carga do EventoGPS. ", ex)
        End Try

        ' Only a connection this method obtained is released, and it is released on both the
        ' success and the failure path, before Erro is rethrown.
        If trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not Erro Is Nothing Then
            Throw Erro
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Follows the same flow and connection rules as Carrega but matches COD_EVENTO instead of the
    ''' key. If several rows share that COD_EVENTO, only the first returned is loaded. The query has
    ''' no ORDER BY, so the server decides which row comes first.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEventoGPS, ByVal codEvento As Integer, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing
        Dim Erro As ApplicationException = Nothing, drC As SqlDataReader = Nothing, bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                Throw New ApplicationException("EventoGPS: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using cmPesq As New SqlCommand()
                Dim sbSql As New StringBuilder

                'Comando de SELECT
                sbSql.Append(SqlSelect())
                sbSql.Append("WHERE  COD_EVENTO = @COD_EVENTO ")

                'Executa o comando
                cmPesq.Parameters.AddWithValue("@COD_EVENTO", codEvento)
                cmPesq.CommandText = sbSql.ToString()
                cmPesq.Connection = cn

                If Trans IsNot Nothing Then
                    cmPesq.Transaction = CType(Trans, SqlTransaction)
                End If

                drC = cmPesq.ExecuteReader()

                'Carrega os dados para o objeto
                If drC.Read() Then
                    bAchou = True
                    CarregaDR(drC, obj)
                End If
                drC.Close()
                ' drC is cleared after closing so that FechaDataReader in the catch is given
                ' Nothing rather than an already closed reader.
                drC = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(drC)
            Erro = New ApplicationException("Erro durante a carga do EventoGPS. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not Erro Is Nothing Then
            Throw Erro
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Returns the rows matching Filtro as new BOEventoGPS objects, highest COD_EVENTO_GPS first.
    ''' When nothing matches it returns an empty list, not Nothing. nMaxReg of zero or less means no
    ''' row limit.
    ''' </summary>
    Public Shared Function CarregaList(ByVal Filtro As FiltroEventoGPS, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOEventoGPS)
        Dim cn As SqlConnection = Nothing
        Dim Erro As ApplicationException = Nothing, drC As SqlDataReader = Nothing, bComWhere As Boolean = False
        Dim arrDados As New List(Of BOEventoGPS)

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                Throw New ApplicationException("EventoGPS: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using cmPesq As New SqlCommand()
                Dim sbSql As New StringBuilder

                sbSql.Append(SqlSelect())
                ' Turns the leading SELECT into SELECT TOP n: with nMaxReg = 50 the text starts
                ' with "SELECT TOP 50" followed by the tab and the first column. Replace changes
                ' every occurrence, which works because SqlSelect contains the word once. The
                ' filters are appended afterwards, so their text is never touched.
                If nMaxReg > 0 Then sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' bComWhere starts False because SqlSelect has no WHERE, so the first filter that
                ' applies opens one.
                MontaFiltros(Filtro, sbSql, cmPesq, bComWhere)
                ' Sorting happens before TOP takes effect, so a limit of n keeps the n highest
                ' keys among the matching rows, not an arbitrary n.
                sbSql.Append(" ORDER BY COD_EVENTO_GPS DESC ")

                cmPesq.CommandText = sbSql.ToString()
                ' Three hundred seconds instead of the SqlCommand default of thirty, since an
                ' unfiltered or loosely filtered list can scan the whole table.
                cmPesq.CommandTimeout = 300
                cmPesq.Connection = cn

                If Trans IsNot Nothing Then
                    cmPesq.Transaction = CType(Trans, SqlTransaction)
                End If
                drC = cmPesq.ExecuteReader()

                While drC.Read()
                    Dim p As New BOEventoGPS

                    CarregaDR(drC, p)
                    arrDados.Add(p)
                End While
                drC.Close()
                drC = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(drC)
            Erro = New ApplicationException("Erro durante a carga do array de EventoGPS. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not Erro Is Nothing Then
            Throw Erro
        End If

        Return arrDados
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEventoGPS, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodEventoGPS.HasValue Then
                ' In a single-line If, both statements before Else belong to the Then branch, so
                ' the flag is set only when WHERE is written; every later condition then gets AND.
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                ' The P alias comes from SqlSelect, so these conditions are valid only when
                ' appended after that text.
                sb.Append(Chr(9) & "P.COD_EVENTO_GPS = @CodEventoGPS ")
                oCmd.Parameters.AddWithValue("@CodEventoGPS", Filtro.CodEventoGPS.Value)
            End If
            If Filtro.CodEvento.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.COD_EVENTO = @CodEvento ")
                oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
            End If
            If Filtro.DatahoraVeiculo.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.DATAHORA_VEICULO = @DatahoraVeiculo ")
                oCmd.Parameters.AddWithValue("@DatahoraVeiculo", Filtro.DatahoraVeiculo.Value)
            End If
            If Filtro.DatahoraVeiculoI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.DATAHORA_VEICULO >= @DatahoraVeiculoI ")
                oCmd.Parameters.AddWithValue("@DatahoraVeiculoI", Filtro.DatahoraVeiculoI.Value)
            End If
            If Filtro.DatahoraVeiculoF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.DATAHORA_VEICULO < @DatahoraVeiculoF ")
                oCmd.Parameters.AddWithValue("@DatahoraVeiculoF", Filtro.DatahoraVeiculoF.Value)
            End If
            ' In VB a Nothing string compares equal to String.Empty, so both leave this filter
            ' off. The value goes to LIKE unchanged with no wildcards added, so without a % or _
            ' from the caller it acts as an exact match. An explicit VarChar parameter is used,
            ' since AddWithValue would type a String as NVarChar.
            If Filtro.GpsIdVeiculo <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_ID_VEICULO LIKE @GpsIdVeiculo ")
                Dim oPar As New SqlParameter("@GpsIdVeiculo", SqlDbType.VarChar)
                oPar.Value = Filtro.GpsIdVeiculo
                oCmd.Parameters.Add(oPar)
            End If
            If Filtro.GpsLatVeiculo.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LAT_VEICULO = @GpsLatVeiculo ")
                oCmd.Parameters.AddWithValue("@GpsLatVeiculo", Filtro.GpsLatVeiculo.Value)
            End If
            If Filtro.GpsLatVeiculoI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                ' Unlike the date ranges, coordinate ranges include both ends (>= and <=).
                sb.Append(Chr(9) & "P.GPS_LAT_VEICULO >= @GpsLatVeiculoI ")
                oCmd.Parameters.AddWithValue("@GpsLatVeiculoI", Filtro.GpsLatVeiculoI.Value)
            End If
            If Filtro.GpsLatVeiculoF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LAT_VEICULO <= @GpsLatVeiculoF ")
                oCmd.Parameters.AddWithValue("@GpsLatVeiculoF", Filtro.GpsLatVeiculoF.Value)
            End If
            If Filtro.GpsLongVeiculo.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_VEICULO = @GpsLongVeiculo ")
                oCmd.Parameters.AddWithValue("@GpsLongVeiculo", Filtro.GpsLongVeiculo.Value)
            End If
            If Filtro.GpsLongVeiculoI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_VEICULO >= @GpsLongVeiculoI ")
                oCmd.Parameters.AddWithValue("@GpsLongVeiculoI", Filtro.GpsLongVeiculoI.Value)
            End If
            If Filtro.GpsLongVeiculoF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_VEICULO <= @GpsLongVeiculoF ")
                oCmd.Parameters.AddWithValue("@GpsLongVeiculoF", Filtro.GpsLongVeiculoF.Value)
            End If
            If Filtro.DatahoraEquipe.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.DATAHORA_EQUIPE = @DatahoraEquipe ")
                oCmd.Parameters.AddWithValue("@DatahoraEquipe", Filtro.DatahoraEquipe.Value)
            End If
            If Filtro.DatahoraEquipeI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.DATAHORA_EQUIPE >= @DatahoraEquipeI ")
                oCmd.Parameters.AddWithValue("@DatahoraEquipeI", Filtro.DatahoraEquipeI.Value)
            End If
            If Filtro.DatahoraEquipeF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                ' Team dates follow the same half-open rule as the vehicle dates: inclusive start,
                ' exclusive end.
                sb.Append(Chr(9) & "P.DATAHORA_EQUIPE < @DatahoraEquipeF ")
                oCmd.Parameters.AddWithValue("@DatahoraEquipeF", Filtro.DatahoraEquipeF.Value)
            End If
            ' Same handling as GpsIdVeiculo: Nothing or empty skips the filter, and the text goes
            ' to LIKE as a VarChar parameter with no wildcards added.
            If Filtro.GpsIdEquipe <> String.Empty Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_ID_EQUIPE LIKE @GpsIdEquipe ")
                Dim oPar As New SqlParameter("@GpsIdEquipe", SqlDbType.VarChar)
                oPar.Value = Filtro.GpsIdEquipe
                oCmd.Parameters.Add(oPar)
            End If
            If Filtro.GpsLatEquipe.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LAT_EQUIPE = @GpsLatEquipe ")
                oCmd.Parameters.AddWithValue("@GpsLatEquipe", Filtro.GpsLatEquipe.Value)
            End If
            If Filtro.GpsLatEquipeI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LAT_EQUIPE >= @GpsLatEquipeI ")
                oCmd.Parameters.AddWithValue("@GpsLatEquipeI", Filtro.GpsLatEquipeI.Value)
            End If
            If Filtro.GpsLatEquipeF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LAT_EQUIPE <= @GpsLatEquipeF ")
                oCmd.Parameters.AddWithValue("@GpsLatEquipeF", Filtro.GpsLatEquipeF.Value)
            End If
            If Filtro.GpsLongEquipe.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_EQUIPE = @GpsLongEquipe ")
                oCmd.Parameters.AddWithValue("@GpsLongEquipe", Filtro.GpsLongEquipe.Value)
            End If
            If Filtro.GpsLongEquipeI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_EQUIPE >= @GpsLongEquipeI ")
                oCmd.Parameters.AddWithValue("@GpsLongEquipeI", Filtro.GpsLongEquipeI.Value)
            End If
            If Filtro.GpsLongEquipeF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append(Chr(9) & "P.GPS_LONG_EQUIPE <= @GpsLongEquipeF ")
                oCmd.Parameters.AddWithValue("@GpsLongEquipeF", Filtro.GpsLongEquipeF.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the shared "SELECT ... FROM EVENTOS_GPS P" with no WHERE or ORDER BY. Every fragment
    ''' ends in a space so callers can append clauses directly, and the single SELECT word is what
    ''' CarregaList rewrites for TOP. Adding or renaming a column here must be matched in CarregaDR
    ''' and in Salva.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT" & Chr(9) & "P.COD_EVENTO_GPS ")
        sb.Append(Chr(9) & ",P.COD_EVENTO ")
        sb.Append(Chr(9) & ",P.DATAHORA_VEICULO ")
        sb.Append(Chr(9) & ",P.GPS_ID_VEICULO ")
        sb.Append(Chr(9) & ",P.GPS_LAT_VEICULO ")
        sb.Append(Chr(9) & ",P.GPS_LONG_VEICULO ")
        sb.Append(Chr(9) & ",P.DATAHORA_EQUIPE ")
        sb.Append(Chr(9) & ",P.GPS_ID_EQUIPE ")
        sb.Append(Chr(9) & ",P.GPS_LAT_EQUIPE ")
        sb.Append(Chr(9) & ",P.GPS_LONG_EQUIPE ")
        sb.Append("FROM" & Chr(9) & "EVENTOS_GPS P ")
        SqlSelect = sb.ToString()
    End Function

    ''' <summary>
    ''' Columns are read by name, so the reader must carry every column that SqlSelect lists. Dates
    ''' are read as stored. Coordinates pass through their text form and back, using the current
    ''' culture both ways.
    ''' NULL becomes Nothing for dates and numbers and String.Empty for the two GPS_ID columns.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As Object, ByRef obj As BOEventoGPS)
        ' The COD_EVENTO_GPS value set here is what Salva later tests to choose UPDATE over
        ' INSERT.
        If oDR("COD_EVENTO_GPS") IsNot DBNull.Value Then obj._CodEventoGPS = CType(oDR("COD_EVENTO_GPS"), Integer?) Else obj._CodEventoGPS = Nothing
        If oDR("COD_EVENTO") IsNot DBNull.Value Then obj._CodEvento = CType(oDR("COD_EVENTO"), Integer?) Else obj._CodEvento = Nothing
        If oDR("DATAHORA_VEICULO") IsNot DBNull.Value Then obj._DatahoraVeiculo = CType(oDR("DATAHORA_VEICULO"), DateTime?) Else obj._DatahoraVeiculo = Nothing
        If oDR("GPS_ID_VEICULO") IsNot DBNull.Value Then obj._GpsIdVeiculo = oDR("GPS_ID_VEICULO").ToString() Else obj._GpsIdVeiculo = String.Empty
        If oDR("GPS_LAT_VEICULO") IsNot DBNull.Value Then obj._GpsLatVeiculo = Single.Parse(oDR("GPS_LAT_VEICULO").ToString()) Else obj._GpsLatVeiculo = Nothing
        If oDR("GPS_LONG_VEICULO") IsNot DBNull.Value Then obj._GpsLongVeiculo = Single.Parse(oDR("GPS_LONG_VEICULO").ToString()) Else obj._GpsLongVeiculo = Nothing
        If oDR("DATAHORA_EQUIPE") IsNot DBNull.Value Then obj._DatahoraEquipe = CType(oDR("DATAHORA_EQUIPE"), DateTime?) Else obj._DatahoraEquipe = Nothing
        If oDR("GPS_ID_EQUIPE") IsNot DBNull.Value Then obj._GpsIdEquipe = oDR("GPS_ID_EQUIPE").ToString() Else obj._GpsIdEquipe = String.Empty
        If oDR("GPS_LAT_EQUIPE") IsNot DBNull.Value Then obj._GpsLatEquipe = Single.Parse(oDR("GPS_LAT_EQUIPE").ToString()) Else obj._GpsLatEquipe = Nothing
        If oDR("GPS_LONG_EQUIPE") IsNot DBNull.Value Then obj._GpsLongEquipe = Single.Parse(oDR("GPS_LONG_EQUIPE").ToString()) Else obj._GpsLongEquipe = Nothing
    End Sub

#End Region

#Region "Salvamento"

    ''' <summary>
    ''' Inserts obj when _CodEventoGPS is Nothing and then stores the new identity in it; otherwise
    ''' it updates the row with that key. All nine data columns are written every time. A zero-row
    ''' result is reported as a concurrency error and duplicate-key SQL errors as an
    ''' already-registered error. Every error reaches the caller as an ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEventoGPS, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, bInsert As Boolean, Erro As ApplicationException = Nothing, bTemTrans As Boolean

        'Connection and transaction control
        If Trans Is Nothing Then
            ' bTemTrans records whether the transaction belongs to the caller. It decides who
            ' commits, who rolls back and who releases the connection.
            bTemTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                Throw New ApplicationException("EventoGPS: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTemTrans = True
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Starts global transaction
            If Not bTemTrans Then Trans = cn.BeginTransaction()

            Using cm As New SqlCommand()
                cm.Connection = cn
                ' The INSERT and the identity query later run on this same command, so both share
                ' one connection and one transaction.
                cm.Transaction = CType(Trans, SqlTransaction)
                Dim strSql As New StringBuilder

                'Define se o insert eh uma insercao ou atualizacao de um registro
                With cm
                    'Montagem do comando de inserçao ou atualizacao
                    If obj._CodEventoGPS Is Nothing Then
                        ' bInsert is needed twice more: to fetch the identity after the INSERT,
                        ' and to clear the key in Finally when anything fails.
                        bInsert = True
                        strSql.Append("INSERT INTO EVENTOS_GPS( ")
                        strSql.Append(Chr(9) & "COD_EVENTO ")
                        strSql.Append(Chr(9) & ",DATAHORA_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_ID_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_LAT_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_LONG_VEICULO ")
                        strSql.Append(Chr(9) & ",DATAHORA_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_ID_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_LAT_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_LONG_EQUIPE ")
                        strSql.Append(") VALUES ( ")
                        strSql.Append(Chr(9) & "@COD_EVENTO ")
                        strSql.Append(Chr(9) & ",@DATAHORA_VEICULO ")
                        strSql.Append(Chr(9) & ",@GPS_ID_VEICULO ")
                        strSql.Append(Chr(9) & ",@GPS_LAT_VEICULO ")
                        strSql.Append(Chr(9) & ",@GPS_LONG_VEICULO ")
                        strSql.Append(Chr(9) & ",@DATAHORA_EQUIPE ")
                        strSql.Append(Chr(9) & ",@GPS_ID_EQUIPE ")
                        strSql.Append(Chr(9) & ",@GPS_LAT_EQUIPE ")
                        strSql.Append(Chr(9) & ",@GPS_LONG_EQUIPE ")
                        strSql.Append(") ")
                    Else
                        strSql.Append("UPDATE EVENTOS_GPS SET ")
                        strSql.Append(Chr(9) & "COD_EVENTO = @COD_EVENTO ")
                        strSql.Append(Chr(9) & ",DATAHORA_VEICULO = @DATAHORA_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_ID_VEICULO = @GPS_ID_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_LAT_VEICULO = @GPS_LAT_VEICULO ")
                        strSql.Append(Chr(9) & ",GPS_LONG_VEICULO = @GPS_LONG_VEICULO ")
                        strSql.Append(Chr(9) & ",DATAHORA_EQUIPE = @DATAHORA_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_ID_EQUIPE = @GPS_ID_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_LAT_EQUIPE = @GPS_LAT_EQUIPE ")
                        strSql.Append(Chr(9) & ",GPS_LONG_EQUIPE = @GPS_LONG_EQUIPE ")
                        strSql.Append("WHERE" & Chr(9) & "COD_EVENTO_GPS = @COD_EVENTO_GPS ")
                        ' The key parameter is added only for UPDATE; on INSERT the server
                        ' generates it.
                        .Parameters.AddWithValue("@COD_EVENTO_GPS", obj._CodEventoGPS.Value)
                    End If

                    ' Unset values are sent as DBNull with an explicit SqlDbType, because DBNull
                    ' carries no type for AddWithValue to infer. Empty strings become NULL here
                    ' and CarregaDR turns NULL back into String.Empty, so a save followed by a
                    ' load gives the same values.
                    If obj._CodEvento IsNot Nothing Then .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value) Else .Parameters.Add("@COD_EVENTO", SqlDbType.Int).Value = DBNull.Value
                    If obj._DatahoraVeiculo IsNot Nothing Then .Parameters.AddWithValue("@DATAHORA_VEICULO", obj._DatahoraVeiculo.Value) Else .Parameters.Add("@DATAHORA_VEICULO", SqlDbType.DateTime).Value = DBNull.Value
                    If obj._GpsIdVeiculo <> String.Empty Then .Parameters.AddWithValue("@GPS_ID_VEICULO", obj._GpsIdVeiculo) Else .Parameters.Add("@GPS_ID_VEICULO", SqlDbType.VarChar).Value = DBNull.Value
                    If obj._GpsLatVeiculo IsNot Nothing Then .Parameters.AddWithValue("@GPS_LAT_VEICULO", obj._GpsLatVeiculo.Value) Else .Parameters.Add("@GPS_LAT_VEICULO", SqlDbType.Real).Value = DBNull.Value
                    If obj._GpsLongVeiculo IsNot Nothing Then .Parameters.AddWithValue("@GPS_LONG_VEICULO", obj._GpsLongVeiculo.Value) Else .Parameters.Add("@GPS_LONG_VEICULO", SqlDbType.Real).Value = DBNull.Value
                    If obj._DatahoraEquipe IsNot Nothing Then .Parameters.AddWithValue("@DATAHORA_EQUIPE", obj._DatahoraEquipe.Value) Else .Parameters.Add("@DATAHORA_EQUIPE", SqlDbType.DateTime).Value = DBNull.Value
                    If obj._GpsIdEquipe <> String.Empty Then .Parameters.AddWithValue("@GPS_ID_EQUIPE", obj._GpsIdEquipe) Else .Parameters.Add("@GPS_ID_EQUIPE", SqlDbType.VarChar).Value = DBNull.Value
                    If obj._GpsLatEquipe IsNot Nothing Then .Parameters.AddWithValue("@GPS_LAT_EQUIPE", obj._GpsLatEquipe.Value) Else .Parameters.Add("@GPS_LAT_EQUIPE", SqlDbType.Real).Value = DBNull.Value
                    If obj._GpsLongEquipe IsNot Nothing Then .Parameters.AddWithValue("@GPS_LONG_EQUIPE", obj._GpsLongEquipe.Value) Else .Parameters.Add("@GPS_LONG_EQUIPE", SqlDbType.Real).Value = DBNull.Value
                    .CommandText = strSql.ToString()

                    'Executa o comando e se disparar um erro de concorrência, desfaz a transação
                    If .ExecuteNonQuery() = 0 Then
                        ' An UPDATE whose key matches no row affects zero rows, for example when
                        ' the row was deleted in the meantime.
                        Erro = New ApplicationException("Este EventoGPS foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        ' Only a transaction this method opened is rolled back here; a caller's
                        ' transaction is left open for the caller to decide.
                        If Not bTemTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity query and the commit. Finally still clears
                        ' the key on an insert and releases the connection, and Erro is then
                        ' thrown after the Try.
                        Exit Try
                    End If
                End With

                'Captura de AutoNumerado
                If bInsert Then
                    cm.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection,
                    ' read in the same transaction right after the INSERT.
                    cm.CommandText = "SELECT @@IDENTITY"
                    ' ExecuteScalar returns the identity as a Decimal; CInt narrows it to the
                    ' Integer key.
                    obj._CodEventoGPS = CInt(cm.ExecuteScalar())
                End If
            End Using
            'Faz commit pois tudo ocorreu bem 
            If Not bTemTrans Then
                ' Only a transaction opened here is committed; with a caller's transaction,
                ' nothing is final until the caller commits.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As SqlException
            ' The server error number is compared with SQL_CHAVE_DUPLICADA and
            ' SQL_CHAVE_INDICE_DUPLICADA to tell a duplicate-key violation from other SQL
            ' failures.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Erro = New ApplicationException("Este evento gps já está cadastrado no sistema. Não pode haver mais de uma entrada para cada evento.  ", ex)
            Else
                Erro = New ApplicationException("Erro durante a gravação do gps do evento. ", ex)
            End If
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is skipped when the transaction no longer has a connection, which
                ' SqlTransaction reports once it has already completed; this way the cleanup does
                ' not raise a second error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Duplicate-key errors are not thrown here but after Finally, through the check at the
            ' end. Either way the caller receives Erro.
            If Not (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                Throw Erro
            End If

        Catch ex As Exception
            Erro = New ApplicationException("Erro durante a gravação do gps do evento. ", ex)
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Erro

        Finally
            ' After a failed insert the key goes back to Nothing, so obj is still treated as new
            ' and the next Salva issues an INSERT.
            If bInsert AndAlso Erro IsNot Nothing Then obj._CodEventoGPS = Nothing
            ' The release sits in Finally so it happens whether the error was thrown from a catch
            ' or only stored.
            If Not bTemTrans Then DBControl.ReleaseDBConnection(cn)

        End Try

        'Se ocorreu alguma exceção, dispara uma exceção padrão 
        If Not Erro Is Nothing Then
            Throw Erro
        End If
    End Sub

#End Region

#Region "Remocao"

    ''' <summary>
    ''' Deletes the row whose key is obj._CodEventoGPS; obj itself is not changed. A Nothing key
    ''' makes .Value throw, and that error comes out wrapped as a removal error. The affected-row
    ''' count is not checked, so removing a key that no longer exists completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEventoGPS, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, Erro As ApplicationException = Nothing, bTemTrans As Boolean

        'Connection and transaction control
        If Trans Is Nothing Then
            bTemTrans = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

            Catch ex As Exception
                Throw New ApplicationException("EventoGPS: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTemTrans = True
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Starts global transaction
            If Not bTemTrans Then Trans = cn.BeginTransaction()

            Using cm As New SqlCommand()
                cm.Connection = cn
                cm.Transaction = CType(Trans, SqlTransaction)
                With cm
                    'Monta o SQL
                    Dim strSql As New StringBuilder

                    strSql.Append("DELETE FROM EVENTOS_GPS ")
                    strSql.Append("WHERE" & Chr(9) & "COD_EVENTO_GPS = @COD_EVENTO_GPS ")
                    .Parameters.AddWithValue("@COD_EVENTO_GPS", obj._CodEventoGPS.Value)
                    .CommandText = strSql.ToString()

                    'Executa o comando
                    .ExecuteNonQuery()
                End With
            End Using

            'Faz commit pois tudo ocorreu bem
            If Not bTemTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A dependency error from the server, matched by SQL_POSSUI_DEPENDENCIAS, gets its own
            ' message saying that other objects depend on this row.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                Erro = New ApplicationException("Este gps do evento não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                Erro = New ApplicationException("Erro durante a remoção do gps do evento. ", ex)
            End If
            ' Only a transaction this method opened is rolled back; the caller's transaction stays
            ' untouched.
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            Erro = New ApplicationException("Erro durante a remoção do gps do evento. ", ex)
            If Not bTemTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Here the release comes after the Try rather than in a Finally. Both catches store the
        ' error instead of throwing it, so control always reaches this line before Erro is
        ' rethrown.
        If Not bTemTrans Then DBControl.ReleaseDBConnection(cn)

        'Se ocorreu alguma exceção, dispara uma exceção padrão
        If Not Erro Is Nothing Then
            Throw Erro
        End If
    End Sub

#End Region

End Class
