' Reads, lists, saves and deletes rows of the GPS_REFERENCIAS table through ADO.NET, mapping each
' row to a BOGpsReferencia object, a list item, an array or a DataTable. Every public method
' follows the same pattern: take the connection from the optional transaction object or obtain one
' from DBControl when none is given, build parameterized SQL, run it, hold any failure in
' oException, release only a connection it obtained itself, and then throw the wrapped error. The
' read paths share SqlSelect for the column list and CarregaDR for the row-to-object mapping,
' while the filtered reads share MontaFiltros, which appends WHERE/AND conditions and their
' parameters to the same command. Option Strict Off is what allows the late-bound calls on Trans,
' oList and oExceptionList, which are typed only as Object.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia


''' <summary>
''' Every method is Shared, so the class is used without an instance and no method keeps state
''' between calls; connections and transactions live only in locals or in the caller's Trans.
''' </summary>
Public Class DBGpsReferencia
    Friend BOGpsReferencia As Object

#Region "Carrega"

#Region "Carrega com base no objeto utilizando SP de LEITURA"
    ''' <summary>
    ''' Loads the row whose COD equals Cod into obj and returns True, or returns False and leaves
    ''' obj unchanged when no row matches. When Trans is given it must expose a Connection and be a
    ''' SqlTransaction; that connection stays the caller's and is not released here.
    ''' </summary>
    Shared Function Carrega(ByRef obj As BOGpsReferencia, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bSuccess As Boolean = False

        ' --> controle de transação
        If Trans Is Nothing Then
            ' A connection failure is thrown at once, since there is nothing yet to release.
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GpsReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' --> com transação
            con = CType(Trans.Connection, SqlConnection)
        End If

        ' Errors from here on are held in oException rather than thrown, so the connection release
        ' below always runs first.
        Try

            cmdSQL = New StringBuilder
            cmdSQL.Append(SqlSelect())
            ' SqlSelect ends with a space after the alias P, so the WHERE clause can be appended
            ' directly.
            cmdSQL.Append("WHERE  COD = @COD ")

            Using cmd As SqlCommand = New SqlCommand(cmdSQL.ToString, con)

                ' --> corrige os parametros
                cmd.Parameters.AddWithValue("@COD", Cod)

                ' --> inclui transação
                If Not Trans Is Nothing Then
                    ' A command on a connection with an open transaction must be enlisted in it,
                    ' otherwise ADO.NET refuses to execute it.
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = cmd.ExecuteReader()

                ' Only the first row is read; COD is expected to identify a single row.
                If dr.Read Then
                    bSuccess = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open if the failure happened during Read or CarregaDR, so it
            ' is closed before the connection is released.
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do GpsReferencia. ", ex) ' rethrow
        End Try

        ' --> controle de transacao
        If Trans Is Nothing Then
            ' Runs after a failure too, because the catch block only records the error.
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

        Return bSuccess
    End Function
#End Region
#Region "Carrega com base na AK1"
    ''' <summary>
    ''' Same flow as Carrega but matching DESCRICAO by equality, not LIKE. With no As clause the
    ''' declared return type is Object, so callers receive the Boolean boxed. If several rows share
    ''' the description only the first one returned is loaded, and no ORDER BY fixes which one that
    ''' is.
    ''' </summary>
    Shared Function CarregaAK1(ByRef obj As BOGpsReferencia, ByVal Descricao As String, Optional ByVal Trans As Object = Nothing)
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bSuccess As Boolean = False

        ' --> controle de transação
        If Trans Is Nothing Then
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GpsReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' --> com transação
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using cmd As New SqlCommand
                cmdSQL = New StringBuilder
                cmdSQL.Append(SqlSelect())
                cmdSQL.Append("WHERE  DESCRICAO = @DESCRICAO ")

                ' --> corrige os parametros
                cmd.Parameters.AddWithValue("@DESCRICAO", Descricao)

                ' --> prepara comando
                cmd.CommandText = cmdSQL.ToString
                cmd.Connection = con

                ' --> inclui transação
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = cmd.ExecuteReader()

                If dr.Read Then
                    bSuccess = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' Clearing dr means a later failure inside the Using block passes Nothing to
                ' FechaDataReader instead of the closed reader.
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do GpsReferencia. ", ex) ' rethrow
        End Try

        ' --> controle de transacao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

        Return bSuccess
    End Function
#End Region
#Region "Carrega uma lista"
    ''' <summary>
    ''' Fills oList with code/description pairs from GPS_REFERENCIAS ordered by description,
    ''' applying Filtro and leaving out every code held as Value in oExceptionList. oList and
    ''' oExceptionList are late-bound and must expose an Items collection; a Nothing or empty
    ''' oExceptionList adds no exclusion, and nMaxReg of zero or less means no row limit.
    ''' </summary>
    Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGpsReferencia, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' --> controle de transação
        If Trans Is Nothing Then
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GpsReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' --> com transação
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using cmd As New SqlCommand
                cmdSQL = New StringBuilder
                cmdSQL.Append("SELECT" & vbTab)
                ' With nMaxReg = 25 the statement starts "SELECT<tab>TOP 25 COD, DESCRICAO"; TOP
                ' is applied after ORDER BY, so it keeps the first 25 descriptions.
                If nMaxReg > 0 Then cmdSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                cmdSQL.Append("COD, DESCRICAO ")
                ' The alias P is required because MontaFiltros prefixes every column with P.
                cmdSQL.Append("FROM" & vbTab & "GPS_REFERENCIAS AS P ")

                ' --> monta filtros
                MontaFiltros(Filtro, cmdSQL, cmd, bWhere)

                ' --> trata a lista de excecao 
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    ' bWhere carries over from MontaFiltros, so the exclusion is joined with AND
                    ' when a filter has already opened the WHERE clause.
                    If Not bWhere Then
                        cmdSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        cmdSQL.Append(" AND ")
                    End If

                    cmdSQL.Append(" COD NOT IN ( ")

                    ' --> cria lista de exceção
                    Dim items As New StringBuilder
                    ' Each excluded code gets its own parameter, @EXC0, @EXC1 and so on, so two
                    ' items give " COD NOT IN ( @EXC0,@EXC1 ) " and no value is concatenated into
                    ' the SQL text.
                    Dim nIndex As Integer = 0
                    ' Items are cast to SyleNia.ListItem; any other item type makes the loop fail
                    ' and the whole call is reported as a load error.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If items.Length > 0 Then items.Append(",")
                        items.Append("@EXC" & nIndex.ToString)
                        cmd.Parameters.AddWithValue("@EXC" & nIndex.ToString, oItem.Value)
                        nIndex += 1
                    Next

                    ' --> adiciona lista de exceção a construção do sql
                    cmdSQL.Append(items.ToString)
                    cmdSQL.Append(" ) ")
                End If

                ' Ordinal 2 sorts by DESCRICAO, the second selected column.
                cmdSQL.Append("ORDER BY 2 ")

                ' --> prepara comando
                cmd.CommandText = cmdSQL.ToString
                cmd.Connection = con

                ' --> inclui transação
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = cmd.ExecuteReader()
                Console.WriteLine("Executei pesquisa referências")
                ' The list is cleared only after the query has executed, so on failure it keeps
                ' its previous items.
                oList.Items.Clear()
                While dr.Read
                    ' Column 1 is DESCRICAO and column 0 is COD, passed to ListItem in that order,
                    ' description first and code second; the exclusion logic above reads the code
                    ' back from Value.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr(1)), CStr(dr(0))))
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do GpsReferencia. ", ex) ' rethrow
        End Try

        ' --> controle de transacao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

    End Sub
#End Region
#Region "Carrega um array"
    ''' <summary>
    ''' Returns every row matching Filtro as a BOGpsReferencia array, at most nMaxReg rows when it
    ''' is positive; with no match the array is empty, not Nothing.
    ''' </summary>
    Shared Function CarregaArray(ByVal Filtro As FiltroGpsReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGpsReferencia()
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList()
        Dim obj As BOGpsReferencia

        ' --> controle de transação
        If Trans Is Nothing Then
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GpsReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' --> com transação
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using cmd As New SqlCommand
                cmdSQL = New StringBuilder
                cmdSQL.Append(SqlSelect())

                ' --> se existir um numero max aplica
                If nMaxReg > 0 Then
                    ' Replace touches every "SELECT" in the builder, and at this point only
                    ' SqlSelect's text is there, so nMaxReg = 10 gives "SELECT TOP 10<tab>COD
                    ' ...". No ORDER BY is added, so which rows fall inside the limit is left to
                    ' the server.
                    cmdSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' --> monta filtros
                MontaFiltros(Filtro, cmdSQL, cmd, bWhere)

                ' --> prepara comando
                cmd.CommandText = cmdSQL.ToString
                cmd.Connection = con

                ' --> inclui transação
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = cmd.ExecuteReader()

                While dr.Read
                    ' A new object per row; reusing one would fill the array with references to
                    ' the last row.
                    obj = New BOGpsReferencia()
                    CarregaDR(dr, obj)
                    arr.Add(obj)
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oException = New ApplicationException("Erro durante a carga do array de GpsReferencia. ", ex) ' rethrow
        End Try

        ' --> controle de transacao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

        ' Passing the element type to ToArray builds a typed array rather than an Object array.
        Return CType(arr.ToArray(GetType(BOGpsReferencia)), BOGpsReferencia())
    End Function
#End Region
#Region "Carrega um datatable"
    ''' <summary>
    ''' Same query as CarregaArray but returned as a DataTable whose columns are those of SqlSelect;
    ''' there is no reader, so the catch block has nothing to close.
    ''' </summary>
    Shared Function CarregaDT(ByVal Filtro As FiltroGpsReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dt As DataTable = New DataTable
        Dim bWhere As Boolean = False

        ' --> controle de transação
        If Trans Is Nothing Then
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GpsReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' --> com transação
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using cmd As New SqlCommand
                cmdSQL = New StringBuilder
                cmdSQL.Append(SqlSelect())
                ' --> se existir um numero max aplica
                If nMaxReg > 0 Then
                    cmdSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' --> monta filtros
                MontaFiltros(Filtro, cmdSQL, cmd, bWhere)

                ' --> prepara comando
                cmd.CommandText = cmdSQL.ToString
                cmd.Connection = con

                ' --> inclui transação
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                Dim da As New SqlDataAdapter(cmd)
                ' Fill opens and closes the connection itself only when it finds it closed; an
                ' already open connection stays open.
                da.Fill(dt)
                da.Dispose()
            End Using

        Catch ex As Exception
            oException = New ApplicationException("Erro durante a carga do data table de GpsReferencia. ", ex) ' rethrow
        End Try

        ' --> controle de transacao
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

        Return dt
    End Function
#End Region
#Region "Filtro"
    Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroGpsReferencia, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Exit Sub

        ' --> COD
        If Filtro.Cod.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD = @Cod ")
            oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
        End If


        ' CodI and CodF are inclusive bounds on COD and can be combined with each other and with
        ' Cod.
        If Filtro.CodI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD >= @CodI ")
            oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
        End If

        If Filtro.CodF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD <= @CodF ")
            oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
        End If

        ' --> COMENTARIO
        If Filtro.Comentario <> String.Empty Then
            ' In VB a Nothing string compares equal to String.Empty, so a Nothing or empty
            ' Comentario both skip this condition.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE unchanged; no wildcards are added here, so callers must
            ' include % or _ themselves for partial matches.
            sb.Append(vbTab & "P.COMENTARIO LIKE @Comentario ")
            oCmd.Parameters.AddWithValue("@Comentario", Filtro.Comentario)
        End If


        ' --> DATA_HORA
        If Filtro.DataHora.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATA_HORA = @DataHora ")
            oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
        End If


        ' DataHoraI and DataHoraF are inclusive bounds on DATA_HORA, while DataHoraMaiorQue below
        ' is a strict lower bound.
        If Filtro.DataHoraI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATA_HORA >= @DataHoraI ")
            oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
        End If

        If Filtro.DataHoraF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATA_HORA <= @DataHoraF ")
            oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
        End If

        ' --> DESCRICAO
        If Filtro.Descricao <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DESCRICAO LIKE @Descricao ")
            oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
        End If


        ' --> DATA_HORA
        If Filtro.DataHoraMaiorQue.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DATA_HORA > @DataHoraMaiorQue ")
            oCmd.Parameters.AddWithValue("@DataHoraMaiorQue", Filtro.DataHoraMaiorQue.Value)
        End If
    End Sub
#End Region
#Region "Le do Banco de Dados"
    ''' <summary>
    ''' The column names here must match those read by name in CarregaDR, and the single "SELECT"
    ''' word is what CarregaArray and CarregaDT replace to insert TOP.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT" & vbTab & "COD ")
        sb.Append(vbTab & ",COMENTARIO ")
        sb.Append(vbTab & ",DATA_HORA ")
        sb.Append(vbTab & ",DESCRICAO ")
        sb.Append(vbTab & ",INFO_GPS ")
        sb.Append("FROM" & vbTab & "GPS_REFERENCIAS P ")

        Return sb.ToString
    End Function
    ' --> carrega dados de um datareader
    Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOGpsReferencia)

        ' Columns are read by name, so their order in SqlSelect does not matter. A NULL code or
        ' date becomes an empty nullable, and a NULL COMENTARIO or DESCRICAO becomes String.Empty,
        ' which Salva writes back as NULL, so a load followed by a save keeps NULLs as NULL.
        If oDR.Item("COD") IsNot DBNull.Value Then
            obj._Cod = oDR.Item("COD")
        Else
            obj._Cod = Nothing
        End If

        If oDR.Item("COMENTARIO") IsNot DBNull.Value Then
            obj._Comentario = oDR.Item("COMENTARIO")
        Else
            obj._Comentario = String.Empty
        End If

        If oDR.Item("DATA_HORA") IsNot DBNull.Value Then
            obj._DataHora = oDR.Item("DATA_HORA")
        Else
            obj._DataHora = Nothing
        End If

        If oDR.Item("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = oDR.Item("DESCRICAO")
        Else
            obj._Descricao = String.Empty
        End If

        If oDR.Item("INFO_GPS") IsNot DBNull.Value Then
            ' BOInfoGPS.Deserialize is the counterpart of the BOInfoGPS.Serialize call in Salva.
            obj._InfoGPS = BOInfoGPS.Deserialize(oDR.Item("INFO_GPS"))
        Else
            obj._InfoGPS = Nothing
        End If

    End Sub
#End Region
#End Region
#Region "Salva"
    ''' <summary>
    ''' Inserts obj when _Cod has no value and otherwise updates the row with that COD; after an
    ''' insert obj._Cod holds the new identity. Without Trans it begins and owns its own
    ''' transaction, committing on success and rolling back on any failure; with Trans it only
    ''' enlists the commands and leaves commit or rollback to the caller. Any failure ends in a
    ''' thrown ApplicationException.
    ''' </summary>
    Shared Sub Salva(ByRef obj As BOGpsReferencia, Optional ByVal Trans As Object = Nothing)
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bNewObject As Boolean

        ' --> controle de transação
        If Trans Is Nothing Then
            ' bExternalTrans is set False when no transaction was passed in and True when
            ' one was. Every "Not bExternalTrans" branch below is the path where this method
            ' owns both the connection and the transaction it begins.
            bExternalTrans = False
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GPSReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try

            ' --> controle de transacao
            If Not bExternalTrans Then Trans = con.BeginTransaction

            ' The transaction is begun before the command exists so the command can be enlisted in
            ' it; both the write and the identity query run inside it.
            Using cmd As New SqlCommand
                cmd.Connection = con
                cmd.Transaction = CType(Trans, SqlTransaction)

                ' --> monta comando de insert / update
                cmdSQL = New StringBuilder

                With cmd
                    If Not obj._Cod.HasValue Then
                        bNewObject = True

                        cmdSQL.Append("INSERT INTO GPS_REFERENCIAS( ")
                        cmdSQL.Append(vbTab & "COMENTARIO ")
                        cmdSQL.Append(vbTab & ",DATA_HORA ")
                        cmdSQL.Append(vbTab & ",DESCRICAO ")
                        cmdSQL.Append(vbTab & ",INFO_GPS ")
                        cmdSQL.Append(") VALUES ( ")
                        cmdSQL.Append(vbTab & "@COMENTARIO ")
                        cmdSQL.Append(vbTab & ",@DATA_HORA ")
                        cmdSQL.Append(vbTab & ",@DESCRICAO ")
                        cmdSQL.Append(vbTab & ",@INFO_GPS ")
                        cmdSQL.Append(") ")

                    Else
                        cmdSQL.Append("UPDATE GPS_REFERENCIAS SET ")
                        cmdSQL.Append(vbTab & "COMENTARIO = @COMENTARIO ")
                        cmdSQL.Append(vbTab & ",DATA_HORA = @DATA_HORA ")
                        cmdSQL.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                        cmdSQL.Append(vbTab & ",INFO_GPS = @INFO_GPS ")
                        cmdSQL.Append("WHERE" & vbTab & "COD = @COD ")
                        .Parameters.AddWithValue("@COD", obj._Cod.Value)
                    End If


                    ' Empty or Nothing text is stored as NULL; the explicit SqlDbType gives the
                    ' parameter a type, since a DBNull value alone carries none.
                    If obj._Comentario <> String.Empty Then
                        .Parameters.AddWithValue("@COMENTARIO", obj._Comentario)
                    Else
                        .Parameters.Add("@COMENTARIO", SqlDbType.VarChar)
                        .Parameters("@COMENTARIO").Value = System.DBNull.Value
                    End If

                    If obj._DataHora.HasValue Then
                        .Parameters.AddWithValue("@DATA_HORA", obj._DataHora.Value)
                    Else
                        .Parameters.Add("@DATA_HORA", SqlDbType.DateTime)
                        .Parameters("@DATA_HORA").Value = System.DBNull.Value
                    End If

                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = System.DBNull.Value
                    End If

                    If obj._InfoGPS IsNot Nothing Then
                        .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS))
                    Else
                        .Parameters.Add("@INFO_GPS", SqlDbType.VarChar)
                        .Parameters("@INFO_GPS").Value = System.DBNull.Value
                    End If


                    .CommandText = cmdSQL.ToString
                    ' Zero affected rows occurs on the update path when no row has this COD, for
                    ' example after another user deleted it, and the message reports it as a
                    ' concurrent change. The owned transaction is rolled back here because the
                    ' jump below bypasses the catch blocks.
                    If .ExecuteNonQuery() = 0 Then
                        oException = New ApplicationException("Esta referência foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")

                        ' --> controle de transação
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        ' The label sits at the end of the Try block, so the jump leaves it
                        ' normally: Finally clears a new object's code and releases the
                        ' connection, then exeExit throws oException.
                        GoTo exeExceptionHandler
                    End If
                End With

                ' Parameters are cleared and @@IDENTITY is read on the same connection and
                ' transaction, before the commit.
                If bNewObject Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._Cod = CInt(cmd.ExecuteScalar)
                End If
            End Using

            ' --> controle de transação
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Success jumps past the label, so exeExit finds oException empty and the method
            ' returns normally.
            GoTo exeExit

exeExceptionHandler:

        Catch sqlex As SqlException
            ' These two error numbers get the duplicate-description message; any other server
            ' error gets the generic one.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oException = New ApplicationException("Esta descrição já está cadastrada no sistema. Não pode haver repetição entre descrição ", sqlex)
            Else
                oException = New ApplicationException("Erro durante a gravação do gpsreferencia. ", sqlex) ' rethrow
            End If

            ' --> controle de transação
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has been committed or
                ' rolled back, so the check avoids rolling back a finished transaction.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally before the exception leaves the method.
            Throw oException
        Catch ex As Exception
            oException = New ApplicationException("Erro durante a gravação do gpsreferencia. ", ex) ' rethrow

            ' --> controle de transação
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oException
        Finally
            ' A failed insert gets its code cleared again, even if the identity was already read,
            ' so the object still counts as new and a retry inserts instead of updating; this
            ' covers the zero-row path and both catch blocks.
            If bNewObject AndAlso oException IsNot Nothing Then obj._Cod = Nothing

            ' --> controle de transacao
            If Not bExternalTrans Then
                ' Only a connection obtained by this method is released; a caller's connection
                ' stays open with its transaction.
                DBControl.ReleaseDBConnection(con)
            End If

        End Try

' Reached only through the GoTo statements, since both catch blocks throw; oException is set here
' only on the zero-row path.
exeExit:

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If

    End Sub
#End Region
#Region "Remove"
    ''' <summary>
    ''' Deletes the row whose COD equals obj._Cod under the same transaction ownership rules as
    ''' Salva. obj._Cod must have a value, otherwise reading .Value fails and is reported as a
    ''' removal error; the affected-row count is not checked, so a code that matches no row
    ''' completes without error, and obj itself is not changed.
    ''' </summary>
    Shared Sub Remove(ByRef obj As BOGpsReferencia, Optional ByVal Trans As Object = Nothing)
        Dim con As SqlConnection = Nothing
        Dim cmdSQL As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        ' --> controle de transação
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                con = DBControl.GetDBConnection(eDatabases.GPS)
            Catch ex As Exception
                ' --> retorna excessão amigável
                Throw New ApplicationException("GPSReferencia: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            con = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' --> controle de transacao
            If Not bExternalTrans Then Trans = con.BeginTransaction

            Using cmd As New SqlCommand
                cmd.Connection = con
                cmd.Transaction = CType(Trans, SqlTransaction)

                With cmd
                    ' --> monta comando de delete
                    cmdSQL = New StringBuilder
                    cmdSQL.Append("DELETE FROM GPS_REFERENCIAS ")
                    cmdSQL.Append("WHERE" & vbTab & "COD = @COD ")

                    .Parameters.AddWithValue("@COD", obj._Cod.Value)

                    .CommandText = cmdSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            ' --> controle de transação
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects the message saying other records depend on this one;
            ' every other server error gets the generic message.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException("Esta referência não pode ser removido porque outros objetos dependem dele.", sqlex)
            Else
                oException = New ApplicationException("Erro durante a remoção do gpsreferencia. ", sqlex) ' rethrow
            End If
            ' --> controle de transação
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oException = New ApplicationException("Erro durante a remoção do gpsreferencia. ", ex)
            ' --> controle de transação
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' --> controle de transação
        If Not bExternalTrans Then
            ' Runs on success and failure alike, because neither catch block throws; the recorded
            ' error is thrown only after the release.
            DBControl.ReleaseDBConnection(con)
        End If

        ' --> gera excessão se algo de errado ocorreu
        If Not oException Is Nothing Then
            Throw oException
        End If
    End Sub
#End Region
End Class
