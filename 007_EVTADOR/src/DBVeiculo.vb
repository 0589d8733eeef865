' Reads and writes rows of the VEICULOS table for BOVeiculo objects, and keeps a mirror table in a
' second database and a GPS-id assignment history in step with them. There are three single-row
' loads, by code, plate or GPS id. The list, DataTable and array loads share a filter builder,
' MontaFiltros. Every public method takes an optional Trans. When it is Nothing, the method opens
' its own connection and releases it before returning. When it is given, the method works on
' Trans.Connection and leaves commit and release to the caller. Failures are kept in oEx and
' thrown only after the connection release, so an error does not leave an owned connection open.
Imports System.Text
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' All members used here are Shared, so callers use the class without creating an instance. The
''' column list in SqlSelect, the reader mapping in CarregaDR and the parameter names in
''' ParametrosSqlCommand must stay in agreement.
''' </summary>
Public Class DBVeiculo

#Region "Métodos Públicos Class DBVeiculo"


#Region "Property .BOVeiculo"

    Friend BOVeiculo As Object

#End Region


#Region "Carrega"
    ''' <summary>
    ''' Carrega um objeto BOVeiculo com registro da tabela VEICULOS.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado.</param>
    ''' <param name="CodVeiculo">Repassar int para o parametro CodVeiculo.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <returns>True se o objeto foi carregado. False caso contrário.</returns>
    ''' <remarks></remarks>
    Public Shared Function Carrega(ByRef obj As BOVeiculo, ByVal CodVeiculo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' With no transaction this call owns the connection: it opens one for obj.CurrentDB and
        ' releases it at the end. With a transaction it borrows Trans.Connection and never
        ' releases it. Trans is declared As Object, so Trans.Connection is resolved late, at run
        ' time.
        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown straight away because there is nothing to release
                ' yet.
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            ' SqlSelect ends in "FROM VEICULOS P " with a trailing space, so the WHERE clause can
            ' be appended directly after it.
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_VEICULO = @COD_VEICULO ")

            Using oCmd As New SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_VEICULO", CodVeiculo)
                ' A command on a connection with a pending local transaction has to be given that
                ' transaction, or SqlClient refuses to execute it.
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                ' Only the first row is read. When no row matches, bRet stays False and obj keeps
                ' whatever values it already had.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The error is stored instead of thrown so that the connection release below still
            ' runs. It is thrown once that release is done.
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabVEICULOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return bRet
    End Function

#End Region

#Region "CarregaAK1"
    ''' <summary>
    ''' Carrega um objeto BOVeiculo com registro da tabela VEICULOS.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado.</param>
    ''' <param name="Placa">Repassar valor string para o parametro Placa.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <returns>True se o objeto foi carregado. False caso contrário.</returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaAK1(ByRef obj As BOVeiculo, ByVal Placa As String, Optional ByVal Trans As Object = Nothing)
        ' Follows the same flow as Carrega but is keyed by PLACA. The function has no As clause,
        ' so callers receive bRet typed as Object.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' The plate is matched with "=", so the value must equal the stored plate.
                ' MontaFiltros, by contrast, matches PLACA with LIKE.
                sb.Append("WHERE  PLACA = @PLACA ")
                oCmd.Parameters.AddWithValue("@PLACA", Placa)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reader is cleared once it is closed, so the catch block passes Nothing to
                ' FechaDataReader for an error raised after this point.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabVEICULOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return bRet
    End Function

#End Region


