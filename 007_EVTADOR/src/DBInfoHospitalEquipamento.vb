' Maps rows of the INFO_HOSPITAIS_EQUIPAMENTOS table to BOInfoHospitalEquipamento objects and
' writes them back. Single-object loads (by key, by latest DATA_HORA per equipment, by equipment
' plus time), list loads and array loads all start from the SqlSelect text and fill objects
' through CarregaDR. CarregaDR also captures the TSTAMP value, which Salva later sends back so an
' UPDATE only succeeds if the row is unchanged since it was read. Every method either opens its
' own connection through GetDBConnection and releases it, or runs on the connection of a
' transaction the caller passes in and leaves that connection alone. Failures are wrapped in an
' ApplicationException whose message text comes from ML.Valor.
Imports System.Text
Imports System.Data.SqlClient
Imports EVTADOR.DBControl
Imports TeldeRex


''' <summary>
''' Every method here is Shared and works on a BOInfoHospitalEquipamento that is passed in or
''' created here, so callers never need an instance of this class.
''' </summary>
Public Class DBInfoHospitalEquipamento
    Friend BOInfoHospitalEquipamento As Object

#Region "Baseados nas Chaves Primarias de Acesso Direto"

    '-------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega objeto a partir de seu codigo
    ''' </summary>
    ''' <param name="obj">Objeto BO </param>
    ''' <param name="CodInfoHospEq">COD_INFO_HOSP_EQ a ser consultado </param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a carga sera efetuada.</param>
    ''' <returns>Boolean indicando se o dado foi encontrado...</returns>
    '''-------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOInfoHospitalEquipamento, _
                                   ByVal CodInfoHospEq As Integer, _
                                   Optional ByVal Trans As Object = Nothing) As Boolean
        ' Returns True and fills obj from the row whose COD_INFO_HOSP_EQ matches. When no row
        ' matches, it returns False and obj keeps its previous field values, because CarregaDR
        ' only runs after a successful Read. obj must not be Nothing: its CurrentDB is read when
        ' no transaction is given, and its fields are written when a row is found.
        Dim oCnx As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        '---------------------------------
        ' Obtencao da Conexao com o Banco
        '---------------------------------
        If (Trans Is Nothing) Then
            Try
                oCnx = GetDBConnection(obj.CurrentDB)

            Catch exNewConn As Exception
                ' A connection failure is thrown at once, before any reader or command exists, so
                ' there is nothing to release.
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exNewConn)

            End Try
        Else
            oCnx = Trans.Connection
        End If

        '-------------------------
        ' Obtencao do Objeto
        ' e tratamento de excecoes
        '-------------------------
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_INFO_HOSP_EQ = @COD_INFO_HOSP_EQ ")

            ' The transaction must be set on the command whenever one is given, because SqlClient
            ' rejects a command on a connection that has a pending local transaction unless the
            ' command is enlisted in it.
            Using oCmd As New SqlCommand(sql.ToString, oCnx)
                oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_EQ", CodInfoHospEq)
                If (Not Trans Is Nothing) Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                ' Only the first row is read; COD_INFO_HOSP_EQ is the key, so at most one row is
                ' expected.
                If oDR.Read Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

        Catch exLoadObj As Exception
            ' On failure the reader is closed through the helper, and the error is held rather
            ' than thrown, so the connection release below still runs first.
            FechaDataReader(oDR)
            oApplicationException = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exLoadObj)
        End Try

        '--------------------------------
        ' Liberacao da Conexao com 
        ' o banco de dados
        '--------------------------------
        If (Trans Is Nothing) Then ReleaseDBConnection(oCnx)

        ' The held error is rethrown only after the release step, so the caller sees the wrapped
        ' ApplicationException with the original exception as InnerException.
        If (Not oApplicationException Is Nothing) Then Throw oApplicationException

        '---------------------------------------
        ' Retorno se foi ou nao encontrado o dado
        '---------------------------------------
        Return bFound

    End Function

    '-------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega objeto com o dado mais recente a partir de um equipamento
    ''' </summary>
    ''' <param name="obj">Objeto BO </param>
    ''' <param name="CodEqHosp">COD_EQ_HOSP a ser consultado </param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a carga sera efetuada.</param>
    ''' <returns>Boolean indicando se o dado foi encontrado...</returns>
    '''-------------------------------------------------------------------------
    Public Shared Function CarregaUltimo(ByRef obj As BOInfoHospitalEquipamento, _
                                   ByVal CodEqHosp As Integer, _
                                   Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads the row of equipment CodEqHosp that has the greatest DATA_HORA. If the equipment
        ' has no rows, MAX yields NULL, the equality matches nothing, and the method returns
        ' False. If several rows tie on that latest DATA_HORA, only the first one the reader
        ' returns is loaded.
        Dim oCnx As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        '---------------------------------
        ' Obtencao da Conexao com o Banco
        '---------------------------------
        If (Trans Is Nothing) Then
            Try
                oCnx = GetDBConnection(obj.CurrentDB)

            Catch exNewConn As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exNewConn)

            End Try
        Else
            oCnx = Trans.Connection
        End If

        '-------------------------
        ' Obtencao do Objeto
        ' e tratamento de excecoes
        '-------------------------
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_EQ_HOSP = @COD_EQ_HOSP  ")
            ' The subquery and the outer filter share the single @COD_EQ_HOSP parameter. Example:
            ' equipment 4 with rows at 08:00 and 09:30 gives MAX = 09:30, so only the 09:30 row
            ' passes both conditions.
            sql.Append("AND  DATA_HORA = ( SELECT MAX(DATA_HORA) FROM INFO_HOSPITAIS_EQUIPAMENTOS WHERE COD_EQ_HOSP = @COD_EQ_HOSP ) ")

            Using oCmd As New SqlCommand(sql.ToString, oCnx)
                oCmd.Parameters.AddWithValue("@COD_EQ_HOSP", CodEqHosp)
                If (Not Trans Is Nothing) Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

        Catch exLoadObj As Exception
            FechaDataReader(oDR)
            oApplicationException = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exLoadObj)
        End Try

        '--------------------------------
        ' Liberacao da Conexao com 
        ' o banco de dados
        '--------------------------------
        If (Trans Is Nothing) Then ReleaseDBConnection(oCnx)

        If (Not oApplicationException Is Nothing) Then Throw oApplicationException

        '---------------------------------------
        ' Retorno se foi ou nao encontrado o dado
        '---------------------------------------
        Return bFound

    End Function
