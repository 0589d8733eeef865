' Reads and writes rows of the SERVICOS_APOIO_CIDADES table, which pairs a COD_SERVICO with a
' COD_CIDADE under the key COD_SERVICO_APOIO_CIDADE, and maps them to and from
' BOServicoApoioCidade objects. Each public method either opens its own connection through
' DBControl or borrows the connection of a caller-supplied transaction. It releases only
' connections it opened itself. Read methods start from SqlSelect, narrow the query through
' MontaFiltros and hand each row to CarregaDR. Salva and Remove run their own transaction when
' none is given. Errors are wrapped in an ApplicationException with a localized message, and an
' owned connection is released before the error leaves the method.
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' Holds only shared methods and no fields, so calls are independent apart from any transaction a
''' caller passes in.
''' </summary>
Public Class DBServicoApoioCidade


#Region "Load e Carrega"
    ''' <summary>
    ''' Loads the row whose COD_SERVICO_APOIO_CIDADE equals CodServicoApoioCidade into obj and
    ''' returns True. When no row matches it returns False and leaves obj untouched. Trans is used
    ''' late-bound: its Connection is reused and the command is enlisted in it, so the caller keeps
    ''' ownership of both.
    ''' </summary>
    Public Shared Function Carrega( _
          ByRef obj As BOServicoApoioCidade _
        , ByVal CodServicoApoioCidade As Integer _
        , Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' With no transaction a fresh connection is requested. A failure here is thrown at once,
        ' because nothing has been acquired yet that would need releasing.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection( _
                    eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sbSql = New StringBuilder
            sbSql.Append(SqlSelect())
            ' SqlSelect already ends with the FROM clause and alias P, so the WHERE can be
            ' appended directly.
            sbSql.Append("WHERE  COD_SERVICO_APOIO_CIDADE = @COD_SERVICO_APOIO_CIDADE ")


            Using oCmd As New SqlCommand(sbSql.ToString, oConn)
                oCmd.Parameters.AddWithValue( _
                    "@COD_SERVICO_APOIO_CIDADE", CodServicoApoioCidade)

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader

                ' Only the first row is read. On insert the key is taken from @@IDENTITY, so at
                ' most one row is expected.
                If dr.Read() Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch caEx As Exception
            ' The error is stored rather than thrown so that the connection release below still
            ' runs. FechaDataReader receives the reader, which is still Nothing if ExecuteReader
            ' itself failed.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
        End Try

        ' A connection borrowed from the caller's transaction is left open for the caller.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not (ex Is Nothing) Then
            Throw ex
        End If

        Return bAchou

    End Function

    ''' <summary>
    ''' Works like Carrega but finds the row by COD_CIDADE. If several rows share that city, only
    ''' the first one the server returns is loaded. It returns True when a row was found and False
    ''' otherwise.
    ''' </summary>
    Public Shared Function CarregaAK1( _
          ByRef obj As BOServicoApoioCidade _
        , ByVal CodCidade As Integer _
        , Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection( _
                    eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                ' The command is filled in piece by piece here rather than through its
                ' constructor. The order of these assignments does not matter until ExecuteReader
                ' runs.
                sbSql = New StringBuilder
                sbSql.Append(SqlSelect())
                sbSql.Append("WHERE  COD_CIDADE = @CodCidade ")

                oCmd.Parameters.AddWithValue("@CodCidade", CodCidade)
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn
            
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader

                If dr.Read() Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr after closing it means the catch block has no open reader left to
                ' handle.
                dr = Nothing

            End Using
        Catch caEx As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)

        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (ex Is Nothing) Then
            Throw ex
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Fills oList, which must expose an Items collection of ListItem, with one entry per matching
    ''' row. Each entry shows COD_SERVICO and COD_CIDADE joined by ' - ' and carries the key as its
    ''' value. Keys listed in oExceptionList are left out.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao( _
          ByVal oList As Object _
        , ByVal Filtro As FiltroServicoApoioCidade _
        , ByVal oExceptionList As Object _
        , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                sbSql = New StringBuilder
                sbSql.Append("SELECT	")

                ' An nMaxReg of zero or less means no limit. For example, nMaxReg = 50 makes the
                ' query start with SELECT TOP 50.
                If nMaxReg > 0 Then
                    sbSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' Column 1 is the display text, so service 3 and city 12 give '3 - 12'.
                ' VARCHAR(11) is wide enough for any INT, including the sign of -2147483648.
                sbSql.Append("COD_SERVICO_APOIO_CIDADE, CAST(COD_SERVICO AS VARCHAR(11)) + ' - ' + CAST(COD_CIDADE AS VARCHAR(11)) ")

                sbSql.Append("FROM	SERVICOS_APOIO_CIDADES AS P ")

                ' MontaFiltros sets bWhere when it writes a WHERE. That flag tells the exclusion
                ' clause below whether to open with WHERE or with AND.
                MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                If Not (oExceptionList Is Nothing) Then
                    ' An empty exclusion list adds nothing, because NOT IN () would not be valid
                    ' SQL.
                    If (oExceptionList.Items.Count > 0) Then
                        If Not (bWhere) Then
                            sbSql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sbSql.Append(" AND ")
                        End If

                        sbSql.Append(" COD_SERVICO_APOIO_CIDADE NOT IN ( ")

                        Dim sbInClauseItens As New StringBuilder
                        Dim nIndice As Integer = 0

                        ' Each excluded value gets its own numbered parameter. For example, three
                        ' items yield NOT IN ( @Excecao0,@Excecao1,@Excecao2 ), and the item
                        ' values are bound as parameters.
                        For Each oLi As ListItem In oExceptionList.Items
                            If (sbInClauseItens.Length > 0) Then
                                sbInClauseItens.Append(",")
                            End If
                            sbInClauseItens.Append("@Excecao" & nIndice.ToString)
                            oCmd.Parameters.AddWithValue("@Excecao" & nIndice.ToString, oLi.Value)
                            nIndice += 1
                        Next
                        sbSql.Append(sbInClauseItens.ToString)

                        sbSql.Append(" ) ")
                    End If
                End If

                ' Sorting by the second select column orders the list by its display text. That
                ' text compares as a string, so '10 - 1' comes before '2 - 1'.
                sbSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader returns, so a query that fails to
                ' execute leaves the old items in place.
                oList.Items.Clear()
                Do While (dr.Read())
                    ' ListItem receives column 1 as its text and column 0 as its value.
                    oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
                Loop
                dr.Close()
                dr = Nothing

            End Using
        Catch caEx As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)

        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (ex Is Nothing) Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Returns one new BOServicoApoioCidade for each row that passes Filtro, in whatever order the
    ''' server returns them. An empty result gives an empty array rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray( _
          ByVal Filtro As FiltroServicoApoioCidade _
        , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing) _
        As BOServicoApoioCidade()

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObjs As New ArrayList
        Dim obj As BOServicoApoioCidade

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                sbSql = New StringBuilder
                sbSql.Append(SqlSelect())

                If (nMaxReg > 0) Then
                    ' Replace changes every 'SELECT' in the text. It runs before MontaFiltros, so
                    ' only the single SELECT from SqlSelect is affected, not the CidadeAtiva
                    ' subquery that may be added later.
                    sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sbSql, oCmd, bWhere)
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn
            
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader
                Do While (dr.Read())
                    obj = New BOServicoApoioCidade()
                    CarregaDR(dr, obj)
                    alObjs.Add(obj)
                Loop
                dr.Close()
                dr = Nothing

            End Using
        Catch caEx As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)

        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (ex Is Nothing) Then
            Throw ex
        End If

        ' ToArray with the element type builds a typed array, which can then be cast to
        ' BOServicoApoioCidade().
        Return CType(alObjs.ToArray(GetType(BOServicoApoioCidade)), BOServicoApoioCidade())

    End Function

    ''' <summary>
    ''' Appends one condition for each filter field that has a value, joins them with AND, and
    ''' registers the matching parameters on oCmd. A Filtro of Nothing, or one with no values set,
    ''' leaves the query unfiltered. bWhere carries in whether a WHERE already exists and carries
    ''' out whether one was written, so callers can keep appending.
    ''' </summary>
    Protected Shared Sub MontaFiltros( _
          ByVal Filtro As FiltroServicoApoioCidade _
        , ByRef sb As StringBuilder _
        , ByRef oCmd As SqlCommand _
        , ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then


            If Filtro.CodServico.HasValue Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Every condition uses alias P, which both SqlSelect and the list query give the
                ' table.
                sb.Append("	P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If

            If Filtro.CodServicoApoioCidade.HasValue Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_SERVICO_APOIO_CIDADE = @CodServicoApoioCidade ")
                oCmd.Parameters.AddWithValue("@CodServicoApoioCidade", Filtro.CodServicoApoioCidade.Value)
            End If


            If Filtro.CodCidade.HasValue Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CIDADE = @CodCidade ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Only rows whose TSTAMP, cast to INT, is greater than the given value pass. For
                ' example, a Timestamp of 1500 keeps rows stamped 1501 and above.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            If Filtro.CidadeAtiva.HasValue Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' CidadeAtiva True keeps pairs whose city has ATIVO = 1 in CIDADES, and False
                ' keeps pairs whose city has ATIVO = 0. HasValue was already checked, so
                ' GetValueOrDefault never falls back to its default here.
                sb.Append(" P.COD_CIDADE IN (SELECT COD_CIDADE FROM CIDADES WHERE ATIVO = ")
                If Filtro.CidadeAtiva.GetValueOrDefault(False) Then
                    sb.Append("1")
                Else
                    sb.Append("0")
                End If
                sb.Append(") ")
            End If
        End If

    End Sub

    ''' <summary>
    ''' The column list is shared by Carrega, CarregaAK1 and CarregaArray, and CarregaDR reads these
    ''' exact names. TSTAMP is cast to INT so it can be stored in obj._Tstamp and compared against
    ''' later.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_SERVICO ")
        sb.Append("	,COD_SERVICO_APOIO_CIDADE ")
        sb.Append("	,COD_CIDADE ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	SERVICOS_APOIO_CIDADES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the four columns into obj's fields and turns DBNull into Nothing. The reader must
    ''' already be positioned on a row and must expose the column names from SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR( _
          ByVal oDR As SqlDataReader _
        , ByRef obj As BOServicoApoioCidade)

        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = CType(oDR("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If
        If oDR("COD_SERVICO_APOIO_CIDADE") IsNot DBNull.Value Then
            obj._CodServicoApoioCidade = CType(oDR("COD_SERVICO_APOIO_CIDADE"), Integer?)
        Else
            obj._CodServicoApoioCidade = Nothing
        End If
        If oDR("COD_CIDADE") IsNot DBNull.Value Then
            obj._CodCidade = CType(oDR("COD_CIDADE"), Integer?)
        Else
            obj._CodCidade = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Save e Remove"
    ''' <summary>
    ''' Inserts when the id is Nothing, otherwise updates with a concurrency check. After an insert
    ''' the new id is written back to obj. obj._Tstamp is read back after the write.
    ''' </summary>
    Public Shared Sub Salva( _
          ByRef obj As BOServicoApoioCidade _
        , Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim bTransExterna As Boolean
        Dim ex As ApplicationException = Nothing
        Dim bNovoRegistro As Boolean

        ' bTransExterna records whether the caller owns the transaction. Only when the caller does
        ' not own it does Salva begin, commit or roll back the transaction and release the
        ' connection.
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not (bTransExterna) Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sbSql = New StringBuilder

                With oCmd

                    If (obj._CodServicoApoioCidade Is Nothing) Then   'caso seja um Insert, espero o CodServicoApoioCidade do banco 
                        bNovoRegistro = True
                        ' COD_SERVICO_APOIO_CIDADE is left out of the insert, and its value is
                        ' read back afterwards through @@IDENTITY.
                        sbSql.Append("INSERT INTO SERVICOS_APOIO_CIDADES( ")
                        sbSql.Append("	COD_SERVICO ")
                        sbSql.Append("	,COD_CIDADE ")
                        sbSql.Append(") VALUES ( ")
                        sbSql.Append("	@COD_SERVICO ")
                        sbSql.Append("	,@COD_CIDADE ")
                        sbSql.Append(") ")
                    Else
                        sbSql.Append("UPDATE SERVICOS_APOIO_CIDADES SET ")
                        sbSql.Append("	COD_SERVICO = @COD_SERVICO ")
                        sbSql.Append("	,COD_CIDADE = @COD_CIDADE ")
                        sbSql.Append("WHERE	COD_SERVICO_APOIO_CIDADE = @COD_SERVICO_APOIO_CIDADE ")
                        ' The update matches only if the stored TSTAMP still equals the one loaded
                        ' into obj. A row that was changed or deleted since loading therefore
                        ' affects zero rows.
                        sbSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)    'CONCORRENCIA
                    End If

                    ' ParametrosSqlCommand adds @COD_SERVICO_APOIO_CIDADE only when obj already
                    ' has an id. The insert text does not reference that parameter.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sbSql.ToString
                    ' If zero rows are affected, the error is stored and an owned transaction is
                    ' rolled back. Exit Try then passes through Finally, which releases the
                    ' connection before the error is thrown at the end of the method.
                    If .ExecuteNonQuery = 0 Then  'VERIFICA CONCORRÊNCIA
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")))
                        If Not (bTransExterna) Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The fresh TSTAMP is read back so that the next Salva on the same obj passes
                    ' the concurrency check. After an insert the row is located through
                    ' @@IDENTITY, the last identity value produced on this connection.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SERVICOS_APOIO_CIDADES WHERE COD_SERVICO_APOIO_CIDADE = " & If(bNovoRegistro, "@@IDENTITY", "@COD_SERVICO_APOIO_CIDADE")
                    obj._Tstamp = CInt(.ExecuteScalar)

                End With

                If (bNovoRegistro) Then 'caso seja um Insert, espero o CodServicoApoioCidade do banco 
                    ' Parameters are cleared first because SELECT @@IDENTITY uses none.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodServicoApoioCidade = CInt(oCmd.ExecuteScalar)
                End If
            End Using

            ' The commit comes after both read-backs, so when Salva owns the transaction, obj's
            ' new id and stamp describe a committed row.
            If Not (bTransExterna) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlEx As SqlException
            ' Duplicate-key errors, matched against SQL_CHAVE_DUPLICADA or
            ' SQL_CHAVE_INDICE_DUPLICADA, get a fixed message saying the city is already tied to a
            ' service. Any other SQL error gets the generic save message.
            If sqlEx.Number = SQL_CHAVE_DUPLICADA _
               Or sqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException("Esta cidade já está associada a um serviço", sqlEx)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), sqlEx)
            End If

            If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection. A
                ' SqlTransaction that has already been completed reports its Connection as
                ' Nothing.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex

        Catch caEx As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex

        Finally
            ' After a failed insert the id is reset to Nothing, so obj still counts as new on the
            ' next Salva.
            If bNovoRegistro AndAlso ex IsNot Nothing Then obj._CodServicoApoioCidade = Nothing
            If Not (bTransExterna) Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' ex is set here only by the zero-rows branch, because both catch blocks throw directly.
        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's id. obj must have an id, because reading .Value of an empty id
    ''' raises an error that is reported as a removal failure. Unlike Salva, no TSTAMP check is
    ''' made, and deleting a row that no longer exists raises no error.
    ''' </summary>
    Public Shared Sub Remove( _
          ByRef obj As BOServicoApoioCidade _
        , Optional ByVal Trans As Object = Nothing)


        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim bTransExterna As Boolean
        Dim ex As ApplicationException = Nothing

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch caEx As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not (bTransExterna) Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd

                    sbSql = New StringBuilder
                    sbSql.Append("DELETE FROM SERVICOS_APOIO_CIDADES ")
                    sbSql.Append("WHERE	COD_SERVICO_APOIO_CIDADE = @COD_SERVICO_APOIO_CIDADE ")

                    .Parameters.AddWithValue("@COD_SERVICO_APOIO_CIDADE", obj._CodServicoApoioCidade.Value)

                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If Not (bTransExterna) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlEx As SqlException
            ' A SqlException whose number equals SQL_POSSUI_DEPENDENCIAS gets the
            ' WErroDependenciaM message. Any other SQL error gets the generic removal message.
            If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), sqlEx)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), sqlEx)
            End If

            If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch caEx As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabSERVICOS_APOIO_CIDADESSingular")), caEx)

            If Not (bTransExterna) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The catch blocks here only store the error, so for an owned connection this release
        ' always runs before the throw below.
        If Not (bTransExterna) Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (ex Is Nothing) Then
            Throw ex
        End If

    End Sub

    ''' <summary>
    ''' Adds the parameters that Salva's insert and update share. A field that is Nothing is sent as
    ''' an explicit INT parameter holding DBNull, so the column is written as NULL.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand( _
          ByRef oCmd As SqlCommand _
        , ByVal obj As BOServicoApoioCidade)

        With oCmd

            If Not (obj._CodServicoApoioCidade Is Nothing) Then
                .Parameters.AddWithValue("@COD_SERVICO_APOIO_CIDADE", obj._CodServicoApoioCidade.Value)
            End If
            If (obj._CodServico Is Nothing) Then
                .Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                .Parameters("@COD_SERVICO").Value = DBNull.Value
            Else
                ' Passing the Integer? itself boxes the inner Integer, so the parameter holds a
                ' plain integer value.
                .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico)
            End If

            If (obj._CodCidade Is Nothing) Then
                .Parameters.Add("@COD_CIDADE", SqlDbType.Int)
                .Parameters("@COD_CIDADE").Value = DBNull.Value
            Else
                .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade)
            End If

        End With
    End Sub
#End Region

End Class