#Region "CarregaAK2"
    ''' <summary>
    ''' Carrega um objeto BOVeiculo com registro da tabela VEICULOS.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado.</param>
    ''' <param name="GPSId">Repassar valor string para o parametro GPSId.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <returns>True se o objeto foi carregado. False caso contrário.</returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaAK2(ByRef obj As BOVeiculo, ByVal GPSId As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Same flow as CarregaAK1, keyed by GPS_ID with an equality match.
                sb.Append("WHERE  GPS_ID = @GPS_ID ")
                oCmd.Parameters.AddWithValue("@GPS_ID", GPSId)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabVEICULOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return bRet
    End Function

#End Region


#Region "CarregaListaExcecao"
    ''' <summary>
    ''' Carrega uma coleção (oList) de objetos BOVeiculo com registros da tabela VEICULOS que atendam aos critérios do objeto Filtro.
    ''' </summary>
    ''' <param name="Filtro">Objeto com as propriedades a serem utilizadas como filtros.</param>
    ''' <param name="oExceptionList"></param>
    ''' <param name="oList">Coleção a ser carregada.</param>
    ''' <param name="nMaxReg">Parametro para indicar o máximo de registros a serem retornados na consulta.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroVeiculo, ByVal oExceptionList As Object,
                    Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Fills a list control with one item per vehicle, with text "PLATE - TEAM" and value
        ' COD_VEICULO. Vehicles whose code appears in oExceptionList are left out. Both oList and
        ' oExceptionList are late-bound and must expose an Items collection.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim sDesc As String

        If Trans Is Nothing Then
            Try
                ' Always reads the Producao database; there is no BOVeiculo here to supply
                ' CurrentDB.
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" + vbTab)
                ' TOP is added only for a positive nMaxReg. For example, 50 yields "SELECT<tab>TOP
                ' 50 P.COD_VEICULO, P.PLACA, E.NOME".
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append("P.COD_VEICULO, P.PLACA, E.NOME ")
                sb.Append("FROM" + vbTab + "VEICULOS AS P ")
                ' The LEFT JOIN keeps vehicles that have no team. A vehicle referenced by two
                ' EQUIPES rows comes back twice, once per team.
                sb.Append(" LEFT OUTER JOIN EQUIPES E   ON E.COD_VEICULO = P.COD_VEICULO ")
                ' bWhere starts False, so the first filter condition opens the WHERE clause. The
                ' exclusion block below reads bWhere to choose between WHERE and AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' A Nothing or empty exception list adds no exclusion at all.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Each excluded item becomes its own parameter. Three items give
                    ' "P.COD_VEICULO NOT IN ( @COD_EXCECAO0,@COD_EXCECAO1,@COD_EXCECAO2 )", with
                    ' values taken from item.Value.
                    sb.Append(" P.COD_VEICULO NOT IN ( ")
                    Dim itens As New StringBuilder
                    Dim nItem As Integer = 0

                    For Each item As SyleNia.ListItem In oExceptionList.Items
                        If itens.Length > 0 Then
                            itens.Append(",")
                        End If
                        itens.AppendFormat("@COD_EXCECAO{0}", nItem)
                        oCmd.Parameters.AddWithValue(String.Format("@COD_EXCECAO{0}", nItem), item.Value)
                        nItem += 1
                    Next
                    sb.Append(itens.ToString)
                    sb.Append(" ) ")
                End If
                ' ORDER BY uses the position of the column, so the second selected column,
                ' P.PLACA, sets the order. Inserting a column before PLACA would change the sort.
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has executed. If the query fails, the
                ' previous items stay in place.
                oList.Items.Clear()
                While oDR.Read
                    ' Column 2 is E.NOME, which is NULL when there is no joined team. Plate
                    ' "ABC1234" with team "Norte" gives "ABC1234 - Norte". With no team, the text
                    ' from the WSemEquipe key is used in place of the team name.
                    If oDR.Item(2) IsNot DBNull.Value Then
                        sDesc = String.Format("{0} - {1}", oDR.Item(1), oDR.Item(2))
                    Else
                        sDesc = String.Format("{0} - {1}", oDR.Item(1), ML.Valor("WSemEquipe"))
                    End If
                    oList.Items.Add(New SyleNia.ListItem(sDesc, CStr(oDR.Item(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabVEICULOSPlural")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
    End Sub

#End Region


#Region "CarregaDT"
    ''' <summary>
    ''' Retorna um DataTable com registros da tabela VEICULOS que atendam aos critérios do objeto Filtro.
    ''' </summary>
    ''' <param name="Filtro">Objeto com as propriedades a serem utilizadas como filtros.</param>
    ''' <param name="nMaxReg">Parametro para indicar o máximo de registros a serem retornados na consulta.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <remarks></remarks>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        ' Returns the VEICULOS columns of SqlSelect as a DataTable, filtered by MontaFiltros and
        ' ordered by plate.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' Replace must run before MontaFiltros. The AtreladoEquipe filter appends a
                ' subquery that also contains "SELECT", and that subquery would otherwise get a
                ' TOP too. A limit of 10 gives "SELECT TOP 10 <tab>P.ANO ...".
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                sb.Append(" ORDER BY P.PLACA ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDT = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                ' The adapter fills oDT from the command. An error here leaves the method through
                ' the catch, and the empty table from the declaration is never returned.
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using

        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return oDT
    End Function


    ''' <summary>
    ''' Merges data from two databases. Vehicles and their team names come from Producao. The latest
    ''' reading per GPS id comes from the GPS database. The reading time and map URL are then copied
    ''' onto the matching vehicle rows.
    ''' </summary>
    Public Shared Function CarregaDTVeiculosStatusGPS(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDT As New DataTable
        Dim oDTGPS As New DataTable
        ' bWhere starts True because the query already has its own WHERE clause, so every filter
        ' MontaFiltros adds is joined with AND.
        Dim bWhere As Boolean = True

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("select ")
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sb.Append("	P.placa ")
                sb.Append("	, P.gps_id	")
                ' Equipe becomes an empty string when there is no team. UltimaLeituraGPS is a
                ' typed null datetime, and URLDireta and Avaliacao are empty strings. These
                ' placeholder columns give the DataTable columns to write into during the merge
                ' below, and the datetime cast lets that column accept the GPS timestamp.
                sb.Append("	, isnull(e.NOME,'') as ""Equipe"" ")
                sb.Append(", cast(null as datetime) as ""UltimaLeituraGPS"" ")
                sb.Append(" , '' URLDireta ")
                sb.Append(" , '' Avaliacao ")
                sb.Append("	from veiculos P ")
                ' Team rows with SITUACAO 3 are left out of the join, so a vehicle whose only team
                ' has that status shows an empty Equipe.
                sb.Append("	left outer join equipes e on e.cod_veiculo = P.cod_veiculo and e.SITUACAO <> 3 ")
                ' IN never matches a NULL, so this condition drops vehicles without a GPS_ID and
                ' keeps all others.
                sb.Append(" where P.gps_id in (select gps_id from VEICULOS ) ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                sb.Append(" ORDER BY 1 ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDT = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
            ' When the method owns it, the Producao connection is released before the GPS one is
            ' opened. With a transaction, both queries run on Trans.Connection.
            If Trans Is Nothing Then ReleaseDBConnection(oConn)

            ' Builds a quoted, comma-separated id list and doubles each single quote inside it.
            ' Ids A1 and B'2 give 'A1','B''2'. DataRow lookup by name ignores case when no exact
            ' match exists, so "GPS_ID" finds the gps_id column.
            Dim proximovalor As String = ""
            For Each oRow As DataRow In oDT.Rows
                If String.IsNullOrEmpty(proximovalor) Then
                    proximovalor = String.Format("'{0}'", oRow("GPS_ID").ToString.Replace("'", "''"))
                Else
                    proximovalor = String.Format("{0},'{1}'", proximovalor, oRow("GPS_ID").ToString.Replace("'", "''"))
                End If
            Next

            If Trans Is Nothing Then
                Try
                    oConn = GetDBConnection(eDatabases.GPS)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), ex)
                End Try
            Else
                oConn = Trans.Connection
            End If
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("select   u.gps_id ")
                sb.Append("         , d.GPS_DH as ""UltimaLeituraGPS"" ")
                sb.Append("         , d.GPS_LAT ")
                sb.Append("         , d.GPS_LONG ")
                ' The map URL is assembled in SQL from latitude and longitude, with decimal commas
                ' turned into dots. A latitude of -23,55 becomes -23.55 in the URL.
                sb.Append("         , 'https://maps.google.com/maps?q=' + replace(d.GPS_LAT,',','.')+','+ replace(d.GPS_LONG,',','.')+'&sspn=0.008613,0.016512&t=v&z=17' URLDireta ")
                sb.Append(" from gps_dados d ")
                sb.Append(" inner join gps_ult_leitura u on u.GPS_DADOS_COD = d.cod ")


                ' If the first query returned no rows, no WHERE is added and every latest reading
                ' is loaded. The merge below then has no vehicle rows to update.
                If Not String.IsNullOrEmpty(proximovalor) Then
                    sb.AppendFormat(" where u.gps_id in ({0}) ", proximovalor)
                End If
                sb.Append(" ORDER BY 1 ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDTGPS = New DataTable
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(oDTGPS)
                oDA.Dispose()
            End Using
            ' Each vehicle row is compared with each GPS row on trimmed GPS_ID text, and the first
            ' match wins. Vehicles without a reading keep the null time and empty URL.
            For Each oRow As DataRow In oDT.Rows
                For Each oGPS As DataRow In oDTGPS.Rows
                    If oRow("GPS_ID").ToString.Trim = oGPS("GPS_ID").ToString.Trim Then
                        oRow("UltimaLeituraGPS") = oGPS("UltimaLeituraGPS")
                        oRow("URLDireta") = oGPS("URLDireta")
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), ex)
        End Try

        ' After a successful run this releases the GPS connection. If the first query failed, it
        ' releases the Producao connection that is still held.
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return oDT
    End Function

#End Region


#Region "CarregaArray"
    ''' <summary>
    ''' Carrega um array de objetos BOVeiculo com registros da tabela VEICULOS que atendam aos critérios do objeto Filtro.
    ''' </summary>
    ''' <param name="Filtro">Objeto com as propriedades a serem utilizadas como filtros.</param>
    ''' <param name="nMaxReg">Parametro para indicar o máximo de registros a serem retornados na consulta.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <remarks></remarks>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOVeiculo()
        ' Builds a typed BOVeiculo array from the filtered query. Each row is mapped by CarregaDR
        ' into a new object.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' The rows are gathered in an ArrayList and converted at the end. A query that matches
        ' nothing returns a zero-length array, not Nothing.
        Dim oAL As New ArrayList
        Dim oObj As BOVeiculo

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Veículo: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' No space follows TOP n here. The tab after SELECT in SqlSelect keeps the text
                ' valid: "SELECT TOP 10<tab>P.ANO".
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                ' No ORDER BY is appended, so the order of the array is whatever SQL Server
                ' returns.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                While oDR.Read
                    oObj = New BOVeiculo
                    CarregaDR(oDR, oObj)
                    oAL.Add(oObj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do array de veículos. ", ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
        Return CType(oAL.ToArray(GetType(BOVeiculo)), BOVeiculo())
    End Function

#End Region


#Region "Salva"
    ''' <summary>
    ''' Salva um objeto BOVeiculo na tabela VEICULOS.
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <remarks></remarks>
    Public Shared Sub Salva(ByRef obj As BOVeiculo, Optional ByVal Trans As Object = Nothing)
        ' Inserts when _CodVeiculo is Nothing and updates otherwise. Unless the database name
        ' contains "DW", the same data is then written to the mirror VEICULOS table. The GPS-id
        ' history is recorded last. All of this runs in one transaction, which is committed here
        ' only when this call created it.
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bIsInsert As Boolean
        ' True means the caller supplied Trans and owns it. Commit, rollback and connection
        ' release happen only when it is False.
        Dim bIsManagedTrans As Boolean
        ' This object carries only the code and GPS id into GPSIDVeiculoSalva.
        Dim oBOGPSVeiculo As New BOVeiculo

        If Trans Is Nothing Then
            bIsManagedTrans = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            bIsManagedTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bIsManagedTrans Then
                ' The method's own transaction groups the main write, the mirror write and the GPS
                ' history, so that they commit or roll back together.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                ' With XACT_ABORT ON, SQL Server rolls back the whole transaction on any runtime
                ' error. This matters when the mirror write goes through the linked server.
                If UtilizarLinkServer AndAlso Not oConn.Database.ToUpper.Contains("DW") Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sb = New StringBuilder
                With oCmd
                    oBOGPSVeiculo._GPSId = obj._GPSId
                    ' A missing code means a new row. The key is generated by the table's identity
                    ' and read back after the insert.
                    If obj._CodVeiculo Is Nothing Then
                        bIsInsert = True
                        sb.Append("INSERT INTO VEICULOS( ")
                        sb.Append("	ANO ")
                        sb.Append("	,COD_CENTRAL ")
                        sb.Append("	,COD_CIDADE ")
                        sb.Append("	,COD_TIPO_VEICULO ")
                        sb.Append("	,MARCA ")
                        sb.Append("	,MODELO ")
                        sb.Append("	,PLACA ")
                        sb.Append("	,TIPO ")
                        sb.Append("	,GPS_ID ")
                        sb.Append("	,GPS_IP ")
                        sb.Append("	,ATIVO ")
                        sb.Append("	,ODOMETRO ")
                        sb.Append("	,LIMITE_ODOMETRO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ANO ")
                        sb.Append("	,@COD_CENTRAL ")
                        sb.Append("	,@COD_CIDADE ")
                        sb.Append("	,@COD_TIPO_VEICULO ")
                        sb.Append("	,@MARCA ")
                        sb.Append("	,@MODELO ")
                        sb.Append("	,@PLACA ")
                        sb.Append("	,@TIPO ")
                        sb.Append("	,@GPS_ID ")
                        sb.Append("	,@GPS_IP ")
                        sb.Append("	,@ATIVO ")
                        sb.Append("	,@ODOMETRO ")
                        sb.Append("	,@LIMITE_ODOMETRO ")
                        sb.Append(") ")

                        ' SaveAs with a set code inserts with an explicit COD_VEICULO, spliced in
                        ' after COD_CENTRAL in both the column list and the value list. The Replace
                        ' search strings must match the appended text exactly. With bIsInsert
                        ' False, no identity is read and the history step takes the UPDATE path.
                        ' This branch holds no code, so a SaveAs here stays a plain insert.
                        If obj.SaveAs AndAlso obj._CodVeiculo IsNot Nothing Then                 'Caso de um INSERT via SaveAs
                            bIsInsert = False                   'muda a flag para false
                            sb.Replace(",COD_CENTRAL", ",COD_CENTRAL ,COD_VEICULO ")        'acrescenta o código no script
                            sb.Replace(",@COD_CENTRAL", ",@COD_CENTRAL ,@COD_VEICULO ")     'acrescenta o código no script

                        End If

                    Else
                        ' For an update the code is already known, so it is passed on for the GPS
                        ' history.
                        oBOGPSVeiculo._CodVeiculo = obj._CodVeiculo.Value
                        sb.Append("UPDATE VEICULOS SET ")
                        sb.Append("	ANO = @ANO ")
                        sb.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        sb.Append("	,COD_CIDADE = @COD_CIDADE ")
                        sb.Append("	,COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
                        sb.Append("	,MARCA = @MARCA ")
                        sb.Append("	,MODELO = @MODELO ")
                        sb.Append("	,PLACA = @PLACA ")
                        sb.Append("	,TIPO = @TIPO ")
                        sb.Append("	,GPS_ID = @GPS_ID ")
                        sb.Append("	,GPS_IP = @GPS_IP ")
                        sb.Append("	,ATIVO = @ATIVO ")
                        sb.Append("	,ODOMETRO = @ODOMETRO ")
                        sb.Append("	,LIMITE_ODOMETRO = @LIMITE_ODOMETRO ")
                        sb.Append("WHERE	COD_VEICULO = @COD_VEICULO ")

                        ' Optimistic concurrency. The update matches only if TSTAMP, cast to INT,
                        ' still equals the value loaded by CarregaDR. Loaded 1500 against a
                        ' current 1502 updates zero rows, and the zero-row check below reports the
                        ' record as changed.
                        If Not obj.SaveAs Then
                            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If
                    End If
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString
                    ' Zero rows means either a stale TSTAMP or a deleted row. GoTo leaves the
                    ' Using and the Try, so the Finally block still releases an owned connection
                    ' before the error is thrown at SingleExit. A caller-owned transaction is not
                    ' rolled back here.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabVEICULOSSingular")))
                        If Not bIsManagedTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo SingleExit
                    End If
                End With

                ' The mirror write is skipped when the connected database name contains "DW". The
                ' mirror table sits in the database named by UserDW, reached through the
                ' SAPH_Historico linked server when UtilizarLinkServer is set.
                If Not oConn.Database.ToUpper.Contains("DW") Then
                    Dim tabela As String
                    If UtilizarLinkServer Then
                        tabela = String.Format("SAPH_Historico.{0}.dbo.VEICULOS", UserDW)
                    Else
                        tabela = String.Format("{0}.dbo.VEICULOS", UserDW)
                    End If

                    sb = New StringBuilder

                    If bIsInsert Then
                        oCmd.Parameters.Clear()

                        ' @@IDENTITY reports the last identity generated on this connection, so it
                        ' must be read right after the VEICULOS insert and before the mirror
                        ' insert.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodVeiculo = CInt(oCmd.ExecuteScalar)
                        oBOGPSVeiculo._CodVeiculo = obj._CodVeiculo.Value
                        ' The mirror insert lists COD_VEICULO explicitly, so the mirror row
                        ' carries the same code as the main row.
                        sb.Append(String.Format("INSERT INTO {0}(ANO, COD_CENTRAL, COD_CIDADE, COD_TIPO_VEICULO, COD_VEICULO, MARCA, MODELO, PLACA, TIPO, GPS_ID, GPS_IP, ATIVO, ODOMETRO, LIMITE_ODOMETRO ", tabela))
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ANO ")
                        sb.Append("	,@COD_CENTRAL ")
                        sb.Append("	,@COD_CIDADE ")
                        sb.Append("	,@COD_TIPO_VEICULO ")
                        sb.Append("	,@COD_VEICULO ")
                        sb.Append("	,@MARCA ")
                        sb.Append("	,@MODELO ")
                        sb.Append("	,@PLACA ")
                        sb.Append("	,@TIPO ")
                        sb.Append("	,@GPS_ID ")
                        sb.Append("	,@GPS_IP ")
                        sb.Append("	,@ATIVO ")
                        sb.Append("	,@ODOMETRO ")
                        sb.Append("	,@LIMITE_ODOMETRO ")
                        sb.Append(") ")
                    Else
                        oCmd.Parameters.Clear()
                        sb.Append(String.Format("UPDATE {0} SET ", tabela))
                        sb.Append("	ANO = @ANO ")
                        sb.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        sb.Append("	,COD_CIDADE = @COD_CIDADE ")
                        sb.Append("	,COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
                        sb.Append("	,MARCA = @MARCA ")
                        sb.Append("	,MODELO = @MODELO ")
                        sb.Append("	,PLACA = @PLACA ")
                        sb.Append("	,TIPO = @TIPO ")
                        sb.Append("	,GPS_ID = @GPS_ID ")
                        sb.Append("	,GPS_IP = @GPS_IP ")
                        sb.Append("	,ATIVO = @ATIVO ")
                        sb.Append("	,ODOMETRO = @ODOMETRO ")
                        sb.Append("	,LIMITE_ODOMETRO = @LIMITE_ODOMETRO ")
                        sb.Append("WHERE	COD_VEICULO = @COD_VEICULO ")
                    End If
                    ' The code is now set, so this call also adds @COD_VEICULO, which the mirror
                    ' INSERT and UPDATE both use.
                    ParametrosSqlCommand(oCmd, obj)

                    oCmd.CommandText = sb.ToString
                    ' A mirror update that finds no row for this code fails the whole save and
                    ' rolls back an owned transaction.
                    If oCmd.ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabBASESSingular")))
                        If Not bIsManagedTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo SingleExit
                    End If
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value. A SaveAs copy keeps its source's stamp.
                    If Not obj.SaveAs Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM VEICULOS WHERE COD_VEICULO = @COD_VEICULO"
                        oCmd.Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo.Value)
                        ' The read-back runs inside the same transaction, so it sees the value
                        ' just written.
                        obj._Tstamp = CInt(oCmd.ExecuteScalar)
                    End If
                End If

            End Using

            ' Runs after the main write, so a new vehicle already has its code. It shares Trans,
            ' so a failure here rolls back the vehicle write when this call owns the transaction.
            ' It runs for DW databases as well.
            GPSIDVeiculoSalva(oBOGPSVeiculo, Trans)

            If Not bIsManagedTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' On success oEx is Nothing, so SingleExit throws nothing.
            GoTo SingleExit
        Catch ex As SqlException
            ' A duplicate-key error that names VEICULOS_AK1 is reported as a repeated plate. Any
            ' other duplicate key is reported as a repeated GPS id.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If ex.Message.Contains("VEICULOS_AK1") Then
                    oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabVEICULOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmVeiculosColPLACA"))), ex)
                Else
                    oEx = New ApplicationException(String.Format("A operação foi cancelada porque não podemos ter dois veiculos com o mesmo {0}", ML.Valor("frmVeiculosColGPS")), ex)
                End If
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabVEICULOSSingular")), ex)
            End If

            If Not bIsManagedTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the server has already ended the
                ' transaction, for example after an XACT_ABORT rollback. In that case Rollback is
                ' skipped and the transaction is only disposed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabVEICULOSSingular")), ex)
            If Not bIsManagedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bIsInsert AndAlso oEx IsNot Nothing Then obj._CodVeiculo = Nothing : obj._Tstamp = Nothing
            ' Only a connection this call opened is released. A caller's connection stays open for
            ' the caller's transaction.
            If Not bIsManagedTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

' Reached from the two zero-row paths and from success. Only the zero-row paths carry an
' exception.
SingleExit:
        If Not oEx Is Nothing Then Throw oEx
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Remove um objeto BOVeiculo da tabela VEICULOS.
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido.</param>
    ''' <param name="Trans">Transação a ser utilizada (opcional).</param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByRef obj As BOVeiculo, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bIsManagedTrans As Boolean

        ' Uses the same ownership rule as Salva: with no Trans, this call opens the connection,
        ' runs its own transaction and releases both.
        If Trans Is Nothing Then
            bIsManagedTrans = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabVEICULOSSingular")), ex)
            End Try
        Else
            bIsManagedTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bIsManagedTrans Then
                Trans = oConn.BeginTransaction
            End If
            Dim oSAPHGPSIDVeiculo As New BOGPSIDVeiculo
            ' A Nothing code makes .Value throw. The error lands in the general catch and is
            ' reported as a removal error. Of the GPS-id assignments loaded for the vehicle, only
            ' the first is closed with the current time.
            Dim oLista() As BOGPSIDVeiculo = BOGPSIDVeiculo.CarregaArray(New FiltroGPSIDVeiculo With {.CodVeiculo = obj._CodVeiculo.Value}, Int32.MaxValue, Trans)
            If oLista.Length > 0 Then
                Dim oVecGPS As BOGPSIDVeiculo = oLista(0)
                oVecGPS.DataFim = Now
                oVecGPS.Salva(Trans)
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    ' Unlike Salva, XACT_ABORT here depends only on UtilizarLinkServer, with no
                    ' check on the database name.
                    If UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If


                    sb = New StringBuilder
                    ' The main row is deleted first. A foreign-key dependency surfaces as
                    ' SQL_POSSUI_DEPENDENCIAS and gets its own message.
                    sb.Append("DELETE FROM VEICULOS ")
                    sb.Append("WHERE	COD_VEICULO = @COD_VEICULO ")

                    .Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo.Value)

                    .CommandText = sb.ToString
                    ' The row count is not checked, so removing a code that no longer exists
                    ' raises no error.
                    .ExecuteNonQuery()
                    sb = New StringBuilder
                    If UtilizarLinkServer Then
                        ' The mirror delete writes the Integer code into the SQL text. It uses the
                        ' same linked-server or direct table name as Salva.
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_VEICULO = {0} ", obj._CodVeiculo.Value, String.Format("SAPH_Historico.{0}.dbo.VEICULOS", UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_VEICULO = {0} ", obj._CodVeiculo.Value, String.Format("{0}.dbo.VEICULOS", UserDW)))
                    End If


                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bIsManagedTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabVEICULOSSingular")), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabVEICULOSSingular")), ex)
            End If
            If Not bIsManagedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabVEICULOSSingular")), ex)
            If Not bIsManagedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Release happens after the catch blocks, so an owned connection is freed before the
        ' stored error is thrown.
        If Not bIsManagedTrans Then DBControl.ReleaseDBConnection(oConn)
        If Not oEx Is Nothing Then Throw oEx
    End Sub

