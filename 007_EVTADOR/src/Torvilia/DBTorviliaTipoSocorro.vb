' Reads, lists, inserts, updates and deletes rows of TORVILIA_TIPOS_SOCORRO, whose columns are a
' key COD_TORVILIA_TIPO_SOCORRO, a COD_TS and three optional Guid links. The read methods share
' one pattern: build SQL from SqlSelect or a join, bind values as parameters, and map rows with
' CarregaDR. Any failure after the connection is obtained is held in oAppEx and thrown only after
' the connection has been released. Salva and Remove open their own transaction when none is
' passed, and commit or roll it back before returning. Salva fills parameters through
' ParametrosSqlCommand and reads the new identity back for inserts.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Namespace Torvilia

''' <summary>
''' Data access for TORVILIA_TIPOS_SOCORRO rows, which link a COD_TS to a specialty, qualification
''' or qualification group. Every public method takes an optional SqlTransaction passed as Object.
''' When one is given, its connection is used and the caller keeps ownership of both the connection
''' and the transaction. When none is given, a production connection is opened here and released
''' before returning.
''' </summary>
Public Class DBTorviliaTipoSocorro

    ''' <summary>
    ''' Loads the row whose COD_TORVILIA_TIPO_SOCORRO equals the given code into obj, which must
    ''' already exist because CarregaDR writes into it. It returns True when a row was found; when
    ''' none is found it returns False and obj keeps its previous values.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTorviliaTipoSocorro, ByVal CodTorviliaTipoSocorro As Integer, _
                                   Optional ByVal Trans As Object = Nothing) As Boolean
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' When Trans is passed in, the connection comes from that transaction, so the reader runs
        ' inside the caller's unit of work and sees its uncommitted changes.
        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' A connection failure is thrown at once, because there is no connection yet to
                ' release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sSql = New StringBuilder
            sSql.Append(SqlSelect)
            sSql.Append("WHERE  COD_TORVILIA_TIPO_SOCORRO = @COD_TORVILIA_TIPO_SOCORRO ")

            Using oCmd As New SqlCommand(sSql.ToString, cnx)
                oCmd.Parameters.AddWithValue("@COD_TORVILIA_TIPO_SOCORRO", CodTorviliaTipoSocorro)
                ' A command on a connection with an open transaction must be enlisted in it, or
                ' SqlClient refuses to run it.
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                ' Only the first row is read, because COD_TORVILIA_TIPO_SOCORRO is the key and
                ' matches at most one row.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown here, so the release below still runs for a
            ' connection this method opened.
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                         ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try

        ' A caller-supplied connection is left open, because the caller owns it together with its
        ' transaction.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
        Return bRet
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but looks the row up by COD_TS. If several rows share that COD_TS,
    ''' only the first one returned fills obj, and the return value is True.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTorviliaTipoSocorro, ByVal CodTS As Integer, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                               ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                ' SqlSelect ends with the table alias and a trailing space, so the appended WHERE
                ' clause lands directly after it.
                sSql.Append("WHERE  COD_TS = @CodTS ")
                oCmd.Parameters.AddWithValue("@CodTS", CodTS)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = cnx
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                        ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
        Return bRet
    End Function

    ''' <summary>
    ''' Fills oList with the help types linked to one specialty. oList is late bound, so it must
    ''' expose an Items collection with Clear and Add that accepts ListItem objects. Each item shows
    ''' TIPOS_SOCORRO.DESCRICAO as its text and carries COD_TS as a string value; for example, code
    ''' 7 becomes the value "7".
    ''' </summary>
    Public Shared Sub CarregaListaIdEspecialidade(ByVal oList As Object, ByVal IdEspecialidade As Guid, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT T.COD_TS, T.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_TIPOS_SOCORRO AS P ")
                ' The inner join drops any link whose COD_TS has no matching row in TIPOS_SOCORRO,
                ' so such links never appear in the list.
                sSql.Append(" INNER JOIN TIPOS_SOCORRO T  ON P.COD_TS = T.COD_TS ")
                sSql.Append("WHERE P.ID_ESPECIALIDADE = @IdEspecialidade ")
                sSql.Append("ORDER BY T.DESCRICAO ")
                oCmd.Parameters.AddWithValue("@IdEspecialidade", IdEspecialidade)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = cnx
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the previous items in place. A failure while reading rows leaves a partly filled
                ' list.
                oList.Items.Clear()
                Do While dr.Read
                    ' Items are added in DESCRICAO order, as the ORDER BY clause returns them.
                    oList.Items.Add(New ListItem(dr.Item(1).ToString, CType(dr.Item(0), String)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                         ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Same as CarregaListaIdEspecialidade, but selects the links of one qualification through
    ''' ID_HABILITACAO.
    ''' </summary>
    Public Shared Sub CarregaListaIdHabilitacao(ByVal oList As Object, ByVal IdHabilitacao As Guid, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT T.COD_TS, T.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_TIPOS_SOCORRO AS P ")
                sSql.Append(" INNER JOIN TIPOS_SOCORRO T  ON P.COD_TS = T.COD_TS ")
                sSql.Append("WHERE P.ID_HABILITACAO = @IdHabilitacao ")
                sSql.Append("ORDER BY T.DESCRICAO ")
                oCmd.Parameters.AddWithValue("@IdHabilitacao", IdHabilitacao)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = cnx
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                oList.Items.Clear()
                Do While dr.Read
                    oList.Items.Add(New ListItem(dr.Item(1).ToString, CType(dr.Item(0), String)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                         ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Same as CarregaListaIdEspecialidade, but selects the links of one qualification group
    ''' through ID_HABILITACAO_GRUPO.
    ''' </summary>
    Public Shared Sub CarregaListaIdHabilitacaoGrupo(ByVal oList As Object, ByVal IdHabilitacaoGrupo As Guid, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append("SELECT T.COD_TS, T.DESCRICAO	")
                sSql.Append("FROM	TORVILIA_TIPOS_SOCORRO AS P ")
                sSql.Append(" INNER JOIN TIPOS_SOCORRO T  ON P.COD_TS = T.COD_TS ")
                sSql.Append("WHERE P.ID_HABILITACAO_GRUPO = @IdHabilitacaoGrupo ")
                sSql.Append("ORDER BY T.DESCRICAO ")
                oCmd.Parameters.AddWithValue("@IdHabilitacaoGrupo", IdHabilitacaoGrupo)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = cnx
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                oList.Items.Clear()
                Do While dr.Read
                    oList.Items.Add(New ListItem(dr.Item(1).ToString, CType(dr.Item(0), String)))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                         ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Returns every row that matches the filter as a new BOTorviliaTipoSocorro, capped at nMaxReg
    ''' rows when nMaxReg is positive. A Nothing filter, or one with no values set, selects the
    ''' whole table. An empty result gives an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaTipoSocorro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaTipoSocorro()
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alItems As New ArrayList
        Dim obj As BOTorviliaTipoSocorro

        If Trans Is Nothing Then
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                           ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)

                ' Replace changes every "SELECT" in the builder, and at this point the builder
                ' holds only SqlSelect's single keyword. For example, nMaxReg = 50 turns it into
                ' "SELECT TOP 50 P.COD_TORVILIA_TIPO_SOCORRO ...". The replacement runs before the
                ' filters are appended, so their text is never touched. Zero or a negative value
                ' leaves the query unlimited.
                If nMaxReg > 0 Then sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False because SqlSelect has no WHERE clause, so the first filter
                ' opens one.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = cnx
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                Do While dr.Read
                    obj = New BOTorviliaTipoSocorro
                    CarregaDR(dr, obj)
                    alItems.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), _
                                         ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
        ' The ArrayList is converted to a typed array, so callers receive BOTorviliaTipoSocorro()
        ' and not Object().
        Return CType(alItems.ToArray(GetType(BOTorviliaTipoSocorro)), BOTorviliaTipoSocorro())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaTipoSocorro, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodTorviliaTipoSocorro.HasValue Then
            ' The single-line If applies both statements before Else, so the first active filter
            ' writes WHERE and sets the flag, and every later one writes AND.
            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
            ' The parameter name differs from the column name, but the SQL and the AddWithValue
            ' call use the same name, so they stay matched.
            sb.Append("	P.COD_TORVILIA_TIPO_SOCORRO = @CodTorviliaServicoTipoSocorro ")
            oCmd.Parameters.AddWithValue("@CodTorviliaServicoTipoSocorro", Filtro.CodTorviliaTipoSocorro.Value)
        End If
        If Filtro.CodTS.HasValue Then
            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
            sb.Append("	P.COD_TS = @CodTS ")
            oCmd.Parameters.AddWithValue("@CodTS", Filtro.CodTS.Value)
        End If
        If Filtro.IdEspecialidade.HasValue Then
            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
            sb.Append("	P.ID_ESPECIALIDADE = @IdEspecialidade ")
            oCmd.Parameters.AddWithValue("@IdEspecialidade", Filtro.IdEspecialidade.Value)
        End If
        If Filtro.IdHabilitacao.HasValue Then
            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
            sb.Append("	P.ID_HABILITACAO = @IdHabilitacao ")
            oCmd.Parameters.AddWithValue("@IdHabilitacao", Filtro.IdHabilitacao.Value)
        End If
        If Filtro.IdHabilitacaoGrupo.HasValue Then
            If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
            sb.Append("	P.ID_HABILITACAO_GRUPO = @IdHabilitacaoGrupo ")
            oCmd.Parameters.AddWithValue("@IdHabilitacaoGrupo", Filtro.IdHabilitacaoGrupo.Value)
        End If
    End Sub

    ''' <summary>
    ''' Column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads these columns by
    ''' name, so a column removed here breaks the mapping. The P alias is also what MontaFiltros'
    ''' conditions refer to.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As New StringBuilder

        sSql.Append("SELECT ")
        sSql.Append("	P.COD_TORVILIA_TIPO_SOCORRO ")
        sSql.Append("	,P.COD_TS ")
        sSql.Append("	,P.ID_ESPECIALIDADE ")
        sSql.Append("	,P.ID_HABILITACAO ")
        sSql.Append("	,P.ID_HABILITACAO_GRUPO ")
        sSql.Append("FROM	TORVILIA_TIPOS_SOCORRO P ")

        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj, turning each DBNull into Nothing, so every field on the
    ''' object is nullable. For example, a row with only COD_TS and ID_HABILITACAO filled leaves
    ''' _IdEspecialidade and _IdHabilitacaoGrupo as Nothing.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaTipoSocorro)
        If oDR.Item("COD_TORVILIA_TIPO_SOCORRO") IsNot DBNull.Value Then _
            obj._CodTorviliaTipoSocorro = CType(oDR.Item("COD_TORVILIA_TIPO_SOCORRO"), Integer) Else obj._CodTorviliaTipoSocorro = Nothing

        If oDR.Item("COD_TS") IsNot DBNull.Value Then _
            obj._CodTS = CType(oDR.Item("COD_TS"), Integer) Else obj._CodTS = Nothing

        If oDR.Item("ID_ESPECIALIDADE") IsNot DBNull.Value Then _
            obj._IdEspecialidade = CType(oDR.Item("ID_ESPECIALIDADE"), Guid) Else obj._IdEspecialidade = Nothing

        If oDR.Item("ID_HABILITACAO") IsNot DBNull.Value Then _
            obj._IdHabilitacao = CType(oDR.Item("ID_HABILITACAO"), Guid) Else obj._IdHabilitacao = Nothing

        If oDR.Item("ID_HABILITACAO_GRUPO") IsNot DBNull.Value Then _
            obj._IdHabilitacaoGrupo = CType(oDR.Item("ID_HABILITACAO_GRUPO"), Guid) Else obj._IdHabilitacaoGrupo = Nothing

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodTorviliaTipoSocorro is Nothing and updates the row with that code
    ''' otherwise. After an insert that succeeds, obj carries the new identity value. Without a
    ''' passed transaction, the write and the identity read run in a local transaction that is
    ''' committed here.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTorviliaTipoSocorro, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bOuterTrans As Boolean
        Dim bInsertMode As Boolean

        If Trans Is Nothing Then
            bOuterTrans = False
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            bOuterTrans = True
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' The local transaction makes the write and the SELECT @@IDENTITY read one unit, and
            ' lets any failure roll both back.
            If Not bOuterTrans Then Trans = cnx.BeginTransaction()
            Using oCmd As New SqlCommand
                oCmd.Connection = cnx
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sSql = New StringBuilder
                With oCmd
                    ' The key field decides the mode, so an object loaded from the database is
                    ' always updated, never inserted twice.
                    If obj._CodTorviliaTipoSocorro Is Nothing Then
                        bInsertMode = True
                        sSql.Append("INSERT INTO TORVILIA_TIPOS_SOCORRO( ")
                        sSql.Append("	COD_TS ")
                        sSql.Append("	,ID_ESPECIALIDADE ")
                        sSql.Append("	,ID_HABILITACAO ")
                        sSql.Append("	,ID_HABILITACAO_GRUPO ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append("	@COD_TS ")
                        sSql.Append("	,@ID_ESPECIALIDADE ")
                        sSql.Append("	,@ID_HABILITACAO ")
                        sSql.Append("	,@ID_HABILITACAO_GRUPO ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE TORVILIA_TIPOS_SOCORRO SET ")
                        sSql.Append("	COD_TS = @COD_TS ")
                        sSql.Append("	,ID_ESPECIALIDADE = @ID_ESPECIALIDADE ")
                        sSql.Append("	,ID_HABILITACAO = @ID_HABILITACAO ")
                        sSql.Append("	,ID_HABILITACAO_GRUPO = @ID_HABILITACAO_GRUPO ")
                        sSql.Append("WHERE	COD_TORVILIA_TIPO_SOCORRO = @COD_TORVILIA_TIPO_SOCORRO ")
                    End If

                    ' For inserts, the key is Nothing and @COD_TORVILIA_TIPO_SOCORRO is not added.
                    ' The INSERT text does not reference it either.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sSql.ToString

                    ' Zero affected rows means the UPDATE found no row with that code, for example
                    ' one deleted by another user since it was loaded. This is reported as changed
                    ' data instead of silent success.
                    If .ExecuteNonQuery = 0 Then
                        oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                                                ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")))
                        ' Exit Try skips the commit and goes straight to Finally, which releases
                        ' the connection; the stored error is then thrown after the Try block.
                        If Not bOuterTrans Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                        Exit Try
                    End If
                End With

                If bInsertMode Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' INSERT, so it returns the key just generated for that session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTorviliaTipoSocorro = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            ' The commit comes after the identity is read, so a failed read still rolls back the
            ' inserted row.
            If Not bOuterTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing

        Catch sqlEx As SqlException
            ' The duplicate-key error numbers become a message saying COD_TS cannot repeat; any
            ' other SQL error becomes a generic save error.
            If sqlEx.Number = SQL_CHAVE_DUPLICADA Or sqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular"), _
                            String.Format("{0} {1}.", _
                                ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                ML.Valor("frmTorviliaServicoTipoSocorrosColCOD_TS"))), _
                            sqlEx)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), sqlEx)
            End If
            ' Only a transaction opened here is rolled back. The Connection check skips a
            ' transaction that has already completed, since SqlTransaction.Connection becomes
            ' Nothing after Commit or Rollback.
            If Not bOuterTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Throw oAppEx
        Catch ex As Exception
            ' Non-SQL failures, including a failed commit or a failed conversion of the identity
            ' value, are wrapped the same way and also roll back a local transaction.
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                        ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            If Not bOuterTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Throw oAppEx
        Finally
            ' Finally runs even when the Catch blocks rethrow. A failed insert gets its key
            ' cleared, so a retry inserts again instead of updating a row that the rollback
            ' discarded.
            If bInsertMode AndAlso oAppEx IsNot Nothing Then obj._CodTorviliaTipoSocorro = Nothing
            ' The connection is released only when this method opened it.
            If Not bOuterTrans Then DBControl.ReleaseDBConnection(cnx)
        End Try
        ' This throw is reached only from the zero-rows path, because the Catch blocks have
        ' already thrown their own errors.
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key inside a local transaction when none is passed. obj must
    ''' carry a key, because reading .Value from an empty key fails and is reported as a removal
    ''' error. A key with no matching row deletes nothing and raises no error, since the affected
    ''' count is not checked.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTorviliaTipoSocorro, Optional ByVal Trans As Object = Nothing)
        Dim cnx As SqlConnection = Nothing
        Dim sSql As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bOuterTrans As Boolean

        If Trans Is Nothing Then
            bOuterTrans = False
            Try
                cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            End Try
        Else
            bOuterTrans = True
            cnx = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' A single DELETE still gets a transaction here, so it commits or rolls back the same
            ' way Salva does.
            If Not bOuterTrans Then Trans = cnx.BeginTransaction()
            Using oCmd As New SqlCommand
                oCmd.Connection = cnx
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    sSql = New StringBuilder
                    sSql.Append("DELETE FROM TORVILIA_TIPOS_SOCORRO ")
                    sSql.Append("WHERE	COD_TORVILIA_TIPO_SOCORRO = @COD_TORVILIA_TIPO_SOCORRO ")
                    .Parameters.AddWithValue("@COD_TORVILIA_TIPO_SOCORRO", obj._CodTorviliaTipoSocorro.Value)
                    .CommandText = sSql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bOuterTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
        Catch sqlEx As SqlException
            ' A SQL error with the SQL_POSSUI_DEPENDENCIAS number gets a dependency message; other
            ' SQL errors get a generic removal message.
            If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), sqlEx)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), sqlEx)
            End If
            ' Unlike Salva, these Catch blocks only store the error, so the release below runs
            ' before it is thrown.
            If Not bOuterTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
                            ML.Valor("TabTORVILIA_TIPOS_SOCORROSingular")), ex)
            If Not bOuterTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
        End Try
        ' A connection opened here is released whether the delete succeeded or failed.
        If Not bOuterTrans Then DBControl.ReleaseDBConnection(cnx)
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Adds one parameter for each column Salva writes. The key parameter is added only when the
    ''' key exists, which is the UPDATE case. Each empty field is sent as DBNull with an explicit
    ''' SqlDbType, so SQL Server receives a typed NULL for that column.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTorviliaTipoSocorro)
        With oCmd
            If obj._CodTorviliaTipoSocorro IsNot Nothing Then .Parameters.AddWithValue("@COD_TORVILIA_TIPO_SOCORRO", CType(obj._CodTorviliaTipoSocorro, Integer))
            If obj._CodTS.HasValue = True Then
                .Parameters.AddWithValue("@COD_TS", obj._CodTS)
            Else
                ' COD_TS is an Integer column, so its NULL is typed Int; the three Guid links use
                ' UniqueIdentifier.
                .Parameters.Add("@COD_TS", SqlDbType.Int)
                .Parameters("@COD_TS").Value = DBNull.Value
            End If
            If obj._IdEspecialidade.HasValue = True Then
                .Parameters.AddWithValue("@ID_ESPECIALIDADE", obj._IdEspecialidade)
            Else
                .Parameters.Add("@ID_ESPECIALIDADE", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_ESPECIALIDADE").Value = DBNull.Value
            End If
            If obj._IdHabilitacao.HasValue = True Then
                .Parameters.AddWithValue("@ID_HABILITACAO", obj._IdHabilitacao)
            Else
                .Parameters.Add("@ID_HABILITACAO", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_HABILITACAO").Value = DBNull.Value
            End If
            If obj._IdHabilitacaoGrupo.HasValue = True Then
                .Parameters.AddWithValue("@ID_HABILITACAO_GRUPO", obj._IdHabilitacaoGrupo)
            Else
                .Parameters.Add("@ID_HABILITACAO_GRUPO", SqlDbType.UniqueIdentifier)
                .Parameters("@ID_HABILITACAO_GRUPO").Value = DBNull.Value
            End If
        End With
    End Sub

End Class

End Namespace
