' Maps rows of the table LOG_SAPH_MOVEL to and from BOLogSaphMovel objects through ADO.NET on the
' Producao database. The readers Carrega, CarregaArray and CarregaDT start from the column list
' built by SqlSelect. Conta and RemoveComFiltro use their own COUNT or DELETE base. The readers,
' Conta and RemoveComFiltro all take their conditions from MontaFiltros, and rows are copied into
' objects by CarregaDR. Salva and Remove write single rows by COD and accept an optional
' transaction typed as Object, as do the three readers. When one is given, its connection is
' reused and the caller keeps ownership of it; otherwise the method opens a connection from
' DBControl and releases it itself. Failures are wrapped in ApplicationException and, in most
' methods, kept until the connection has been released and then thrown.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBLogSaphMovel
    Friend BOLogSaphMovel As Object

    ''' <summary>
    ''' Carrega um BOLogSaphMovel a partir de sua chave primária
    ''' </summary>
    ''' <param name="Cod"></param>
    ''' <param name="Trans"></param>
    Public Shared Function Carrega(ByRef obj As BOLogSaphMovel, _
                    ByVal Cod As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

        ' Looks up one row by COD and copies it into the object passed by reference. Returns True
        ' when a row was found and False otherwise; in the second case obj is left untouched. When
        ' Trans is given, its connection is reused and is not released here.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' A connection failure is thrown at once, because nothing has been opened yet that
                ' would need releasing.
                Throw New ApplicationException("LogSaphMovel: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved late-bound at run time;
            ' ExecuteReader below needs that connection to be open already.
            oConn = Trans.Connection
        End If

        Try
            sSQL = New StringBuilder
            sSQL.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a trailing space, so this clause can be appended
            ' directly; the unqualified COD resolves to the same column.
            sSQL.Append("WHERE  COD = @COD ")

            Using oCmd As New SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD", Cod)
                If Trans IsNot Nothing Then
                    ' A connection with a pending transaction only runs commands enlisted in it,
                    ' so the late-bound Trans is cast and attached here.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                ' Only the first row is read, since the lookup is by the key COD.
                If oDR.Read() Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' Closes the reader if the failure left it open, so the connection can still run
            ' further commands; this matters when the connection belongs to the caller's
            ' transaction.
            Call DBControl.FechaDataReader(oDR)
            ' The error is stored instead of thrown so the release below still happens first.
            oApplicationException = New ApplicationException("Erro durante a carga do LogSaphMovel. ", ex)
        End Try

        ' Only a connection opened by this method is released; a caller's transaction connection
        ' stays open.
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Sobrecarga do carrega array que usa o business object filtro
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="nMaxReg"></param>
    ''' <param name="Trans"></param>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroLogSaphMovel, _
            Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOLogSaphMovel()

        ' Runs SqlSelect plus the conditions from MontaFiltros and builds one new BOLogSaphMovel
        ' per row, in the order the reader returns them, since the query has no ORDER BY. Returns
        ' an empty array when nothing matches. nMaxReg defaults to Nothing, which for Integer is
        ' 0, so by default no row limit applies.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Rows are collected in an ArrayList because their number is unknown until the reader
        ' ends.
        Dim oArray As New ArrayList
        Dim obj As BOLogSaphMovel

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("LogSaphMovel: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                sSQL = New StringBuilder

                sSQL.Append(SqlSelect)

                ' Example: nMaxReg = 50 turns the leading SELECT into SELECT TOP 50. Replace acts
                ' on the whole builder, but at this point only the base query is there. Zero and
                ' negative values add no limit.
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'aplica o filtro
                Call MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                ' bWhere started False because SqlSelect has no WHERE. MontaFiltros has now added
                ' both the condition text and the matching parameters to oCmd, so the command text
                ' is taken only after it returns.
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    ' A fresh object per row is needed because CarregaDR writes into the instance
                    ' it is given; reusing one would leave every array entry referring to the same
                    ' object.
                    obj = New BOLogSaphMovel
                    CarregaDR(oDR, obj)
                    oArray.Add(obj)
                End While
                oDR.Close()
                ' Set to Nothing once closed, so the catch below has no open reader left to close.
                oDR = Nothing
            End Using 'oCmd

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            oApplicationException = New ApplicationException("Erro durante a carga do array de LogSaphMovel. ", ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        ' ToArray with the element type builds a typed array returned as Object, which CType casts
        ' to BOLogSaphMovel().
        Return CType(oArray.ToArray(GetType(BOLogSaphMovel)), BOLogSaphMovel())

    End Function

    ''' <summary>
    ''' sobrecarga do carrega table que usa o business object filtro
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="nMaxReg"></param>
    ''' <param name="Trans"></param>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroLogSaphMovel, _
                    Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable

        ' Builds the query the same way as CarregaArray but loads it into a DataTable through
        ' SqlDataAdapter. Columns therefore keep the database names from SqlSelect, and NULLs stay
        ' DBNull instead of becoming String.Empty or Nothing. With no matches the table is
        ' returned empty.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDataTable As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("LogSaphMovel: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand

                sSQL = New StringBuilder
                sSQL.Append(SqlSelect)

                ' Same TOP insertion as in CarregaArray; 0, the default, leaves the query without
                ' a limit.
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'aplica o filtro
                Call MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                Dim oDataAdapter As New SqlDataAdapter(oCmd)
                ' Fill runs the command and reads every row itself, so no reader is left for the
                ' catch below to close.
                oDataAdapter.Fill(oDataTable)
                oDataAdapter.Dispose()

            End Using 'oCmd

        Catch ex As Exception
            oApplicationException = New ApplicationException("Erro durante a carga do data table de LogSaphMovel. ", ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return oDataTable
    End Function

    ''' <summary>
    ''' Método para criar os filtros da query
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="sb"></param>
    ''' <param name="oCmd"></param>
    ''' <param name="bWhere"></param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogSaphMovel, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Each property of the filter that is set adds one condition. The first condition writes
        ' WHERE and sets bWhere, and each later one writes AND, so all conditions must hold
        ' together. bWhere is ByRef, so a caller whose base text already has a WHERE can pass
        ' True. A Nothing filter adds nothing and leaves the query unrestricted. Every condition
        ' names the alias P, so the base text has to give the table that alias.
        If Not Filtro Is Nothing Then

            ' String filters are skipped when empty; in Visual Basic a Nothing string also
            ' compares equal to String.Empty, so Nothing skips too. LIKE gets the value exactly as
            ' given and no wildcards are added, so the caller supplies % or _ for partial matches.
            If Filtro.AparelhoId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.APARELHO_ID LIKE @AparelhoId ")
                ' Each condition has its own parameter name, so any combination of filters can
                ' share one command.
                oCmd.Parameters.AddWithValue("@AparelhoId", Filtro.AparelhoId)
            End If

            If Not Filtro.Cod Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD = @Cod ")
                oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
            End If

            If Not Filtro.CodI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Example: CodI = 10 and CodF = 20 with no other filter set produce WHERE P.COD >=
                ' @CodI AND P.COD <= @CodF, which selects 10 through 20 inclusive.
                sb.Append("	P.COD >= @CodI ")
                oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
            End If

            If Not Filtro.CodF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD <= @CodF ")
                oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
            End If

            If Not Filtro.CodChamado Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            ' Setting both CodChamado and its bounds adds all three conditions; rows must satisfy
            ' every one of them.
            If Not Filtro.CodChamadoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If

            If Not Filtro.CodChamadoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If

            If Not Filtro.CodComando Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_COMANDO = @CodComando ")
                oCmd.Parameters.AddWithValue("@CodComando", Filtro.CodComando.Value)
            End If

            If Not Filtro.CodComandoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_COMANDO >= @CodComandoI ")
                oCmd.Parameters.AddWithValue("@CodComandoI", Filtro.CodComandoI.Value)
            End If

            If Not Filtro.CodComandoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_COMANDO <= @CodComandoF ")
                oCmd.Parameters.AddWithValue("@CodComandoF", Filtro.CodComandoF.Value)
            End If

            ' Date filters compare full DateTime values, so DataClique alone matches one exact
            ' instant; a whole day needs DataCliqueI and DataCliqueF.
            If Not Filtro.DataClique Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE = @DataClique ")
                oCmd.Parameters.AddWithValue("@DataClique", Filtro.DataClique.Value)
            End If

            If Not Filtro.DataCliqueI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE >= @DataCliqueI ")
                oCmd.Parameters.AddWithValue("@DataCliqueI", Filtro.DataCliqueI.Value)
            End If

            If Not Filtro.DataCliqueF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE <= @DataCliqueF ")
                oCmd.Parameters.AddWithValue("@DataCliqueF", Filtro.DataCliqueF.Value)
            End If

            ' The _DEVICE columns have their own equality and range filters, independent of
            ' DATA_CLIQUE and DATA_ENVIO.
            If Not Filtro.DataCliqueDevice Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE_DEVICE = @DataCliqueDevice ")
                oCmd.Parameters.AddWithValue("@DataCliqueDevice", Filtro.DataCliqueDevice.Value)
            End If

            If Not Filtro.DataCliqueDeviceI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE_DEVICE >= @DataCliqueDeviceI ")
                oCmd.Parameters.AddWithValue("@DataCliqueDeviceI", Filtro.DataCliqueDeviceI.Value)
            End If

            If Not Filtro.DataCliqueDeviceF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_CLIQUE_DEVICE <= @DataCliqueDeviceF ")
                oCmd.Parameters.AddWithValue("@DataCliqueDeviceF", Filtro.DataCliqueDeviceF.Value)
            End If

            If Not Filtro.DataEnvio Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO = @DataEnvio ")
                oCmd.Parameters.AddWithValue("@DataEnvio", Filtro.DataEnvio.Value)
            End If

            If Not Filtro.DataEnvioI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO >= @DataEnvioI ")
                oCmd.Parameters.AddWithValue("@DataEnvioI", Filtro.DataEnvioI.Value)
            End If

            If Not Filtro.DataEnvioF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO <= @DataEnvioF ")
                oCmd.Parameters.AddWithValue("@DataEnvioF", Filtro.DataEnvioF.Value)
            End If

            If Not Filtro.DataEnvioDevice Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO_DEVICE = @DataEnvioDevice ")
                oCmd.Parameters.AddWithValue("@DataEnvioDevice", Filtro.DataEnvioDevice.Value)
            End If

            If Not Filtro.DataEnvioDeviceI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO_DEVICE >= @DataEnvioDeviceI ")
                oCmd.Parameters.AddWithValue("@DataEnvioDeviceI", Filtro.DataEnvioDeviceI.Value)
            End If

            If Not Filtro.DataEnvioDeviceF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_ENVIO_DEVICE <= @DataEnvioDeviceF ")
                oCmd.Parameters.AddWithValue("@DataEnvioDeviceF", Filtro.DataEnvioDeviceF.Value)
            End If

            ' EquipeId and TrueId follow the same rules as AparelhoId: skipped when empty, matched
            ' with LIKE as given.
            If Filtro.EquipeId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EQUIPE_ID LIKE @EquipeId ")
                oCmd.Parameters.AddWithValue("@EquipeId", Filtro.EquipeId)
            End If

            If Filtro.TrueId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TRUE_ID LIKE @TrueId ")
                oCmd.Parameters.AddWithValue("@TrueId", Filtro.TrueId)
            End If

        End If 'filtro not nothing
    End Sub

    ''' <summary>
    ''' Builds the column list shared by Carrega, CarregaArray and CarregaDT. The text starts with
    ''' the word SELECT, which the TOP insertion in CarregaArray and CarregaDT depends on. It ends
    ''' with the alias P and a trailing space, which MontaFiltros and the WHERE in Carrega depend
    ''' on.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As New StringBuilder
        ' CarregaDR reads each of these columns by name, so all of them must stay in the list;
        ' their order does not matter to it.
        sSQL.Append("SELECT	APARELHO_ID ")
        sSQL.Append("	,COD ")
        sSQL.Append("	,COD_CHAMADO ")
        sSQL.Append("	,COD_COMANDO ")
        sSQL.Append("	,DATA_CLIQUE ")
        sSQL.Append("	,DATA_CLIQUE_DEVICE ")
        sSQL.Append("	,DATA_ENVIO ")
        sSQL.Append("	,DATA_ENVIO_DEVICE ")
        sSQL.Append("	,EQUIPE_ID ")
        sSQL.Append("	,TRUE_ID ")

        sSQL.Append("FROM	LOG_SAPH_MOVEL P ")
        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into the object's underscore fields; Read must already have
    ''' positioned the reader. NULL string columns become String.Empty and NULL numeric or date
    ''' columns become Nothing. This mirrors Salva, which writes String.Empty and Nothing back as
    ''' NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOLogSaphMovel)

        If Not oDR("APARELHO_ID") Is DBNull.Value Then
            obj._AparelhoId = CType(oDR("APARELHO_ID"), String)
        Else
            obj._AparelhoId = String.Empty
        End If

        If Not oDR("COD") Is DBNull.Value Then
            obj._Cod = CType(oDR("COD"), Int32?)
        Else
            obj._Cod = Nothing
        End If

        If Not oDR("COD_CHAMADO") Is DBNull.Value Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Int32?)
        Else
            obj._CodChamado = Nothing
        End If

        If Not oDR("COD_COMANDO") Is DBNull.Value Then
            obj._CodComando = CType(oDR("COD_COMANDO"), Int32?)
        Else
            obj._CodComando = Nothing
        End If

        If Not oDR("DATA_CLIQUE") Is DBNull.Value Then
            obj._DataClique = CType(oDR("DATA_CLIQUE"), DateTime?)
        Else
            obj._DataClique = Nothing
        End If

        If Not oDR("DATA_CLIQUE_DEVICE") Is DBNull.Value Then
            obj._DataCliqueDevice = CType(oDR("DATA_CLIQUE_DEVICE"), DateTime?)
        Else
            obj._DataCliqueDevice = Nothing
        End If

        If Not oDR("DATA_ENVIO") Is DBNull.Value Then
            obj._DataEnvio = CType(oDR("DATA_ENVIO"), DateTime?)
        Else
            obj._DataEnvio = Nothing
        End If

        If Not oDR("DATA_ENVIO_DEVICE") Is DBNull.Value Then
            obj._DataEnvioDevice = CType(oDR("DATA_ENVIO_DEVICE"), DateTime?)
        Else
            obj._DataEnvioDevice = Nothing
        End If

        If Not oDR("EQUIPE_ID") Is DBNull.Value Then
            obj._EquipeId = CType(oDR("EQUIPE_ID"), String)
        Else
            obj._EquipeId = String.Empty
        End If

        If Not oDR("TRUE_ID") Is DBNull.Value Then
            obj._TrueId = CType(oDR("TRUE_ID"), String)
        Else
            obj._TrueId = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' salva o objeto BOLogSaphMovel usando a instrução SQL INSERT
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Trans"></param>
    Public Shared Sub Salva(ByRef obj As BOLogSaphMovel, Optional ByVal Trans As Object = Nothing)

        ' Inserts when obj._Cod is Nothing and updates the row with that COD otherwise; after an
        ' insert the new key is stored in obj._Cod. Without a caller transaction it opens a
        ' connection, begins its own transaction and commits only after every step has succeeded.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("LogSaphMovel: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' bTransExterna is True when the caller passed a transaction. In that case the commands
            ' run inside it, but this method never commits, rolls back or releases the connection;
            ' that is left to the caller.
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try

            If Not bTransExterna Then
                ' The own transaction spans the INSERT and the identity read below, so both run on
                ' the same connection before the commit.
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                ' The command is always enlisted, because a connection with a pending transaction
                ' rejects commands outside it.
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sSQL = New StringBuilder

                With oCmd

                    ' COD is left out of the insert list because the database assigns it; the
                    ' value is read back after the statement runs.
                    If obj._Cod Is Nothing Then
                        bInsert = True
                        sSQL.Append("INSERT INTO LOG_SAPH_MOVEL( ")
                        sSQL.Append("	APARELHO_ID ")
                        sSQL.Append("	,COD_CHAMADO ")
                        sSQL.Append("	,COD_COMANDO ")
                        sSQL.Append("	,DATA_CLIQUE ")
                        sSQL.Append("	,DATA_CLIQUE_DEVICE ")
                        sSQL.Append("	,DATA_ENVIO ")
                        sSQL.Append("	,DATA_ENVIO_DEVICE ")
                        sSQL.Append("	,EQUIPE_ID ")
                        sSQL.Append("	,TRUE_ID ")

                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@APARELHO_ID ")
                        sSQL.Append("	,@COD_CHAMADO ")
                        sSQL.Append("	,@COD_COMANDO ")
                        sSQL.Append("	,@DATA_CLIQUE ")
                        sSQL.Append("	,@DATA_CLIQUE_DEVICE ")
                        sSQL.Append("	,@DATA_ENVIO ")
                        sSQL.Append("	,@DATA_ENVIO_DEVICE ")
                        sSQL.Append("	,@EQUIPE_ID ")
                        sSQL.Append("	,@TRUE_ID ")

                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE LOG_SAPH_MOVEL SET ")
                        sSQL.Append("	APARELHO_ID = @APARELHO_ID ")
                        sSQL.Append("	,COD_CHAMADO = @COD_CHAMADO ")
                        sSQL.Append("	,COD_COMANDO = @COD_COMANDO ")
                        sSQL.Append("	,DATA_CLIQUE = @DATA_CLIQUE ")
                        sSQL.Append("	,DATA_CLIQUE_DEVICE = @DATA_CLIQUE_DEVICE ")
                        sSQL.Append("	,DATA_ENVIO = @DATA_ENVIO ")
                        sSQL.Append("	,DATA_ENVIO_DEVICE = @DATA_ENVIO_DEVICE ")
                        sSQL.Append("	,EQUIPE_ID = @EQUIPE_ID ")
                        sSQL.Append("	,TRUE_ID = @TRUE_ID ")

                        sSQL.Append("WHERE	COD = @COD ")
                        ' On this branch obj._Cod holds a value, so reading .Value cannot fail.
                        .Parameters.AddWithValue("@COD", obj._Cod.Value)
                    End If

                    ' Empty strings and Nothing values are written as DBNull. Those parameters get
                    ' an explicit SqlDbType, because there is no value to infer the type from.
                    ' Reading the row back through CarregaDR turns these NULLs into String.Empty
                    ' or Nothing again.
                    If obj._AparelhoId <> String.Empty Then
                        .Parameters.AddWithValue("@APARELHO_ID", obj._AparelhoId)
                    Else
                        .Parameters.Add("@APARELHO_ID", SqlDbType.VarChar)
                        .Parameters("@APARELHO_ID").Value = DBNull.Value
                    End If
                    If Not obj._CodChamado Is Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If Not obj._CodComando Is Nothing Then
                        .Parameters.AddWithValue("@COD_COMANDO", obj._CodComando.Value)
                    Else
                        .Parameters.Add("@COD_COMANDO", SqlDbType.Int)
                        .Parameters("@COD_COMANDO").Value = DBNull.Value
                    End If
                    If Not obj._DataClique Is Nothing Then
                        .Parameters.AddWithValue("@DATA_CLIQUE", obj._DataClique.Value)
                    Else
                        .Parameters.Add("@DATA_CLIQUE", SqlDbType.DateTime)
                        .Parameters("@DATA_CLIQUE").Value = DBNull.Value
                    End If
                    If Not obj._DataCliqueDevice Is Nothing Then
                        .Parameters.AddWithValue("@DATA_CLIQUE_DEVICE", obj._DataCliqueDevice.Value)
                    Else
                        .Parameters.Add("@DATA_CLIQUE_DEVICE", SqlDbType.DateTime)
                        .Parameters("@DATA_CLIQUE_DEVICE").Value = DBNull.Value
                    End If
                    If Not obj._DataEnvio Is Nothing Then
                        .Parameters.AddWithValue("@DATA_ENVIO", obj._DataEnvio.Value)
                    Else
                        .Parameters.Add("@DATA_ENVIO", SqlDbType.DateTime)
                        .Parameters("@DATA_ENVIO").Value = DBNull.Value
                    End If
                    If Not obj._DataEnvioDevice Is Nothing Then
                        .Parameters.AddWithValue("@DATA_ENVIO_DEVICE", obj._DataEnvioDevice.Value)
                    Else
                        .Parameters.Add("@DATA_ENVIO_DEVICE", SqlDbType.DateTime)
                        .Parameters("@DATA_ENVIO_DEVICE").Value = DBNull.Value
                    End If
                    If obj._EquipeId <> String.Empty Then
                        .Parameters.AddWithValue("@EQUIPE_ID", obj._EquipeId)
                    Else
                        .Parameters.Add("@EQUIPE_ID", SqlDbType.VarChar)
                        .Parameters("@EQUIPE_ID").Value = DBNull.Value
                    End If
                    If obj._TrueId <> String.Empty Then
                        .Parameters.AddWithValue("@TRUE_ID", obj._TrueId)
                    Else
                        .Parameters.Add("@TRUE_ID", SqlDbType.VarChar)
                        .Parameters("@TRUE_ID").Value = DBNull.Value
                    End If

                    .CommandText = sSQL.ToString

                    'Este bloco obtém o id caso a operação tenha sido INSERT
                    Dim nRetorno As Int32
                    ' ExecuteNonQuery returns the number of affected rows; an UPDATE whose COD has
                    ' no row returns 0.
                    nRetorno = .ExecuteNonQuery()

                    ' Zero rows is reported with the message about a recent change by another
                    ' user. The own transaction is rolled back here and Exit Try skips the commit.
                    ' Finally then releases the connection, and the stored error is thrown after
                    ' End Try. A caller's transaction is not touched here.
                    If nRetorno = 0 Then
                        oApplicationException = New ApplicationException("Este LogSaphMovel foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If Not bTransExterna Then
                            Call Trans.Rollback()
                            Call Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    End If
                End With 'oCmd

                If bInsert Then
                    With oCmd
                        ' The INSERT parameters are cleared because the identity query takes none.
                        ' SELECT @@IDENTITY returns the last identity value generated on this
                        ' connection, read right after the INSERT and before the commit.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        ' Example: if the database assigns 1234, obj._Cod becomes 1234, and a
                        ' later Salva on the same object takes the UPDATE branch.
                        obj._Cod = CInt(.ExecuteScalar)
                    End With
                End If

            End Using 'oCmd

            If Not bTransExterna Then
                Call Trans.Commit()
                Call Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' The error number is compared with the duplicate-key constants to choose a specific
            ' message; any other SQL error gets the generic one.
            If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oApplicationException = New ApplicationException("Este logsaphmovel já está cadastrado no sistema. ", exSql)
            Else
                oApplicationException = New ApplicationException("Erro durante a gravação do logsaphmovel. ", exSql)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' Trans.Connection is Nothing once the transaction has already ended, for example
                ' after the server rolled it back. Rollback is only called while a connection is
                ' still attached.
                If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
                Call Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from inside the catch; the Finally block still runs before the exception
            ' leaves the method.
            Throw oApplicationException

        Catch ex As Exception
            oApplicationException = New ApplicationException("Erro durante a gravação do logsaphmovel. ", ex)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
                Call Trans.Dispose()
                Trans = Nothing
            End If
            Throw oApplicationException

        Finally
            ' After a failed insert the key is reset to Nothing, so the object still counts as new
            ' and a retry runs the INSERT again. Example: identity 1234 is read, then Commit
            ' fails, and _Cod goes from 1234 back to Nothing.
            If bInsert AndAlso oApplicationException IsNot Nothing Then obj._Cod = Nothing
            If Not bTransExterna Then
                Call DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with an error only through Exit Try after a zero-row result; the other failures
        ' were thrown from their catch blocks.
        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If
    End Sub

    Public Shared Sub Remove(ByRef obj As BOLogSaphMovel, Optional ByVal Trans As Object = Nothing)

        ' Deletes the row whose COD is in obj._Cod, inside its own transaction unless the caller
        ' passes one. The affected row count is not inspected, so a COD with no row completes
        ' without error. obj._Cod must hold a value: .Value on Nothing throws
        ' InvalidOperationException, which the general catch wraps as a removal error.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("LogSaphMovel: Erro durante a conexão com o banco de dados. ", ex)
            End Try

        Else
            bTransExterna = True
            oConn = Trans.Connection

        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                ' Enlisted for the same reason as in Salva: the connection has a pending
                ' transaction, either the caller's or the one begun above.
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    sSQL = New StringBuilder
                    sSQL.Append("DELETE FROM LOG_SAPH_MOVEL ")
                    sSQL.Append("WHERE	COD = @COD ")
                    .Parameters.AddWithValue("@COD", obj._Cod.Value)

                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bTransExterna Then
                Call Trans.Commit()
                Call Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSql As SqlException
            ' The dependency error number gets its own message, for a row that other records
            ' depend on; any other SQL error gets the generic one.
            If exSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oApplicationException = New ApplicationException("Este logsaphmovel não pode ser removido porque outros objetos dependem dele.", exSql)
            Else
                oApplicationException = New ApplicationException("Erro durante a remoção do logsaphmovel. ", exSql)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' Same guard as in Salva: a transaction that has already ended has no connection
                ' and is not rolled back again.
                If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
                Call Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oApplicationException = New ApplicationException("Erro durante a remoção do logsaphmovel. ", ex)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Call Trans.Rollback()
                Call Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Unlike Salva, errors here are stored in the catch blocks and thrown only after this
        ' release.
        If Not bTransExterna Then
            Call DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

    End Sub

    Public Shared Sub MenorMaior(ByRef MenorCod As System.Nullable(Of Integer), ByRef MaiorCod As System.Nullable(Of Integer))
        ' Returns through the ByRef arguments the smallest and largest COD in the whole table,
        ' with no filter, always on its own connection. Its error messages come from ML.Valor text
        ' keys instead of literals.
        Dim oConn As SqlConnection = Nothing
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)
        End Try

        Try

            ' Both outputs are reset first, so the caller never keeps values from before the call,
            ' even when the query fails.
            MenorCod = Nothing
            MaiorCod = Nothing

            Using oCmd As New SqlCommand("SELECT min(COD), max(COD) from LOG_SAPH_MOVEL", oConn)
                oDR = oCmd.ExecuteReader
                If oDR.Read() Then
                    ' MIN and MAX over an empty table return one row of NULLs, so both outputs
                    ' stay Nothing. Example: CODs 3, 7 and 12 give 3 and 12.
                    If oDR(0) IsNot DBNull.Value Then
                        MenorCod = CType(oDR(0), Integer?)
                    End If
                    If oDR(1) IsNot DBNull.Value Then
                        MaiorCod = CType(oDR(1), Integer?)
                    End If
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)

        End Try

        Call DBControl.ReleaseDBConnection(oConn)

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If
    End Sub

    Public Shared Function Conta(ByVal Filtro As FiltroLogSaphMovel) As Integer
        ' Counts the rows that the same filter would return in CarregaArray. The COUNT base also
        ' names the table P, so MontaFiltros applies unchanged. It takes no transaction and always
        ' uses its own connection.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim nRetorno As Integer

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)
        End Try


        Try

            Using oCmd As New SqlCommand

                sSQL = New StringBuilder

                sSQL.Append("SELECT COUNT(*) FROM LOG_SAPH_MOVEL P ")

                'aplica o filtro
                Call MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn

                ' ExecuteScalar returns Object, which is converted to Integer on assignment;
                ' COUNT(*) always yields one row, so no matches give 0.
                nRetorno = oCmd.ExecuteScalar

            End Using 'oCmd

        Catch ex As Exception
            oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)
        End Try

        Call DBControl.ReleaseDBConnection(oConn)


        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return nRetorno
    End Function

    Public Shared Function RemoveComFiltro(ByVal Filtro As FiltroLogSaphMovel) As Integer
        ' Deletes every row matching the filter and returns how many were deleted. It uses its own
        ' connection and no transaction parameter.
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim nRetorno As Integer

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)
        End Try

        Try

            Using oCmd As New SqlCommand

                sSQL = New StringBuilder

                ' The T-SQL form DELETE ... FROM ... AS P gives the table the alias P that
                ' MontaFiltros writes, so the conditions used for reading also work here. With a
                ' Nothing filter, or one with nothing set, no WHERE is added and every row of the
                ' table is deleted.
                sSQL.Append("DELETE FROM LOG_SAPH_MOVEL FROM LOG_SAPH_MOVEL AS P ")

                'aplica o filtro
                Call MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn

                ' Runs as a single statement without an explicit transaction; the affected row
                ' count from ExecuteNonQuery is the value returned.
                nRetorno = oCmd.ExecuteNonQuery()

            End Using 'oCmd

        Catch ex As Exception
            oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOG_SAPH_MOVELSingular")), ex)
        End Try

        Call DBControl.ReleaseDBConnection(oConn)

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return nRetorno
    End Function
End Class