#End Region

#End Region

#Region "Métodos Privados Class DBVeiculo"

#Region "MontaFiltros"
    ''' <summary>
    ''' Appends one condition per filter property that is set, opening with WHERE when bWhere is
    ''' False and joining with AND otherwise. bWhere is updated for the caller. A Nothing Filtro
    ''' appends nothing. Every condition names alias P, so the calling query must alias VEICULOS as
    ''' P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroVeiculo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Not Filtro.Ano Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ANO = @Ano ")
                oCmd.Parameters.AddWithValue("@Ano", Filtro.Ano.Value)
            End If

            If Not Filtro.AnoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ANO >= @AnoI ")
                oCmd.Parameters.AddWithValue("@AnoI", Filtro.AnoI.Value)
            End If

            If Not Filtro.AnoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ANO <= @AnoF ")
                oCmd.Parameters.AddWithValue("@AnoF", Filtro.AnoF.Value)
            End If

            If Not Filtro.CodCentral Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If

            If Not Filtro.CodCentralI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If

            If Not Filtro.CodCentralF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            If Not Filtro.CodCidade Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CIDADE = @CodCidade ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If

            If Not Filtro.CodTipoVeiculo Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TIPO_VEICULO = @CodTipoVeiculo ")
                oCmd.Parameters.AddWithValue("@CodTipoVeiculo", Filtro.CodTipoVeiculo.Value)
            End If

            If Not Filtro.CodVeiculo Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO = @CodVeiculo ")
                oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
            End If

            If Not Filtro.CodVeiculoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO >= @CodVeiculoI ")
                oCmd.Parameters.AddWithValue("@CodVeiculoI", Filtro.CodVeiculoI.Value)
            End If

            If Not Filtro.CodVeiculoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO <= @CodVeiculoF ")
                oCmd.Parameters.AddWithValue("@CodVeiculoF", Filtro.CodVeiculoF.Value)
            End If

            ' VB treats a Nothing string as equal to String.Empty, so both skip the filter. LIKE
            ' receives the value as given, so any wildcard such as % must come from the caller.
            If Filtro.Marca <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MARCA LIKE @Marca ")
                oCmd.Parameters.AddWithValue("@Marca", Filtro.Marca)
            End If

            If Filtro.Modelo <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MODELO LIKE @Modelo ")
                oCmd.Parameters.AddWithValue("@Modelo", Filtro.Modelo)
            End If

            If Filtro.Placa <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PLACA LIKE @Placa ")
                oCmd.Parameters.AddWithValue("@Placa", Filtro.Placa)
            End If

            If Filtro.Tipo <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO LIKE @Tipo ")
                oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo)
            End If

            If Filtro.GPSId <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GPS_ID LIKE @GPS_ID ")
                oCmd.Parameters.AddWithValue("@GPS_ID", Filtro.GPSId)
            End If

            If Filtro.ListaCodTipoVeiculo IsNot Nothing AndAlso Filtro.ListaCodTipoVeiculo.Count > 0 Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The type codes are written into the text, joined by commas: a list of 1 and 4
                ' gives "P.COD_TIPO_VEICULO IN (1,4)". An empty list adds nothing.
                sb.Append(String.Format("	P.COD_TIPO_VEICULO IN ({0}) ", String.Join(",", Filtro.ListaCodTipoVeiculo.Select(Function(x) x.ToString))))
            End If

            If Filtro.GPSIP <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GPS_IP LIKE @GPS_IP ")
                oCmd.Parameters.AddWithValue("@GPS_IP", Filtro.GPSIP)
            End If

            If Not Filtro.Timestamp Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps rows whose TSTAMP, cast to INT, is greater than the given value. The value
                ' is formatted into the SQL text.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            If Not Filtro.AtreladoEquipe Is Nothing Then
                Dim condicao As String = String.Empty
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' True selects vehicles referenced by some team, and False selects those that are
                ' not. The subquery excludes NULL codes because NOT IN against a list containing
                ' NULL matches no rows.
                If Not Filtro.AtreladoEquipe.Value Then
                    condicao = "NOT"
                End If

                sb.AppendFormat(" p.COD_VEICULO {0} IN ( SELECT COD_VEICULO FROM EQUIPES WHERE COD_VEICULO IS NOT NULL) ", condicao)
            End If

            If Not String.IsNullOrEmpty(Filtro.ListaCodVeiculo) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The list is split on commas, and each trimmed piece becomes its own parameter.
                ' "3, 7,9" gives "p.COD_VEICULO IN
                ' (@ListaCodVeiculo0,@ListaCodVeiculo1,@ListaCodVeiculo2)" with string values "3",
                ' "7" and "9". A list without a comma uses the single @ListaCodVeiculo parameter.
                If Filtro.ListaCodVeiculo.Contains(",") Then
                    Dim listaParametros As New List(Of String)
                    For Each sCodVeiculo As String In Filtro.ListaCodVeiculo.Split(","c)
                        Dim sNomeParametro As String = String.Format("@ListaCodVeiculo{0}", listaParametros.Count)
                        listaParametros.Add(sNomeParametro)
                        oCmd.Parameters.AddWithValue(sNomeParametro, sCodVeiculo.Trim)
                    Next
                    sb.AppendFormat(" p.COD_VEICULO IN ({0}) ", String.Join(",", listaParametros))
                Else
                    sb.Append(" p.COD_VEICULO = @ListaCodVeiculo ")
                    oCmd.Parameters.AddWithValue("@ListaCodVeiculo", Filtro.ListaCodVeiculo.Trim)
                End If
            End If

            ' Only True adds a condition. Ativo False adds no condition, so it returns active and
            ' inactive vehicles alike.
            If Not Filtro.Ativo Is Nothing AndAlso Filtro.Ativo.Value = True Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Not Filtro.Odometro Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ODOMETRO = @Odometro ")
                oCmd.Parameters.AddWithValue("@Odometro", Filtro.Odometro.Value)
            End If

            If Not Filtro.OdometroI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ODOMETRO >= @OdometroI ")
                oCmd.Parameters.AddWithValue("@OdometroI", Filtro.OdometroI.Value)
            End If

            If Not Filtro.OdometroF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ODOMETRO <= @OdometroF ")
                oCmd.Parameters.AddWithValue("@OdometroF", Filtro.OdometroF.Value)
            End If

            If Not Filtro.LimiteOdometro Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.LIMITE_ODOMETRO = @LimiteOdometro ")
                oCmd.Parameters.AddWithValue("@LimiteOdometro", Filtro.LimiteOdometro.Value)
            End If

        End If
    End Sub

#End Region


#Region "SqlSelect"
    ''' <summary>
    ''' Shared column list for the Carrega loads, CarregaDT and CarregaArray. The text starts with
    ''' "SELECT" followed by a tab, which the TOP Replace relies on. TSTAMP is returned as INT under
    ''' its own name, which is the form the Salva concurrency check compares against. The space in
    ''' "P. COD_CENTRAL" is valid T-SQL.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	P.ANO ")
        sb.Append("	,P. COD_CENTRAL ")
        sb.Append("	,P.COD_VEICULO ")
        sb.Append("	,P.MARCA ")
        sb.Append("	,P.MODELO ")
        sb.Append("	,P.PLACA ")
        sb.Append("	,P.TIPO ")
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,P.GPS_ID ")
        sb.Append("	,P.GPS_IP ")
        sb.Append("	,P.ATIVO ")
        sb.Append("	,P.ODOMETRO ")
        sb.Append("	,P.LIMITE_ODOMETRO ")
        sb.Append("	,P.COD_CIDADE ")
        sb.Append("	,P.COD_TIPO_VEICULO ")
        sb.Append("FROM	VEICULOS P ")
        Return sb.ToString
    End Function