#End Region

#Region "Baseados nas Chaves Unicas (ALTERNATE KEYs)"

    '-------------------------------------------------------------------------
    ''' <summary>
    ''' CarregaAK1
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado</param>
    ''' <param name="CodEqHosp">COD_EQ_HOSP a ser considerado na carga</param>
    ''' <param name="Datahora">DATA_HORA a ser considerado na carga</param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a carga sera efetuada.</param>
    ''' <remarks>Carrega um objeto a partir de sua chave unica</remarks>
    '''-------------------------------------------------------------------------
    Public Shared Function CarregaAK1(ByRef obj As BOInfoHospitalEquipamento, _
ByVal CodEqHosp As Nullable(Of Integer), _
ByVal Datahora As Nullable(Of Date), _
                             Optional ByVal Trans As Object = Nothing)
        ' Loads by the alternate key pair COD_EQ_HOSP plus DATA_HORA and returns bFound; with no
        ' As clause, the result comes back as an Object holding a Boolean. Both arguments are
        ' Nullable, but .Value is read on each. A missing value therefore raises
        ' InvalidOperationException inside the Try and reaches the caller as the load
        ' ApplicationException.
        Dim cnx As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        '---------------------------------
        ' Obtencao da Conexao com o Banco
        '---------------------------------
        If (Trans Is Nothing) Then
            Try
                ' This connects to the database that obj.CurrentDB holds.
                cnx = GetDBConnection(obj.CurrentDB)

            Catch exNewConn As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exNewConn)

            End Try
        Else
            cnx = Trans.Connection
        End If

        '-------------------------
        ' Obtencao do Objeto
        ' e tratamento de excecoes
        '-------------------------
        Try
            ' Here parameters are added while the text is built, and the text and connection are
            ' attached afterwards; the order only matters in that both are set before
            ' ExecuteReader.
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  COD_EQ_HOSP = @COD_EQ_HOSP ")
                oCmd.Parameters.AddWithValue("@COD_EQ_HOSP", CodEqHosp.Value)
                sql.Append("AND  DATA_HORA = @DATA_HORA ")
                ' DATA_HORA must equal the stored value exactly, including the time of day, for
                ' the row to match.
                oCmd.Parameters.AddWithValue("@DATA_HORA", Datahora.Value)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = cnx
                If (Not Trans Is Nothing) Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bFound = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' Clearing dr after Close means the Catch handler is passed Nothing rather than
                ' the already closed reader if disposal of the command fails.
                dr = Nothing

            End Using

        Catch exLoadObj As Exception
            FechaDataReader(dr)
            oApplicationException = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exLoadObj)
        End Try

        '--------------------------------
        ' Liberacao da Conexao com 
        ' o banco de dados
        '--------------------------------
        If (Trans Is Nothing) Then ReleaseDBConnection(cnx)

        If (Not oApplicationException Is Nothing) Then Throw oApplicationException

        '---------------------------------------
        ' Retorno se foi ou nao encontrado o dado
        '---------------------------------------
        Return bFound

    End Function

