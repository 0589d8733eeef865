' Reads and writes rows of the TORVILIA_CID10 table. It loads one row into a BOTorviliaCid10 by
' key or by COD_CID10, fills list controls with COD_CID10/DESCRICAO pairs joined from CID10,
' returns filtered arrays, and inserts, updates or deletes rows. Every public method takes an
' optional Trans. Without one, it gets its own connection from DBControl and releases it at the
' end; with one, it runs on Trans.Connection and leaves that connection alone. SqlSelect supplies
' the shared column list, MontaFiltros appends the conditions and their parameters, and CarregaDR
' copies a reader row into the object's fields by column name. Failures are wrapped in
' ApplicationException with texts from ML.Valor, and are thrown only after the connection has been
' handled.
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia

Namespace Torvilia
''' <summary>
''' Every member is Shared and the class has no fields, so each call works only with the connection
''' or transaction it opens or is given.
''' </summary>
Public Class DBTorviliaCid10

#Region "Carrega"
    ''' <summary>
    ''' Fills obj from the row whose COD_TORVILIA_CID10 equals CodTorviliaCid10 and returns True.
    ''' When no row matches it returns False and leaves obj as it was.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTorviliaCid10, ByVal CodTorviliaCid10 As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing
        Dim bLoad As Boolean = False

        ' Without a caller transaction this call owns the connection. A failure to get one is
        ' wrapped and thrown at once, because nothing has been opened yet that would need
        ' releasing.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            ' The connection belongs to the caller's transaction, so the release at the end of the
            ' method is skipped for it.
            Conn = Trans.Connection
        End If

        Try
            sSql = New StringBuilder
            sSql.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE clause can be
            ' appended directly.
            sSql.Append("WHERE  COD_TORVILIA_CID10 = @COD_TORVILIA_CID10 ")

            Using Cmd As New SqlCommand(sSql.ToString, Conn)
                Cmd.Parameters.AddWithValue("@COD_TORVILIA_CID10", CodTorviliaCid10)
                If Not Trans Is Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in that transaction, so Trans
                    ' must be attached whenever it is given.
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                ' Only the first row is read. The key lookup expects at most one row.
                If Dr.Read Then
                    bLoad = True
                    CarregaDR(Dr, obj)
                End If
                Dr.Close()
            End Using
        Catch ex As Exception
            ' Dr is passed whether or not ExecuteReader got as far as assigning it, so the reader
            ' is handled on both early and late failures.
            Call DBControl.FechaDataReader(Dr)
            ' The error is stored rather than thrown so that the connection release below still
            ' runs. It is rethrown only after that release.
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If

        Return bLoad
    End Function

    ''' <summary>
    ''' Works like Carrega but matches on COD_CID10. If several rows share that code, only the first
    ''' one the server returns fills obj. The query has no ORDER BY, so which row that is depends on
    ''' the server.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTorviliaCid10, ByVal CodCid10 As Integer, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing
        Dim bLoad As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                sSql.Append("WHERE  COD_CID10 = @CodCid10 ")

                Cmd.Parameters.AddWithValue("@CodCid10", CodCid10)
                Cmd.CommandText = sSql.ToString
                Cmd.Connection = Conn
                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                If Dr.Read Then
                    bLoad = True
                    CarregaDR(Dr, obj)
                End If
                Dr.Close()
                ' Clearing Dr after Close means the catch handler gets Nothing instead of a closed
                ' reader if anything fails before the Using block ends.
                Dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(Dr)
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If

        Return bLoad
    End Function

    ''' <summary>
    ''' Replaces the items of oList with the CID10 codes linked to IdEspecialidade, sorted by
    ''' description. oList is late-bound and must expose Items with Clear and Add that accept a
    ''' ListItem.
    ''' </summary>
    Public Shared Sub CarregaListaIdEspecialidade(ByVal oList As Object, ByVal IdEspecialidade As Guid, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            ' The caller owns this connection, so it is not released at the end of the method.
            Conn = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT C.COD_CID10, C.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_CID10 AS P ")
                sSql.Append(" INNER JOIN CID10 C  ON P.COD_CID10 = C.COD_CID10 ")
                sSql.Append("WHERE P.ID_ESPECIALIDADE = @IdEspecialidade ")
                sSql.Append("ORDER BY C.DESCRICAO ")

                Cmd.Parameters.AddWithValue("@IdEspecialidade", IdEspecialidade)
                Cmd.CommandText = sSql.ToString
                Cmd.Connection = Conn
                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                ' The list is cleared only after the query has run. If ExecuteReader fails, the
                ' old items stay; if reading fails midway, the list keeps the items added so far.
                oList.Items.Clear()
                Do While Dr.Read
                    ' The columns are read by position: index 1 is C.DESCRICAO, used as the text,
                    ' and index 0 is C.COD_CID10, used as the value. Reordering the SELECT swaps
                    ' them.
                    oList.Items.Add(New ListItem(Dr(1).ToString, Dr(0)))
                Loop
                Dr.Close()
                Dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(Dr)
            ' The ML.Valor key here is the list-loading message, so list failures read differently
            ' from single-row load failures.
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
    End Sub

    ''' <summary>
    ''' Same as CarregaListaIdEspecialidade, but the linked rows are chosen by ID_HABILITACAO.
    ''' </summary>
    Public Shared Sub CarregaListaIdHabilitacao(ByVal oList As Object, ByVal IdHabilitacao As Guid, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT C.COD_CID10, C.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_CID10 AS P ")
                sSql.Append(" INNER JOIN CID10 C  ON P.COD_CID10 = C.COD_CID10 ")
                sSql.Append("WHERE P.ID_HABILITACAO = @IdHabilitacao ")
                sSql.Append("ORDER BY C.DESCRICAO ")

                Cmd.Parameters.AddWithValue("@IdHabilitacao", IdHabilitacao)
                Cmd.CommandText = sSql.ToString
                Cmd.Connection = Conn
                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                oList.Items.Clear()
                Do While Dr.Read
                    ' Index 1 gives the item text (DESCRICAO) and index 0 the value (COD_CID10),
                    ' matching the SELECT order above.
                    oList.Items.Add(New ListItem(Dr(1).ToString, Dr(0)))
                Loop
                Dr.Close()
                Dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(Dr)
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
    End Sub

    ''' <summary>
    ''' Same as CarregaListaIdEspecialidade, but the linked rows are chosen by ID_HABILITACAO_GRUPO.
    ''' </summary>
    Public Shared Sub CarregaListaIdHabilitacaoGrupo(ByVal oList As Object, ByVal IdHabilitacaoGrupo As Guid, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT C.COD_CID10, C.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_CID10 AS P ")
                sSql.Append(" INNER JOIN CID10 C  ON P.COD_CID10 = C.COD_CID10 ")
                sSql.Append("WHERE P.ID_HABILITACAO_GRUPO = @IdHabilitacaoGrupo ")
                sSql.Append("ORDER BY C.DESCRICAO ")

                Cmd.Parameters.AddWithValue("@IdHabilitacaoGrupo", IdHabilitacaoGrupo)
                Cmd.CommandText = sSql.ToString
                Cmd.Connection = Conn
                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                oList.Items.Clear()
                Do While Dr.Read
                    ' Text and value come from column positions 1 and 0, so this loop depends on
                    ' the SELECT listing COD_CID10 first.
                    oList.Items.Add(New ListItem(Dr(1).ToString, Dr(0)))
                Loop
                Dr.Close()
                Dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(Dr)
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
    End Sub
#End Region

#Region "CarregaArray"
    ''' <summary>
    ''' Returns every row that matches the filter, in the order the server returns them, since no
    ''' ORDER BY is added. A Filtro of Nothing adds no conditions. When nothing matches, the result
    ''' is a zero-length array rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaCid10, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaCid10()
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim Dr As SqlDataReader = Nothing
        ' bFirst starts False because SqlSelect has no WHERE clause, so the first condition
        ' MontaFiltros adds must open one.
        Dim bFirst As Boolean = False
        Dim arrList As New ArrayList
        Dim obj As BOTorviliaCid10

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using Cmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' The limit is spliced into the text before MontaFiltros runs, so the builder
                    ' still holds only SqlSelect's single SELECT keyword. With nMaxReg = 50 the
                    ' statement starts "SELECT TOP 50 P.COD_TORVILIA_CID10". A value of 0 or below
                    ' means no limit.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' MontaFiltros appends the conditions to sSql and their parameters to Cmd in one
                ' pass, so the text and the parameter list stay in step.
                MontaFiltros(Filtro, sSql, Cmd, bFirst)
                Cmd.CommandText = sSql.ToString
                Cmd.Connection = Conn
                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                Dr = Cmd.ExecuteReader
                Do While Dr.Read
                    obj = New BOTorviliaCid10
                    ' A new object is created for each row so the array elements do not share
                    ' state.
                    CarregaDR(Dr, obj)
                    arrList.Add(obj)
                Loop
                Dr.Close()
                Dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(Dr)
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
        End Try
        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(Conn)
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If

        ' ArrayList.ToArray with a Type builds a BOTorviliaCid10 array rather than an Object
        ' array, which the declared return type requires.
        Return arrList.ToArray(GetType(BOTorviliaCid10))
    End Function
#End Region

#Region "Metodos Compartilhados"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaCid10, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            With Filtro
                If .CodTorviliaCid10.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_TORVILIA_CID10 = @CodTorviliaCid10 ")
                    ' The parameter names are fixed, so this helper can be applied to a given
                    ' command only once without duplicating parameters.
                    oCmd.Parameters.AddWithValue("@CodTorviliaCid10", .CodTorviliaCid10.Value)
                End If
                If .CodCid10.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CID10 = @CodCid10 ")
                    oCmd.Parameters.AddWithValue("@CodCid10", .CodCid10.Value)
                End If
                If .IdEspecialidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_ESPECIALIDADE = @IdEspecialidade ")
                    oCmd.Parameters.AddWithValue("@IdEspecialidade", .IdEspecialidade.Value)
                End If
                If .IdHabilitacao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_HABILITACAO = @IdHabilitacao ")
                    oCmd.Parameters.AddWithValue("@IdHabilitacao", .IdHabilitacao.Value)
                End If
                If .IdHabilitacaoGrupo.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_HABILITACAO_GRUPO = @IdHabilitacaoGrupo ")
                    oCmd.Parameters.AddWithValue("@IdHabilitacaoGrupo", .IdHabilitacaoGrupo.Value)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Defines the columns CarregaDR reads by name and the P alias that MontaFiltros relies on. A
    ''' column added here also needs handling in CarregaDR, and CarregaArray's TOP rewrite depends
    ''' on the text beginning with SELECT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As New StringBuilder
        sSql.Append("SELECT ")
        sSql.Append("	P.COD_TORVILIA_CID10 ")
        sSql.Append("	,P.COD_CID10 ")
        sSql.Append("	,P.ID_ESPECIALIDADE ")
        sSql.Append("	,P.ID_HABILITACAO ")
        sSql.Append("	,P.ID_HABILITACAO_GRUPO ")
        sSql.Append("FROM	TORVILIA_CID10 P ")
        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields. It must be called only after Read has
    ''' returned True. Each field is overwritten, and a DBNull column becomes Nothing, so a reused
    ''' object keeps no values from an earlier row.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaCid10)
        If oDR("COD_TORVILIA_CID10") IsNot DBNull.Value Then
            obj._CodTorviliaCid10 = oDR("COD_TORVILIA_CID10")
        Else
            obj._CodTorviliaCid10 = Nothing
        End If
        If oDR("COD_CID10") IsNot DBNull.Value Then
            obj._CodCid10 = oDR("COD_CID10")
        Else
            obj._CodCid10 = Nothing
        End If
        If oDR("ID_ESPECIALIDADE") IsNot DBNull.Value Then
            obj._IdEspecialidade = oDR("ID_ESPECIALIDADE")
        Else
            obj._IdEspecialidade = Nothing
        End If
        If oDR("ID_HABILITACAO") IsNot DBNull.Value Then
            obj._IdHabilitacao = oDR("ID_HABILITACAO")
        Else
            obj._IdHabilitacao = Nothing
        End If
        If oDR("ID_HABILITACAO_GRUPO") IsNot DBNull.Value Then
            obj._IdHabilitacaoGrupo = oDR("ID_HABILITACAO_GRUPO")
        Else
            obj._IdHabilitacaoGrupo = Nothing
        End If
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Inserts obj when it has no key and updates it otherwise. After an insert, the new identity
    ''' value is written back to obj._CodTorviliaCid10. An update that affects no rows is reported
    ''' with the WDadoAlteradoM message.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTorviliaCid10, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            ' bTransExterna is True when the caller supplied the transaction. In that case this
            ' method never commits, rolls back or releases the connection; the caller owns all
            ' three.
            bTransExterna = True
            Conn = Trans.Connection
        End If

        Dim bInsert As Boolean
        Try
            If Not bTransExterna Then
                ' Without a caller transaction, this method opens its own, so the write and the
                ' identity read below are committed or rolled back together.
                Trans = Conn.BeginTransaction
            End If

            Using Cmd As New SqlCommand
                Cmd.Connection = Conn
                Cmd.Transaction = Trans

                sSql = New StringBuilder
                With Cmd
                    ' An object with no key is treated as new and inserted, and the database
                    ' generates COD_TORVILIA_CID10. An object with a key is updated in place.
                    If Not obj._CodTorviliaCid10.HasValue Then
                        bInsert = True
                        sSql.Append("INSERT INTO TORVILIA_CID10( ")
                        sSql.Append("	COD_CID10 ")
                        sSql.Append("	,ID_ESPECIALIDADE ")
                        sSql.Append("	,ID_HABILITACAO ")
                        sSql.Append("	,ID_HABILITACAO_GRUPO ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append("	@COD_CID10 ")
                        sSql.Append("	,@ID_ESPECIALIDADE ")
                        sSql.Append("	,@ID_HABILITACAO ")
                        sSql.Append("	,@ID_HABILITACAO_GRUPO ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE TORVILIA_CID10 SET ")
                        sSql.Append("	COD_CID10 = @COD_CID10 ")
                        sSql.Append("	,ID_ESPECIALIDADE = @ID_ESPECIALIDADE ")
                        sSql.Append("	,ID_HABILITACAO = @ID_HABILITACAO ")
                        sSql.Append("	,ID_HABILITACAO_GRUPO = @ID_HABILITACAO_GRUPO ")
                        sSql.Append("WHERE	COD_TORVILIA_CID10 = @COD_TORVILIA_CID10 ")
                    End If

                    ' The parameters are added before CommandText is set. ParametrosSqlCommand
                    ' adds @COD_TORVILIA_CID10 only when the key has a value, which matches the
                    ' UPDATE text, the only one that uses it.
                    Call ParametrosSqlCommand(Cmd, obj)
                    .CommandText = sSql.ToString
                    ' Zero affected rows means the UPDATE found no row with that key. The error is
                    ' recorded and any own transaction is rolled back here, because the catch
                    ' handlers do not run for this path.
                    If .ExecuteNonQuery = 0 Then
                        eReturn = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_CID10Singular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the commit. The Finally block still runs, and the stored
                        ' error is thrown after the Try block.
                        Exit Try
                    End If
                    If bInsert Then
                        ' The INSERT parameters are cleared before the identity query is issued.
                        ' The query runs on the same connection and transaction, so it sees the
                        ' row that was just inserted.
                        Cmd.Parameters.Clear()
                        Cmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodTorviliaCid10 = CInt(Cmd.ExecuteScalar())
                    End If
                End With
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Duplicate-key SQL errors get a message saying that COD_CID10 values cannot repeat.
            ' All other SQL errors get the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                eReturn = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_CID10Singular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaCid10sColCOD_CID10"))), ex)
            Else
                eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End If
            ' Only an own transaction is rolled back. Checking Trans.Connection skips Rollback
            ' when the transaction is already complete, because SqlTransaction.Connection is
            ' Nothing once it is no longer usable.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' The Finally block runs before this exception leaves the method, so the key reset and
            ' the connection release still happen.
            Throw eReturn
        Catch ex As Exception
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw eReturn
        Finally
            ' If an insert fails at any later step, including the commit after the identity was
            ' read, the key is reset to Nothing. A retry then inserts again instead of updating a
            ' row that was rolled back.
            If bInsert AndAlso eReturn IsNot Nothing Then obj._CodTorviliaCid10 = Nothing
            If Not bTransExterna Then
                ' Only a connection this method obtained is released. A caller's connection stays
                ' open for the rest of its transaction.
                Call DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        ' The catch handlers throw on their own, so this line is reached with an error only from
        ' the zero-rows path.
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the row whose key is obj._CodTorviliaCid10. obj itself is not changed and keeps its
    ''' key. An object with no key fails at .Value inside the Try block and is reported as a removal
    ''' error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTorviliaCid10, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim eReturn As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End Try
        Else
            bTransExterna = True
            Conn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = Conn.BeginTransaction
            End If

            Using Cmd As New SqlCommand
                Cmd.Connection = Conn
                Cmd.Transaction = Trans

                With Cmd
                    sSql = New StringBuilder
                    sSql.Append("DELETE FROM TORVILIA_CID10 ")
                    sSql.Append("WHERE	COD_TORVILIA_CID10 = @COD_TORVILIA_CID10 ")

                    ' Nullable.Value throws InvalidOperationException when there is no key. That
                    ' exception is caught below and wrapped, and any own transaction is rolled
                    ' back.
                    .Parameters.AddWithValue("@COD_TORVILIA_CID10", obj._CodTorviliaCid10.Value)
                    .CommandText = sSql.ToString
                    ' The affected-row count is not checked. Removing a key that no longer exists
                    ' completes without error, unlike the zero-rows check in Salva.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A SQL error for dependent rows gets its own message. Any other SQL error gets the
            ' generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                eReturn = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            Else
                eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            eReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_CID10Singular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Finally
            If Not bTransExterna Then
                Call DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
    End Sub
#End Region

#Region "ParametrosSqlCommand"
    ''' <summary>
    ''' Adds the key parameter when the key has a value, and one parameter for each attribute.
    ''' Missing attributes become DBNull with an explicit SqlDbType, because AddWithValue cannot
    ''' infer a type from DBNull.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOTorviliaCid10)
        With oCmd
            'CHAVES
            If obj._CodTorviliaCid10.HasValue Then
                ' The INSERT text never references this parameter, so it matters only for the
                ' UPDATE's WHERE clause.
                .Parameters.AddWithValue("@COD_TORVILIA_CID10", obj._CodTorviliaCid10.Value)
            End If
            'ATRIBUTOS
            If obj._CodCid10.HasValue Then
                ' A Nullable with a value is boxed as its plain value, so AddWithValue infers the
                ' column type from that value.
                .Parameters.AddWithValue("@COD_CID10", obj._CodCid10)
            Else
                .Parameters.Add("@COD_CID10", SqlDbType.Int)
                .Parameters("@COD_CID10").Value = DBNull.Value
            End If
            If obj._IdEspecialidade.HasValue Then
                .Parameters.AddWithValue("@ID_ESPECIALIDADE", obj._IdEspecialidade)
            Else
                ' The ID columns are typed as UniqueIdentifier here to match the Guid values they
                ' hold when set.
                .Parameters.Add("@ID_ESPECIALIDADE", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_ESPECIALIDADE").Value = DBNull.Value
            End If
            If obj._IdHabilitacao.HasValue Then
                .Parameters.AddWithValue("@ID_HABILITACAO", obj._IdHabilitacao)
            Else
                .Parameters.Add("@ID_HABILITACAO", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_HABILITACAO").Value = DBNull.Value
            End If
            If obj._IdHabilitacaoGrupo.HasValue Then
                .Parameters.AddWithValue("@ID_HABILITACAO_GRUPO", obj._IdHabilitacaoGrupo)
            Else
                .Parameters.Add("@ID_HABILITACAO_GRUPO", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_HABILITACAO_GRUPO").Value = DBNull.Value
            End If
        End With
    End Sub
#End Region

End Class
End Namespace