#End Region


#Region "CarregaDR"
    ''' <summary>
    ''' Copies one reader row into obj by column name. Nullable fields become Nothing on NULL, and
    ''' string fields become String.Empty. DirectCast unboxes without conversion, so each integer
    ''' column must come back as a SQL int and ATIVO as a bit, or the cast throws.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOVeiculo)
        If oDR("ANO") IsNot DBNull.Value Then obj._Ano = DirectCast(oDR("ANO"), Integer) Else obj._Ano = Nothing
        If oDR("COD_CENTRAL") IsNot DBNull.Value Then obj._CodCentral = DirectCast(oDR("COD_CENTRAL"), Integer) Else obj._CodCentral = Nothing
        If oDR("COD_CIDADE") IsNot DBNull.Value Then obj._CodCidade = DirectCast(oDR("COD_CIDADE"), Integer) Else obj._CodCidade = Nothing
        If oDR("COD_TIPO_VEICULO") IsNot DBNull.Value Then obj._CodTipoVeiculo = DirectCast(oDR("COD_TIPO_VEICULO"), Integer) Else obj._CodTipoVeiculo = Nothing
        If oDR("COD_VEICULO") IsNot DBNull.Value Then obj._CodVeiculo = DirectCast(oDR("COD_VEICULO"), Integer) Else obj._CodVeiculo = Nothing
        If oDR("MARCA") IsNot DBNull.Value Then obj._Marca = CStr(oDR("MARCA")) Else obj._Marca = String.Empty
        If oDR("MODELO") IsNot DBNull.Value Then obj._Modelo = CStr(oDR("MODELO")) Else obj._Modelo = String.Empty
        If oDR("PLACA") IsNot DBNull.Value Then obj._Placa = CStr(oDR("PLACA")) Else obj._Placa = String.Empty
        If oDR("TIPO") IsNot DBNull.Value Then obj._Tipo = CStr(oDR("TIPO")) Else obj._Tipo = String.Empty
        If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer) Else obj._Tstamp = Nothing
        If oDR("GPS_ID") IsNot DBNull.Value Then obj._GPSId = CStr(oDR("GPS_ID")) Else obj._GPSId = String.Empty
        If oDR("GPS_IP") IsNot DBNull.Value Then obj._GPSIP = CStr(oDR("GPS_IP")) Else obj._GPSIP = String.Empty
        If oDR("ATIVO") IsNot DBNull.Value Then obj._Ativo = DirectCast(oDR("ATIVO"), Boolean) Else obj._Ativo = Nothing
        If oDR("ODOMETRO") IsNot DBNull.Value Then obj._Odometro = DirectCast(oDR("ODOMETRO"), Integer) Else obj._Odometro = Nothing
        If oDR("LIMITE_ODOMETRO") IsNot DBNull.Value Then obj._LimiteOdometro = DirectCast(oDR("LIMITE_ODOMETRO"), Integer) Else obj._LimiteOdometro = Nothing
    End Sub