#End Region

#Region "Carga de Listas e Matrizes"
    '-------------------------------------------------------------------------
    ''' <summary>
    ''' Carrega uma lista de objetos de acordo com um filtro, passando-se uma lista de exceções
    ''' </summary>
    ''' <param name="oList">Lista de objetos da qual se pretende efetuar a carga</param>
    ''' <param name="Filtro">Filtro a ser aplicado...</param>
    ''' <param name="oExceptionList">Lista de Exceções com uma coleção de itens (KEYS) a SEREM EXCLUÍDOS da lista final retornada segundo o Filtro</param>
    ''' <param name="nMaxReg">Número Máximo de Itens (Zero = TODOS)</param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a carga sera efetuada.</param>
    ''' <remarks>Carrega uma lista
    ''' Este método é compatível com a classe 'ListItem' utilizada para carga de 'DropDownList' em páginas Web</remarks>
    '''-------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroInfoHospitalEquipamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Fills oList with one entry per row: COD_INFO_HOSP_EQ is the value, and the text is the
        ' equipment name followed by the record's date and time. oList and oExceptionList are
        ' Object, so their Items members are resolved at run time. Without a transaction it
        ' connects to eDatabases.Producao, unlike the single-object loaders, which use
        ' obj.CurrentDB.
        Dim oCnx As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        '---------------------------------
        ' Obtencao da Conexao com o Banco
        '---------------------------------
        If (Trans Is Nothing) Then
            Try
                oCnx = GetDBConnection(eDatabases.Producao)

            Catch exNewConn As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exNewConn)
            End Try
        Else
            oCnx = Trans.Connection
        End If

        '-------------------------
        ' Carga Da LIsta
        ' e tratamento de excecoes
        '-------------------------
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT	")
                ' TOP is added only for a positive nMaxReg; zero or a negative value returns all
                ' matching rows. Example: nMaxReg = 20 yields "SELECT<tab>TOP 20
                ' P.COD_INFO_HOSP_EQ, ...".
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' CONVERT styles 103 and 108 render DATA_HORA as dd/mm/yyyy and hh:mi:ss, so each
                ' text reads NAME (dd/mm/yyyy hh:mi:ss).
                sql.Append("P.COD_INFO_HOSP_EQ, E.NOME + ' (' + CONVERT( varchar, P.DATA_HORA, 103) + ' ' + CONVERT( varchar, P.DATA_HORA, 108) + ')' ")
                sql.Append("FROM	INFO_HOSPITAIS_EQUIPAMENTOS AS P ")
                ' The INNER JOIN drops any record whose COD_EQ_HOSP has no matching row in
                ' EQUIPAMENTOS_HOSPITAIS, including records whose COD_EQ_HOSP is NULL.
                sql.Append(" INNER JOIN EQUIPAMENTOS_HOSPITAIS E     ON P.COD_EQ_HOSP = E.COD_EQ_HOSP ")

                ' MontaFiltros writes its conditions against alias P and sets bWhere when it emits
                ' WHERE. The exception block below relies on bWhere to choose between WHERE and
                ' AND.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' Filtro pela Lista de Exceções
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" P.COD_INFO_HOSP_EQ NOT IN ( ")
                    ' Acessa a Lista de Exceções para verificar quais serão retirados
                    Dim sException As StringBuilder = New StringBuilder
                    Dim nException As Integer = 0
                    ' Each element is cast to SyleNia.ListItem as the loop runs, so the list must
                    ' hold only that type; nException numbers the parameters so their names stay
                    ' unique.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sException.Length > 0 Then sException.Append(",")
                        sException.Append("@EXCECAO" & nException.ToString)
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nException.ToString, oItem.Value)
                        nException += 1
                    Next
                    ' Monta a Lista de Exceções
                    sql.Append(sException.ToString)
                    sql.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the second selected column, the built display text. Entries
                ' therefore come out by name, then by the date text, which begins with the day.
                sql.Append("ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oCnx
                If (Not Trans Is Nothing) Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the earlier entries in place.
                oList.Items.Clear()
                Do While oDr.Read
                    ' oDr(1) is the display text and oDr(0) the key; they are passed to the
                    ' ListItem constructor in that order.
                    oList.Items.Add(New SyleNia.ListItem(oDr(1), oDr(0)))
                Loop

                oDr.Close()
                oDr = Nothing
            End Using

        Catch exLoadList As Exception
            FechaDataReader(oDr)
            oApplicationException = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSPlural")), _
                            exLoadList)
        End Try

        '--------------------------------
        ' Liberacao da Conexao com 
        ' o banco de dados
        '--------------------------------
        If (Trans Is Nothing) Then ReleaseDBConnection(oCnx)

        If Not oApplicationException Is Nothing Then Throw oApplicationException

    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoHospitalEquipamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoHospitalEquipamento()
        ' Creates one BOInfoHospitalEquipamento per row matching Filtro and returns them as a
        ' typed array. UseDB chooses the database only when no transaction is supplied; with
        ' Trans, the caller's connection decides. A Filtro of Nothing loads every row.
        Dim oCnx As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Rows collect in an ArrayList because the count is unknown until the reader ends; ToArray
        ' with the element type converts the list at the end.
        Dim oArrayList As ArrayList = New ArrayList
        Dim oObj As BOInfoHospitalEquipamento

        '---------------------------------
        ' Obtencao da Conexao com o Banco
        '---------------------------------
        If (Trans Is Nothing) Then
            Try
                oCnx = GetDBConnection(UseDB)

            Catch exNewConn As Exception
                Throw New ApplicationException( _
                            String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exNewConn)
            End Try
        Else
            oCnx = Trans.Connection
        End If

        '-----------------------------------------
        ' Carga do Array Desejado
        ' com Tratamento de Excecao pelos Filtros
        ' Definidos acima...
        '-----------------------------------------
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' StringBuilder.Replace changes every "SELECT" in the builder, which at this point
                ' holds only the SqlSelect text, where SELECT appears once at the start. Example:
                ' nMaxReg = 50 gives "SELECT TOP 50<tab>COD_EQ_HOSP ...". There is no ORDER BY, so
                ' which rows TOP keeps is left to SQL Server.
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oCnx
                If (Not Trans Is Nothing) Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader
                Do While oDr.Read
                    oObj = New BOInfoHospitalEquipamento
                    ' A fresh object per row keeps rows from sharing field values, since CarregaDR
                    ' overwrites every column field of the object it is given.
                    CarregaDR(oDr, oObj)
                    oArrayList.Add(oObj)
                Loop

                oDr.Close()
                oDr = Nothing

            End Using

        Catch exLoadObj As Exception
            FechaDataReader(oDr)
            oApplicationException = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            exLoadObj)
        End Try

        '--------------------------------
        ' Liberaao da Conexao com 
        ' o banco de dados
        '--------------------------------
        If (Trans Is Nothing) Then ReleaseDBConnection(oCnx)

        ' If the query failed, the partially filled ArrayList is discarded, because the held
        ' exception is thrown before the return.
        If Not oApplicationException Is Nothing Then Throw oApplicationException

        ' An empty result gives a zero-length array rather than Nothing.
        Return oArrayList.ToArray(GetType(BOInfoHospitalEquipamento))
    End Function
