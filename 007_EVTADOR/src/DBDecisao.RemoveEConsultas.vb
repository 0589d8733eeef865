' Deletes rows from DECISOES and reads them back as business-object arrays, key arrays and
' DataTables, including a per-team-type response indicator and a table of map points. The methods
' share one pattern. When no Trans is passed, a method opens its own connection through DBControl
' and releases it at the end. When a Trans is passed, the method borrows that transaction's
' connection and leaves it open. Query errors are wrapped in an ApplicationException with a
' message from ML.Valor, and most methods rethrow it only after releasing their connection. The
' filtered queries share MontaFiltros, which receives the builder, the command and the addAnd
' flag.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Partial Public Class DBDecisao

    ''' <summary>
    ''' Deletes the DECISOES row whose COD_DECISAO matches obj. Without Trans it connects to
    ''' obj.CurrentDB, runs in its own transaction and commits. With Trans it runs inside the
    ''' caller's transaction and does not commit, roll back or release the connection, so the caller
    ''' keeps those duties.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BODecisao, Optional ByVal Trans As Object = Nothing)
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        ' ExtTrans is True when the caller owns the transaction. It decides below whether to
        ' commit, roll back and release, so those steps never touch a transaction this method did
        ' not start.
        Dim ExtTrans As Boolean

        If Trans Is Nothing Then
            ExtTrans = False
            Try
                DBConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch dbException As Exception
                ' A connection failure is thrown at once because nothing has been opened yet that
                ' would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            ExtTrans = True
            ' Trans is typed Object, so Connection is resolved late-bound, which Option Strict Off
            ' allows.
            DBConn = Trans.Connection
        End If

        Try
            If Not ExtTrans Then
                Trans = DBConn.BeginTransaction()
            End If

            Using DBCmd As SqlCommand = New SqlCommand()
                DBCmd.Connection = DBConn
                DBCmd.Transaction = Trans

                With DBCmd
                    SQL = New StringBuilder()
                    SQL.Append("DELETE FROM DECISOES ")
                    SQL.Append("WHERE	COD_DECISAO = @COD_DECISAO ")
                    ' The key is passed as a parameter instead of being joined into the SQL text.
                    .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                    .CommandText = SQL.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not ExtTrans Then
                Trans.Commit()
                ' Trans is set to Nothing after the commit so the catch blocks skip the rollback.
                ' If Commit itself throws, Trans stays set and is rolled back.
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlException As SqlException
            ' SQL_POSSUI_DEPENDENCIAS is matched against the server error number so that this one
            ' error gets the dependency message. Every other SqlException gets the generic removal
            ' message.
            If sqlException.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabDECISOESSingular")), sqlException)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDECISOESSingular")), sqlException)
            End If
            ' Only a transaction this method started is rolled back. A rollback failure is
            ' swallowed so that the original error is the one reported.
            If Not ExtTrans AndAlso Trans IsNot Nothing Then
                Try
                    Trans.Rollback()
                    Trans.Dispose()
                Catch
                End Try
                Trans = Nothing
            End If
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDECISOESSingular")), e)
            If Not ExtTrans AndAlso Trans IsNot Nothing Then
                Try
                    Trans.Rollback()
                    Trans.Dispose()
                Catch
                End Try
                Trans = Nothing
            End If
        End Try

        ' The release happens after both catch blocks, so it runs on success and on failure,
        ' before the stored error is thrown.
        If Not ExtTrans Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Returns fully loaded BODecisao objects for the rows that match Filtro. Each row goes through
    ''' CarregaDR, and the rows are gathered in an ArrayList and then converted to a typed array.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BODecisao()
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim rstDataReader As SqlDataReader = Nothing
        Dim addAnd As Boolean = False
        Dim arrDados As New ArrayList
        Dim obj As BODecisao

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(UseDB)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()
                SQL.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace changes every occurrence of SELECT in the text. For example, nMaxReg
                    ' = 50 turns SELECT into SELECT TOP 50. Zero or a negative value leaves the
                    ' query unlimited.
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                ' The alias P is appended straight after SqlSelect's text, so that text has to end
                ' at the table name for the alias to bind to DECISOES.
                SQL.Append(" P ")
                MontaFiltros(Filtro, SQL, DBCmd, addAnd)

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                ' The command is enlisted only when a transaction was passed. A command on a
                ' connection with an open transaction must carry that transaction, or SqlClient
                ' rejects it.
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                rstDataReader = DBCmd.ExecuteReader()

                Do While rstDataReader.Read()
                    obj = New BODecisao
                    CarregaDR(rstDataReader, obj)
                    arrDados.Add(obj)
                Loop
                rstDataReader.Close()
                ' Setting the reader to Nothing after a normal close means FechaDataReader in the
                ' catch block only ever sees a reader that a failure left open.
                rstDataReader = Nothing
            End Using
        Catch e As Exception
            ' Closes the reader that a mid-read failure left open, so that the connection can be
            ' released below.
            DBControl.FechaDataReader(rstDataReader)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        ' When no rows match, the result is an empty array, not Nothing.
        Return DirectCast(arrDados.ToArray(GetType(BODecisao)), BODecisao())
    End Function

    ''' <summary>
    ''' Returns only the COD_DECISAO keys of the matching rows, using the same filters and the same
    ''' TOP handling as CarregaArray.
    ''' </summary>
    Public Shared Function CarregaArrayCod(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim rstDataReader As SqlDataReader = Nothing
        Dim addAnd As Boolean = False
        Dim arrDados As New ArrayList

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(UseDB)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()
                SQL.Append("SELECT COD_DECISAO FROM DECISOES P ")

                If nMaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, SQL, DBCmd, addAnd)

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                rstDataReader = DBCmd.ExecuteReader()

                Do While rstDataReader.Read()
                    ' Each value is stored boxed. ToArray(GetType(Integer)) needs every element to
                    ' be an Integer, and it runs outside the try block, so a cast failure there
                    ' would not be wrapped.
                    arrDados.Add(rstDataReader.Item(0))
                Loop

                rstDataReader.Close()
                rstDataReader = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(rstDataReader)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return DirectCast(arrDados.ToArray(GetType(Integer)), Integer())
    End Function

    ''' <summary>
    ''' Returns the COD_LIGACAO values of the matching rows and always excludes rows where that
    ''' column is null.
    ''' </summary>
    Public Shared Function CarregaArrayCodLigacao(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim rstDataReader As SqlDataReader = Nothing
        Dim addAnd As Boolean = False
        Dim arrDados As New ArrayList

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(UseDB)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()
                SQL.Append("SELECT COD_LIGACAO FROM DECISOES P ")

                If nMaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, SQL, DBCmd, addAnd)

                ' addAnd decides how the extra condition is joined. AND is used when a WHERE
                ' clause was already written for Filtro, and a new WHERE otherwise.
                If addAnd Then
                    SQL.Append(" AND ")
                Else
                    SQL.Append(" WHERE ")
                End If

                SQL.Append(" P.COD_LIGACAO IS NOT NULL ")

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                rstDataReader = DBCmd.ExecuteReader()

                Do While rstDataReader.Read()
                    arrDados.Add(rstDataReader.Item(0))
                Loop

                rstDataReader.Close()
                rstDataReader = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(rstDataReader)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return DirectCast(arrDados.ToArray(GetType(Integer)), Integer())
    End Function

    ''' <summary>
    ''' Returns the matching rows as a DataTable with an explicit column list. ISNULL turns null
    ''' times and a null COD_LIGACAO into 0, so callers cannot tell a null from a real zero.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim addAnd As Boolean = False
        Dim ret As New DataTable

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(UseDB)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()
                SQL.Append("SELECT	")

                If nMaxReg > 0 Then
                    ' TOP is inserted directly after SELECT here instead of through Replace. With
                    ' nMaxReg = 10 the text reads SELECT TOP 10 P.COD_DECISAO, and so on.
                    SQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If

                SQL.Append("P.COD_DECISAO, ")
                SQL.Append("P.TIPO_DECISAO, ")
                SQL.Append("P.COD_EQUIPE, ")
                SQL.Append("ISNULL(P.TEMPO_DECISAO,0) AS TEMPO_DECISAO, ")
                SQL.Append("ISNULL(P.TEMPO_ACIONAMENTO,0) AS TEMPO_ACIONAMENTO, ")
                SQL.Append("ISNULL(P.TEMPO_PARTIDA,0) AS TEMPO_PARTIDA, ")
                SQL.Append("ISNULL(P.TEMPO_DESLOCAMENTO,0) AS TEMPO_DESLOCAMENTO, ")
                SQL.Append("ISNULL(P.TEMPO_ATENDIMENTO_LOCAL,0) AS TEMPO_ATENDIMENTO_LOCAL, ")
                SQL.Append("ISNULL(P.TEMPO_RESPOSTA,0) AS TEMPO_RESPOSTA, ")
                SQL.Append("ISNULL(P.COD_LIGACAO,0) AS COD_LIGACAO, ")
                SQL.Append("P.DECISAO, ")
                SQL.Append("P.DATAHORA, ")
                SQL.Append("P.DATAHORA_INICIO, ")
                SQL.Append("P.COD_PACIENTE ")
                SQL.Append("FROM	DECISOES P ")
                MontaFiltros(Filtro, SQL, DBCmd, addAnd)

                ' OrderByDesc set to True lists the newest keys first. Nothing or False sorts by
                ' DATAHORA ascending. ORDER BY has no leading space, so the text before it must
                ' end in one, as the FROM clause does.
                If Filtro.OrderByDesc.HasValue AndAlso Filtro.OrderByDesc.Value Then
                    SQL.Append("ORDER BY P.COD_DECISAO DESC ")
                Else
                    SQL.Append("ORDER BY P.DATAHORA ")
                End If

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                'Define dataTable de retorno e preenche com dados do DBCmd
                ret = New System.Data.DataTable
                Dim da As New System.Data.SqlClient.SqlDataAdapter(DBCmd)
                ' Fill reads every row into ret. The adapter is disposed here, and the command is
                ' disposed by the Using block.
                da.Fill(ret)
                da.Dispose()
            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the same columns as CarregaArray, from SqlSelect, but as a DataTable with the newest
    ''' DATAHORA first.
    ''' </summary>
    Public Shared Function CarregaDTViewer(ByVal Filtro As FiltroDecisao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim addAnd As Boolean = False
        Dim ret As New DataTable

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(UseDB)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()
                SQL.Append(SqlSelect())

                If nMaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                SQL.Append(" P ")
                MontaFiltros(Filtro, SQL, DBCmd, addAnd)
                SQL.Append("ORDER BY P.DATAHORA DESC")

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                'Define dataTable de retorno e preenche com dados do DBCmd
                ret = New System.Data.DataTable
                Dim da As New System.Data.SqlClient.SqlDataAdapter(DBCmd)
                da.Fill(ret)
                da.Dispose()
            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Builds an indicator table from the DataWarehouse database whatever the caller's setup. Only
    ''' Status = 1 builds a query, and Filtro is not applied to it.
    ''' </summary>
    Public Shared Function CarregaDTIndicador3(ByVal Status As Integer, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim ret As New DataTable

        Dim ParanterosLimite As New BOParametro
        Dim nMuitoBaixo As Integer = 0
        Dim nMuitoAlta As Integer = 0

        Dim base As eDatabases = eDatabases.DataWarehouse

        If Trans Is Nothing Then
            Try
                DBConn = DBControl.GetDBConnection(base)
            Catch dbException As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISAOSingular")), dbException)
            End Try
        Else
            DBConn = Trans.Connection
        End If

        Try
            ' Any failure here is swallowed: a missing parameter, fewer than two parts, or a
            ' non-numeric part. The two bounds then stay 0, and the range condition below is left
            ' out.
            If ParanterosLimite.CarregaAK1(eParametros.IndicadoresIntervaloTempoResposta, Nothing, Nothing) Then
                If ParanterosLimite.ValorString <> String.Empty Then
                    'O parâmetro IndicadoresIntervaloTempoResposta possui o seguinte formato
                    'Exemplo: 30;8
                    'Onde 30 = Muito baixo
                    '8 = Muito alto

                    Dim Parametros() As String = ParanterosLimite.ValorString.Split(CChar(";"))

                    nMuitoBaixo = CInt(Parametros(0).ToString())
                    nMuitoAlta = CInt(Parametros(1).ToString())

                End If
            End If

        Catch ex2 As Exception

        End Try

        Try
            Using DBCmd As SqlCommand = New SqlCommand()
                SQL = New StringBuilder()

                Select Case Status
                    Case 1
                        SQL.Append(" SELECT TE.NOME AS TIPO,  ")
                        ' Gives each team type its average TEMPO_RESPOSTA, divided by 60 and
                        ' rounded to a whole number. For example, a sum of 7200 over 4 rows gives
                        ' 1800, then 30.
                        SQL.Append(" ROUND( (SUM(D.TEMPO_RESPOSTA) / COUNT(*) / 60), 0) AS EQUIPES ")
                        SQL.Append(" FROM DECISOES D ")
                        SQL.Append(" INNER JOIN EQUIPES EQ ON EQ.COD_EQUIPE = D.COD_EQUIPE ")
                        SQL.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE  ")
                        SQL.Append(" WHERE(D.TEMPO_RESPOSTA Is Not NULL) ")
                        ' Style 103 formats dates as dd/mm/yyyy, and SUBSTRING from position 4
                        ' with length 7 keeps mm/yyyy. Only rows in the same month and year as the
                        ' server clock are counted.
                        SQL.Append(" AND SUBSTRING (CONVERT (VARCHAR (10), D.DATAHORA, 103), 4, 7) = SUBSTRING (CONVERT (VARCHAR (10),  GETDATE(), 103), 4, 7) ")
                        ' The range applies only when both bounds are positive, and both limits
                        ' are exclusive.
                        If nMuitoBaixo > 0 AndAlso nMuitoAlta > 0 Then
                            SQL.Append(" AND D.TEMPO_RESPOSTA > @MUITO_BAIXO AND D.TEMPO_RESPOSTA < @MUITO_ALTO ")
                            DBCmd.Parameters.AddWithValue("@MUITO_BAIXO", nMuitoBaixo)
                            DBCmd.Parameters.AddWithValue("@MUITO_ALTO", nMuitoAlta)
                        End If

                        SQL.Append(" GROUP BY TE.NOME ")
                End Select

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn
                If Not (Trans Is Nothing) Then
                    DBCmd.Transaction = Trans
                End If

                'Define dataTable de retorno e preenche com dados do DBCmd
                ret = New System.Data.DataTable
                Dim da As New System.Data.SqlClient.SqlDataAdapter(DBCmd)
                da.Fill(ret)
                da.Dispose()
            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISAOSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(DBConn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Carrega os pontos das ocorrências e carrega em um datatable
    ''' </summary>
    ''' <param name="_dataFiltro">Filtro com data</param>
    ''' <param name="_dt">datatable com as coordenadas</param>
    Public Shared Sub CarregaListaPontos(_dataFiltro As FiltroDecisao, ByRef _dt As DataTable, lDays As List(Of DayOfWeek), lTipos As List(Of Integer))
        ' Always reads from DataWarehouse on its own connection and never takes a transaction. The
        ' result goes into _dt, which is passed ByRef.
        Dim DBConn As SqlConnection = Nothing
        Dim SQL As StringBuilder = Nothing
        Dim strBilder As StringBuilder = Nothing

        Try
            DBConn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
        Catch dbException As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), dbException)
        End Try

        Try
            Using DBCmd As SqlCommand = New SqlCommand()

                SQL = New StringBuilder()
                ' TIPO_SOCORRO reports the parent type code when the type has one, and the type's
                ' own code otherwise. Day and type filters below test against both codes.
                SQL.Append("                SELECT INFO_GPS, L.DATAHORA, 'TIPO_SOCORRO' = CASE WHEN T.COD_PAI IS NULL THEN L.COD_TS ELSE T.COD_PAI END FROM LOCAIS  ")
                SQL.Append(" INNER JOIN ( ")
                SQL.Append(" SELECT COD_PACIENTE, F.DATAHORA ,COD_TS, COD_DECISAO, COD_LOCAL FROM DECISOES F ")
                ' The subquery collects the latest DATAHORA of each patient. The IN test then
                ' keeps any decision whose DATAHORA equals one of those values, comparing
                ' timestamps only.
                SQL.Append(" WHERE DATAHORA IN (  ")
                SQL.Append(" SELECT MAX(E.DATAHORA) AS DATA FROM DECISOES E, DECISOES D  ")
                SQL.Append("  WHERE E.COD_DECISAO = D.COD_DECISAO GROUP BY D.COD_PACIENTE ")
                SQL.Append(" ) ")
                SQL.Append(" ) L ON LOCAIS.COD_LOCAL = L.COD_LOCAL  ")
                SQL.Append(" INNER JOIN TIPOS_SOCORRO T ON L.COD_TS = T.COD_TS ")
                SQL.Append(" WHERE INFO_GPS IS NOT NULL AND  ")
                SQL.Append(" GPS_LONG IS NOT NULL AND  ")
                SQL.Append(" L.DATAHORA IS NOT NULL AND  ")
                SQL.Append(" L.COD_TS IS NOT NULL  ")

                'Filtro por período de datas
                SQL.Append(" AND ( L.DATAHORA BETWEEN @DATAHORA_I AND @DATAHORA_F ) ")
                ' Both DatahoraI and DatahoraF must have values. BETWEEN includes both ends.
                DBCmd.Parameters.AddWithValue("@DATAHORA_I", _dataFiltro.DatahoraI.Value)
                DBCmd.Parameters.AddWithValue("@DATAHORA_F", _dataFiltro.DatahoraF.Value)

                If lDays.Count > 0 Then

                    strBilder = New StringBuilder()
                    strBilder.Append(" ( ")

                    For Each Item As DayOfWeek In lDays
                        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so adding 1 gives 1 to
                        ' 7. The Replace below turns 7 into 0, so Saturday becomes 0 and matches
                        ' the modulo on the SQL side.
                        strBilder.Append(CInt(Item) + 1)
                        strBilder.Append(","c)
                    Next

                    ' Drops the trailing comma. The Count check above guarantees at least one
                    ' item, so the builder is never shortened below the opening parenthesis.
                    strBilder.Remove(strBilder.Length - 1, 1)
                    strBilder.Replace("7", "0")
                    strBilder.Append(" ) ")

                    ' Adding @@DATEFIRST and taking modulo 7 gives Sunday = 1 up to Saturday = 0
                    ' whatever the server's first-day setting. For example, Saturday and Sunday in
                    ' lDays become the list ( 1,0 ).
                    SQL.AppendFormat(" AND (DATEPART(dw, L.DATAHORA) + @@DATEFIRST) % 7 in {0} ", strBilder.ToString)

                End If

                If lTipos.Count > 0 Then

                    strBilder = New StringBuilder()
                    strBilder.Append(" ( ")

                    For Each iCod As Integer In lTipos
                        strBilder.Append(iCod)
                        strBilder.Append(","c)
                    Next

                    strBilder.Remove(strBilder.Length - 1, 1)
                    strBilder.Append(" ) ")

                    ' The same list fills both placeholders, so a row matches through its parent
                    ' type or its own type. For example, lTipos of 3 and 5 gives ( 3,5 ) on both
                    ' sides.
                    SQL.AppendFormat(" AND ( T.COD_PAI in {0} OR L.COD_TS IN {0} ) ", strBilder.ToString)

                End If

                DBCmd.CommandText = SQL.ToString()
                DBCmd.Connection = DBConn

                ' A table passed in is reused, and Fill adds these rows to whatever it already
                ' holds. A new table is created only when _dt is Nothing.
                If _dt Is Nothing Then
                    _dt = New DataTable
                End If

                Dim da As New System.Data.SqlClient.SqlDataAdapter(DBCmd)
                da.Fill(_dt)
                da.Dispose()

            End Using
        Catch e As Exception
            ' Unlike the other methods, the error is rethrown without the ApplicationException
            ' wrapper.
            Throw e
        Finally
            ' Closes the connection with DBConn.Close() and not with
            ' DBControl.ReleaseDBConnection. DBConn is never Nothing here, because a connection
            ' failure already threw above.
            DBConn.Close()
        End Try

    End Sub

End Class