#End Region


#Region "ParametrosSqlCommand"
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOVeiculo)
        With oCmd
            If Not obj._CodVeiculo Is Nothing Then .Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo.Value)
            If Not obj._Ano Is Nothing Then .Parameters.AddWithValue("@ANO", obj._Ano.Value) Else .Parameters.Add("@ANO", SqlDbType.Int) : .Parameters("@ANO").Value = DBNull.Value
            If Not obj._CodCentral Is Nothing Then .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value) Else .Parameters.Add("@COD_CENTRAL", SqlDbType.Int) : .Parameters("@COD_CENTRAL").Value = DBNull.Value
            If Not obj._CodCidade Is Nothing Then .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value) Else .Parameters.Add("@COD_CIDADE", SqlDbType.Int) : .Parameters("@COD_CIDADE").Value = DBNull.Value
            If Not obj._CodTipoVeiculo Is Nothing Then .Parameters.AddWithValue("@COD_TIPO_VEICULO", obj._CodTipoVeiculo.Value) Else .Parameters.Add("@COD_TIPO_VEICULO", SqlDbType.Int) : .Parameters("@COD_TIPO_VEICULO").Value = DBNull.Value
            If obj._Marca <> String.Empty Then .Parameters.AddWithValue("@MARCA", obj._Marca) Else .Parameters.Add("@MARCA", SqlDbType.VarChar) : .Parameters("@MARCA").Value = DBNull.Value
            If obj._Modelo <> String.Empty Then .Parameters.AddWithValue("@MODELO", obj._Modelo) Else .Parameters.Add("@MODELO", SqlDbType.VarChar) : .Parameters("@MODELO").Value = DBNull.Value
            If obj._Placa <> String.Empty Then .Parameters.AddWithValue("@PLACA", obj._Placa) Else .Parameters.Add("@PLACA", SqlDbType.VarChar) : .Parameters("@PLACA").Value = DBNull.Value
            If obj._Tipo <> String.Empty Then .Parameters.AddWithValue("@TIPO", obj._Tipo) Else .Parameters.Add("@TIPO", SqlDbType.VarChar) : .Parameters("@TIPO").Value = DBNull.Value
            If obj._GPSId <> String.Empty Then .Parameters.AddWithValue("@GPS_ID", obj._GPSId) Else .Parameters.Add("@GPS_ID", SqlDbType.VarChar) : .Parameters("@GPS_ID").Value = DBNull.Value
            If obj._GPSIP <> String.Empty Then .Parameters.AddWithValue("@GPS_IP", obj._GPSIP) Else .Parameters.Add("@GPS_IP", SqlDbType.VarChar) : .Parameters("@GPS_IP").Value = DBNull.Value
            If Not obj._Ativo Is Nothing Then .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value) Else .Parameters.Add("@ATIVO", SqlDbType.Bit) : .Parameters("@ATIVO").Value = DBNull.Value
            If Not obj._Odometro Is Nothing Then .Parameters.AddWithValue("@ODOMETRO", obj._Odometro.Value) Else .Parameters.Add("@ODOMETRO", SqlDbType.Int) : .Parameters("@ODOMETRO").Value = DBNull.Value
            If Not obj._LimiteOdometro Is Nothing Then .Parameters.AddWithValue("@LIMITE_ODOMETRO", obj._LimiteOdometro.Value) Else .Parameters.Add("@LIMITE_ODOMETRO", SqlDbType.Int) : .Parameters("@LIMITE_ODOMETRO").Value = DBNull.Value
        End With
    End Sub