#End Region

#Region "Metodos Auxiliares"

    '----------------------------------------------------------------------
    ''' <summary>
    ''' Monta os filtros/where da SQLStatement
    ''' </summary>
    ''' <param name="Filtro">Filtro de Pesquisa</param>
    ''' <param name="sb">SQL a ser aplicado</param>
    ''' <param name="oCmd">Objeto Command a ser usado na execucao SQL</param>
    ''' <param name="bWhere">Flag de Marcacao Inicial de WHERE na SQL</param>
    '----------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroInfoHospitalEquipamento, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Appends one condition per filter field that has a value, all joined with AND. Each
        ' condition uses its own parameter name, so any combination can be bound at once, and no
        ' filter value is written into the SQL text. bWhere is ByRef so the caller learns whether
        ' WHERE was written and can append more conditions. A Filtro of Nothing, or one with no
        ' values set, leaves the query unfiltered.
        If Not Filtro Is Nothing Then

            ' Example: CodEqHosp = 7 and SituacaoI = 2 append " WHERE <tab>P.COD_EQ_HOSP =
            ' @CodEqHosp  AND <tab>P.SITUACAO >= @SituacaoI ", binding 7 and 2 to the two
            ' parameters.
            If Filtro.CodEqHosp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQ_HOSP = @CodEqHosp ")
                oCmd.Parameters.AddWithValue("@CodEqHosp", Filtro.CodEqHosp.Value)
            End If

            If Filtro.CodInfoHospEq.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INFO_HOSP_EQ = @CodInfoHospEq ")
                oCmd.Parameters.AddWithValue("@CodInfoHospEq", Filtro.CodInfoHospEq.Value)
            End If

            If Filtro.CodResponsavel.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_RESPONSAVEL = @CodResponsavel ")
                oCmd.Parameters.AddWithValue("@CodResponsavel", Filtro.CodResponsavel.Value)
            End If

            ' Datahora tests for one exact timestamp, while DatahoraI and DatahoraF give inclusive
            ' bounds; when several are set, all of their conditions must hold.
            If Filtro.Datahora.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_HORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            ' DatahoraI...
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Both bounds are inclusive: with DatahoraI and DatahoraF set, rows at either end
                ' are kept, and setting only one gives an open-ended range.
                sb.Append("	P.DATA_HORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            ' DatahoraF...
            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_HORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            ' Situacao, SituacaoI and SituacaoF follow the same exact-or-inclusive-range pattern
            ' as the date fields.
            If Filtro.Situacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If

            ' SituacaoI...
            If Filtro.SituacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
            End If

            ' SituacaoF...
            If Filtro.SituacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' SELECT padrao para a carga de objetos
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        ' Builds the shared column list aliased P, on which both MontaFiltros and CarregaDR
        ' depend. Filters refer to P.column, and CarregaDR reads each column by name, so renaming
        ' or removing a column here breaks both. Callers append WHERE text directly after this
        ' text, which is why it ends with a space after the alias.
        Dim sql As New StringBuilder
        sql.Append("SELECT	COD_EQ_HOSP ")
        sql.Append("	,COD_INFO_HOSP_EQ ")
        sql.Append("	,COD_RESPONSAVEL ")
        sql.Append("	,DATA_HORA ")
        sql.Append("	,SITUACAO ")
        ' TSTAMP is read as INT so CarregaDR can keep it in _Tstamp. Salva compares it with the
        ' row's stamp cast to INT in its WHERE clause to detect changes made elsewhere since this load.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	INFO_HOSPITAIS_EQUIPAMENTOS P ")

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Carrega objeto com dados do SqlDataReader (SELECT padrao)
    ''' </summary>
    ''' <param name="oDR">SqlDataReader com registro posicionado 
    ''' para carga do objeto</param>
    ''' <param name="obj">Objeto a ser carregado
    ''' </param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOInfoHospitalEquipamento)

        ' Copies each column by name; a database NULL becomes Nothing in the object's field, so no
        ' field keeps a value from an earlier load. The reader must already be positioned on a row
        ' by Read.
        If oDR.Item("COD_EQ_HOSP") IsNot DBNull.Value Then
            obj._CodEqHosp = oDR.Item("COD_EQ_HOSP")
        Else
            obj._CodEqHosp = Nothing
        End If
        If oDR.Item("COD_INFO_HOSP_EQ") IsNot DBNull.Value Then
            obj._CodInfoHospEq = oDR.Item("COD_INFO_HOSP_EQ")
        Else
            obj._CodInfoHospEq = Nothing
        End If
        If oDR.Item("COD_RESPONSAVEL") IsNot DBNull.Value Then
            obj._CodResponsavel = oDR.Item("COD_RESPONSAVEL")
        Else
            obj._CodResponsavel = Nothing
        End If
        If oDR.Item("DATA_HORA") IsNot DBNull.Value Then
            obj._DataHora = oDR.Item("DATA_HORA")
        Else
            obj._DataHora = Nothing
        End If
        If oDR.Item("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = oDR.Item("SITUACAO")
        Else
            obj._Situacao = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region


#Region "Rotinas Especiais de Acesso ao Banco de Dados"

    '-------------------------------------------------------------------------
    ''' <summary>
    ''' Salva objeto na base de dados
    ''' Utiliza verificacao do conteudo de TSTAMP para assegurar de que o registro 
    ''' nao foi alterado por terceiros.
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo</param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a gravacao sera efetuada.</param>
    ''' <exception cref="System.ApplicationException"></exception>
    '''-------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BOInfoHospitalEquipamento, _
                            Optional ByVal Trans As Object = Nothing)
        ' Inserts when obj has no COD_INFO_HOSP_EQ and updates otherwise. The work runs inside one
        ' transaction: either its own, opened when Trans is Nothing and committed or rolled back
        ' here, or the caller's, which this method neither commits nor rolls back. After success,
        ' obj holds the new key on insert and the stored TSTAMP in both cases.
        Dim cnx As SqlConnection = Nothing
        Dim bInserting As Boolean
        Dim bOutsideTransaction As Boolean
        Dim sql As StringBuilder
        Dim appException As ApplicationException = Nothing

        '----------------------------------
        ' Determinacao de Transacao Implicita
        '----------------------------------
        If Trans Is Nothing Then
            bOutsideTransaction = False
            Try
                cnx = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            ex)
            End Try
        Else
            bOutsideTransaction = True
            cnx = Trans.Connection
        End If

        '----------------------------------
        ' Tratamento Geral de Excecoes com
        ' Geração de ApplicationException
        '----------------------------------
        Try
            ' The own transaction ties the write and the follow-up reads of the identity and
            ' TSTAMP together, so they commit or roll back as one.
            If Not bOutsideTransaction Then Trans = cnx.BeginTransaction

            Using oCmd As New SqlCommand

                oCmd.Connection = cnx
                oCmd.Transaction = Trans

                sql = New StringBuilder
                With oCmd
                    ' A missing key marks a new record. The key column is left out of the INSERT
                    ' so the database supplies it, and it is read back afterwards.
                    If (Not obj._CodInfoHospEq.HasValue) Then
                        bInserting = True

                        sql.Append("INSERT INTO INFO_HOSPITAIS_EQUIPAMENTOS( ")
                        sql.Append("	COD_EQ_HOSP ")
                        sql.Append("	,COD_RESPONSAVEL ")
                        sql.Append("	,DATA_HORA ")
                        sql.Append("	,SITUACAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_EQ_HOSP ")
                        sql.Append("	,@COD_RESPONSAVEL ")
                        sql.Append("	,@DATA_HORA ")
                        sql.Append("	,@SITUACAO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE INFO_HOSPITAIS_EQUIPAMENTOS SET ")
                        sql.Append("	COD_EQ_HOSP = @COD_EQ_HOSP ")
                        sql.Append("	,COD_RESPONSAVEL = @COD_RESPONSAVEL ")
                        sql.Append("	,DATA_HORA = @DATA_HORA ")
                        sql.Append("	,SITUACAO = @SITUACAO ")
                        sql.Append("WHERE	COD_INFO_HOSP_EQ = @COD_INFO_HOSP_EQ ")
                        .Parameters.AddWithValue("@COD_INFO_HOSP_EQ", obj._CodInfoHospEq.Value)
                        ' The object holds TSTAMP as the INT produced by the CAST in
                        ' SqlSelect, and casting the column to INT here lets them be compared. Both casts must change together, or no UPDATE will
                        ' ever match and every save will report a concurrent change.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If

                    ' The same four parameters serve both the INSERT and the UPDATE, since both
                    ' statements use these names. A field with no value is bound as DBNull with an
                    ' explicit SQL type.
                    If obj._CodEqHosp.HasValue Then
                        .Parameters.AddWithValue("@COD_EQ_HOSP", obj._CodEqHosp.Value)
                    Else
                        .Parameters.Add("@COD_EQ_HOSP", SqlDbType.Int)
                        .Parameters("@COD_EQ_HOSP").Value = System.DBNull.Value
                    End If
                    If obj._CodResponsavel.HasValue Then
                        .Parameters.AddWithValue("@COD_RESPONSAVEL", obj._CodResponsavel.Value)
                    Else
                        .Parameters.Add("@COD_RESPONSAVEL", SqlDbType.Int)
                        .Parameters("@COD_RESPONSAVEL").Value = System.DBNull.Value
                    End If
                    If obj._DataHora.HasValue Then
                        .Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
                    Else
                        .Parameters.Add("@DATA_HORA", SqlDbType.DateTime)
                        .Parameters("@DATA_HORA").Value = System.DBNull.Value
                    End If
                    If obj._Situacao.HasValue Then
                        .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
                    Else
                        .Parameters.Add("@SITUACAO", SqlDbType.Int)
                        .Parameters("@SITUACAO").Value = System.DBNull.Value
                    End If

                    .CommandText = sql.ToString

                    ' For an UPDATE, zero affected rows means no row has both this key and the
                    ' loaded TSTAMP, so the row was changed or deleted since it was read. Example:
                    ' obj was loaded with TSTAMP 500, another save moved the row to 501, and this
                    ' UPDATE's WHERE no longer matches.
                    If (.ExecuteNonQuery = 0) Then
                        ' Registro sem as caracteristicas de alteracao foi encontrado.
                        ' Assume-se que o dado foi modificado por outro terminal...
                        appException = New ApplicationException( _
                                    String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")))
                        If Not bOutsideTransaction Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity and TSTAMP reads and passes through Finally,
                        ' where an own connection is released; the held error is thrown at the end
                        ' of the method.
                        Exit Try
                    End If

                End With

                If bInserting Then

                    oCmd.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value created on this connection. It is
                    ' read right after the INSERT, on the same command and transaction.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodInfoHospEq = CInt(oCmd.ExecuteScalar)
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' This read uses the key just set by an insert or already present for an update.
                ' It runs in the same transaction, so it sees the row as this method left it.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INFO_HOSPITAIS_EQUIPAMENTOS WHERE COD_INFO_HOSP_EQ = @COD_INFO_HOSP_EQ"
                oCmd.Parameters.AddWithValue("@COD_INFO_HOSP_EQ", obj._CodInfoHospEq.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' The own transaction is committed only after every statement, including the
            ' read-backs, has succeeded.
            If Not bOutsideTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' Duplicate-key errors get a message naming the fields that must not repeat; every
            ' other SqlException gets the generic save message.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                appException = New ApplicationException( _
                                    String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmInfosHospitaisEquipamentosColCOD_EQ_HOSP"), ML.Valor("frmInfosHospitaisEquipamentosColCOD_INFO_HOSPITAL"))), _
                                    exSql)
            Else
                appException = New ApplicationException( _
                                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                                    exSql)
            End If
            ' Rollback is skipped when Trans.Connection is Nothing, which for a SqlTransaction
            ' means it has already completed. A caller's transaction is left for the caller to
            ' roll back.
            If Not bOutsideTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appException

        Catch ex As Exception
            appException = New ApplicationException( _
                                String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                                ex)
            If Not bOutsideTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appException

        Finally
            ' On a failed insert, the key and TSTAMP are cleared so obj still reads as new, and a
            ' retry inserts again instead of updating a row that was never committed.
            If bInserting AndAlso appException IsNot Nothing Then obj._CodInfoHospEq = Nothing : obj._Tstamp = Nothing
            ' For an own transaction, the connection is released here on every path, including
            ' Exit Try and the rethrows from both Catch blocks.
            If Not bOutsideTransaction Then ReleaseDBConnection(cnx)
        End Try

        ' Reached with an error only through the Exit Try path, where the concurrency error was
        ' stored but not yet thrown.
        If Not appException Is Nothing Then Throw appException

    End Sub

    '-------------------------------------------------------------------------
    ''' <summary>
    ''' Remove objeto da base de dados
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido</param>
    ''' <param name="Trans">Transacao (SqlTransaction) junto a qual a gravacao sera efetuada.</param>
    ''' <exception cref="System.ApplicationException"></exception>
    '-------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOInfoHospitalEquipamento, _
                             Optional ByVal Trans As Object = Nothing)
        ' Deletes the row by COD_INFO_HOSP_EQ alone, without the TSTAMP comparison Salva uses, in
        ' its own transaction or the caller's. Unlike Salva, errors are caught and held, and the
        ' connection is released before the held error is thrown.
        Dim cnx As SqlConnection = Nothing
        Dim bOutsideTransaction As Boolean
        Dim sql As StringBuilder
        Dim appException As ApplicationException = Nothing

        '----------------------------------
        ' Determinacao de Transacao Implicita
        '----------------------------------
        If Trans Is Nothing Then
            bOutsideTransaction = False
            Try
                cnx = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), _
                            ex)
            End Try
        Else
            bOutsideTransaction = True
            cnx = Trans.Connection
        End If

        '----------------------------------
        ' Tratamento Geral de Excecoes com
        ' Geração de ApplicationException
        '----------------------------------
        Try
            If Not bOutsideTransaction Then Trans = cnx.BeginTransaction

            Using oCmd As New SqlCommand

                oCmd.Connection = cnx
                oCmd.Transaction = Trans

                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM INFO_HOSPITAIS_EQUIPAMENTOS ")
                    sql.Append("WHERE	COD_INFO_HOSP_EQ = @COD_INFO_HOSP_EQ ")
                    ' obj must have a key. Reading .Value on an empty key throws
                    ' InvalidOperationException, which the general Catch turns into the removal
                    ' error after rolling back an own transaction.
                    .Parameters.AddWithValue("@COD_INFO_HOSP_EQ", obj._CodInfoHospEq.Value)

                    .CommandText = sql.ToString
                    ' The affected-row count is not examined, so deleting a key that no longer
                    ' exists finishes without an error.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bOutsideTransaction Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects the dependency message; any other SqlException gets
            ' the generic removal message.
            If (exSql.Number = SQL_POSSUI_DEPENDENCIAS) Then
                appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), exSql)
            Else
                appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), exSql)
            End If
            If Not bOutsideTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_HOSPITAIS_EQUIPAMENTOSSingular")), ex)
            If Not bOutsideTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' This runs after the Try, so an own connection is released both on success and after a
        ' handled failure, before any held error is thrown.
        If (Not bOutsideTransaction) Then ReleaseDBConnection(cnx)

        '----------------------------------
        ' Disparo de Excecao Retida
        ' Em Caso de Erro
        '----------------------------------
        If (Not appException Is Nothing) Then Throw appException

    End Sub
#End Region


End Class