#End Region

#Region "GPSIDVeiculoSalva"
    ''' <summary>
    ''' Keeps the GPS-id assignment history in step with the vehicle. It loads the assignment
    ''' matching bDataFim for the vehicle. If that assignment's GPS id differs from the saved one,
    ''' it is closed with the current time, and a new assignment is opened when the new id is not
    ''' empty. With no assignment, one is opened for a non-empty id. From "A" to "B" closes A and
    ''' opens B. From "A" to empty only closes A. An unchanged id writes nothing.
    ''' </summary>
    Private Shared Sub GPSIDVeiculoSalva(ByVal obj As BOVeiculo, Optional ByVal Trans As Object = Nothing)
        Dim oFiltroGPSIDVeiculo As New FiltroGPSIDVeiculo

        Try

            oFiltroGPSIDVeiculo.CodVeiculo = obj._CodVeiculo.Value
            oFiltroGPSIDVeiculo.bDataFim = True

            Dim oBOGPSIDVeiculo As New BOGPSIDVeiculo
            Dim oLista() As BOGPSIDVeiculo = BOGPSIDVeiculo.CarregaArray(oFiltroGPSIDVeiculo, Int32.MaxValue, Trans)
            If oLista.Length > 0 Then
                oBOGPSIDVeiculo = oLista(0)

                ' VB string comparison treats Nothing and "" as equal, so an empty id on both
                ' sides counts as unchanged.
                If oBOGPSIDVeiculo.GPSId <> obj._GPSId Then

                    oBOGPSIDVeiculo.DataFim = Now
                    oBOGPSIDVeiculo.Salva(Trans)

                    If String.IsNullOrEmpty(obj._GPSId) = False Then
                        oBOGPSIDVeiculo = New BOGPSIDVeiculo
                        oBOGPSIDVeiculo.CodVeiculo = obj._CodVeiculo.Value
                        oBOGPSIDVeiculo.DataInicio = Now
                        oBOGPSIDVeiculo.GPSId = obj._GPSId
                        oBOGPSIDVeiculo.Salva(Trans)
                    End If

                End If

            ElseIf String.IsNullOrEmpty(obj._GPSId) = False Then
                oBOGPSIDVeiculo = New BOGPSIDVeiculo
                oBOGPSIDVeiculo.CodVeiculo = obj._CodVeiculo.Value
                oBOGPSIDVeiculo.DataInicio = Now
                oBOGPSIDVeiculo.GPSId = obj._GPSId
                oBOGPSIDVeiculo.Salva(Trans)
            End If
        Catch ex As Exception
            ' Errors are wrapped and rethrown, so Salva's catch rolls back an owned transaction,
            ' including the vehicle write.
            Throw New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGPSIDVeiculoSingular")), ex)
        End Try
    End Sub
#End Region


#End Region


End Class
