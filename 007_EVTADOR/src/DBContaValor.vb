' Reads and writes rows of the CONTAS_VALORES table for BOContaValor objects through SqlClient
' commands. Most queries start from the column list in SqlSelect and may be narrowed by
' MontaFiltros. CarregaDR copies each row read into an object, while Salva and Remove write back
' inside a transaction, either their own or one the caller passes. Every public method takes an
' optional Trans. When it is given, its connection is used, each command is enlisted in it, and
' the connection is left for the caller. When it is absent, a connection comes from DBControl and
' is released before the method returns. Errors are wrapped in ApplicationException with a message
' formatted from Valor entries and the original exception as inner exception.
Imports System.Text
Imports TeldeRex.ML
Imports SyleNia

''' <summary>
''' The methods are all Shared, so no instance is needed to call them. Filter conditions name
''' columns through the alias P, which both SqlSelect and CarregaListaAK1Excecao declare, so any new
''' query that calls MontaFiltros must also alias CONTAS_VALORES as P.
''' </summary>
Public Class DBContaValor

    Friend BOContaValor As Object

#Region "[ Métodos Públicos ]"

    ''' <summary>
    ''' Loads the row whose COD_VALOR equals CodValor into obj and returns True, or returns False
    ''' and leaves obj as it was when no row matches. obj must not be Nothing, because its CurrentDB
    ''' chooses the database when no Trans is given. A failure to connect throws at once, while a
    ''' failure during the query is held in oex until the connection has been released.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOContaValor, CodValor As Integer, Optional Trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If Trans Is Nothing Then
            Try
                ' A connection failure is rethrown immediately, since at this point there is no
                ' connection yet that would need releasing.
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            ' With a caller's transaction, its connection is reused, and the release near the end
            ' of the method skips it, so the caller keeps ownership.
            cn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_VALOR = @COD_VALOR ")

            ' Using disposes the command only. The connection belongs to DBControl or to the
            ' caller's transaction and is dealt with after the Try.
            Using cm As New SqlClient.SqlCommand(sb.ToString, cn)
                cm.Parameters.AddWithValue("@COD_VALOR", CodValor)

                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command's Transaction is set, so the caller's Trans must
                ' be attached before executing.
                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                ' Only the first row is read. When there is no row, bExists stays False and
                ' CarregaDR is never called, so obj keeps whatever values it had.
                If dr.Read Then
                    bExists = True
                    CarregaDR(dr, obj)
                End If
                ' The reader is closed inside the Using so the connection is free again, either
                ' for the release below or for further commands in the caller's transaction.
                dr.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open here, or be Nothing if ExecuteReader itself failed, and
            ' DBControl.FechaDataReader receives it in either state before the error is wrapped.
            DBControl.FechaDataReader(dr)
            oex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCONTASVALORESSingular")), ex)

        End Try

        ' Released only when this method obtained the connection, and always before any stored
        ' error is thrown, so a failed query does not hold on to a connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex
        Return bExists
    End Function

    ''' <summary>
    ''' Finds the row identified by the combination of COD_TIPO_CL, COD_TIPO_EQUIPE,
    ''' COD_PROCEDIMENTO and COD_MATERIAL and loads it into obj, giving True when found and False
    ''' otherwise. CodTipoCl must have a value. Its .Value is read unconditionally, and reading
    ''' .Value of an empty Nullable throws, which the Catch wraps as a load error. Only the first
    ''' matching row is used.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOContaValor, CodTipoCl As Nullable(Of Integer), CodTipoEquipe As Nullable(Of Integer), CodProcedimento As Nullable(Of Integer), CodMaterial As Nullable(Of Integer), Optional Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            ' Each clause and its parameter are added together while the text is built.
            ' CommandText and Connection are assigned only once the text is complete.
            Using cm As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_TIPO_CL = @COD_TIPO_CL ")
                ' COD_TIPO_CL is always compared with =, unlike the three columns below, which
                ' fall back to IS NULL.
                cm.Parameters.AddWithValue("@COD_TIPO_CL", CodTipoCl.Value)
                ' A missing value becomes IS NULL rather than = @param, because in SQL a
                ' comparison with NULL is never true. For example, CodTipoCl 3, CodTipoEquipe
                ' Nothing, CodProcedimento 7 and CodMaterial Nothing give WHERE COD_TIPO_CL =
                ' @COD_TIPO_CL AND COD_TIPO_EQUIPE IS NULL AND COD_PROCEDIMENTO =
                ' @COD_PROCEDIMENTO AND COD_MATERIAL IS NULL, with only two parameters bound.
                If CodTipoEquipe.HasValue Then
                    sb.Append("AND  COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                    cm.Parameters.AddWithValue("@COD_TIPO_EQUIPE", CodTipoEquipe.Value)
                Else
                    sb.Append("AND  COD_TIPO_EQUIPE IS NULL ")
                End If
                If CodProcedimento.HasValue Then
                    sb.Append("AND  COD_PROCEDIMENTO = @COD_PROCEDIMENTO ")
                    cm.Parameters.AddWithValue("@COD_PROCEDIMENTO", CodProcedimento.Value)
                Else
                    sb.Append("AND  COD_PROCEDIMENTO IS NULL ")
                End If
                If CodMaterial.HasValue Then
                    sb.Append("AND  COD_MATERIAL = @COD_MATERIAL ")
                    cm.Parameters.AddWithValue("@COD_MATERIAL", CodMaterial.Value)
                Else
                    sb.Append("AND  COD_MATERIAL IS NULL ")
                End If

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                If dr.Read Then
                    bExists = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Setting dr to Nothing after a normal close means the Catch will not try to close
                ' it again if disposing the command fails.
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCONTASVALORESSingular")), ex)

        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex
        Return bExists
    End Function

    ''' <summary>
    ''' Fills oList.Items with one entry per CONTAS_VALORES row, ordered by DESCRICAO, with
    ''' DESCRICAO as the first ListItem argument and COD_VALOR as the second. Every COD_VALOR found
    ''' among the values of oExceptionList.Items is left out. Filtro narrows the rows as in the
    ''' other loads, and nMaxReg above zero caps the count with TOP. oExceptionList may be Nothing
    ''' or empty to exclude nothing. Without Trans the DataWarehouse database is used.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroContaValor, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cm As New SqlClient.SqlCommand()

                sb = New StringBuilder
                ' Only the two columns needed for list entries are selected, but the alias P is
                ' kept so that the conditions written by MontaFiltros still resolve.
                sb.Append("SELECT" & vbTab & "")
                If nMaxReg > 0 Then
                    ' TOP goes right after SELECT. For example, nMaxReg 20 gives SELECT, a tab,
                    ' then TOP 20 COD_VALOR, DESCRICAO. Zero or a negative value adds nothing, and
                    ' every matching row is returned.
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_VALOR, DESCRICAO ")
                sb.Append("FROM" & vbTab & "CONTAS_VALORES AS P ")

                ' bWhere comes back True if any filter clause was written, which tells the
                ' exclusion block below whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, sb, cm, bWhere)

                ' AndAlso short-circuits, so Items is not touched when oExceptionList is Nothing.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Each excluded value is bound as its own parameter, @EXC0, @EXC1 and so on,
                    ' instead of being written into the text. For example, two items give
                    ' COD_VALOR NOT IN ( @EXC0,@EXC1 ), where a comma is written before every name
                    ' except the first.
                    sb.Append(" COD_VALOR NOT IN ( ")
                    Dim sTemp As StringBuilder = New StringBuilder
                    Dim nExc As Integer = 0
                    ' li is declared As ListItem, so every element of oExceptionList.Items must be
                    ' a ListItem. Otherwise the cast fails and the whole load is wrapped as a list
                    ' error.
                    For Each li As ListItem In oExceptionList.Items
                        If sTemp.Length > 0 Then
                            sTemp.Append(",")
                        End If
                        sTemp.Append("@EXC" & nExc.ToString)
                        cm.Parameters.AddWithValue("@EXC" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sb.Append(sTemp.ToString)
                    sb.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the second selected column, DESCRICAO, so it depends on the
                ' column order of the SELECT above.
                sb.Append("ORDER BY 2 ")

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a query that fails to
                ' run leaves the previous items in place. An error while reading rows leaves the
                ' entries already added.
                oList.Items.Clear()
                Do While dr.Read
                    ' dr(1) is DESCRICAO and dr(0) is COD_VALOR, by their position in the SELECT
                    ' built above.
                    oList.Items.Add(New ListItem(dr(1).ToString(), dr(0)))
                Loop
                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oex = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabCONTASVALORESPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex
    End Sub

    ''' <summary>
    ''' Returns every row matching Filtro as a new BOContaValor filled by CarregaDR, in whatever
    ''' order the database returns them, since no ORDER BY is added. A Nothing Filtro returns the
    ''' whole table, or only the first nMaxReg rows when nMaxReg is above zero. No match gives an
    ''' empty array rather than Nothing. Without Trans the DataWarehouse database is used, as there
    ''' is no object to supply CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroContaValor, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOContaValor()

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oAL As ArrayList = New ArrayList
        Dim obj As BOContaValor

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cm As New SqlClient.SqlCommand()

                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace rewrites every occurrence of SELECT in the builder, which at this
                    ' point holds only the SqlSelect text, so this step has to come before
                    ' MontaFiltros. For example, nMaxReg 50 turns the opening SELECT into SELECT
                    ' TOP 50 followed by the tab and COD_CENTRAL.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, cm, bWhere)

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader
                Do While dr.Read
                    ' A fresh object is created for each row, since CarregaDR assigns every mapped
                    ' field on whichever object it receives.
                    obj = New BOContaValor()
                    CarregaDR(dr, obj)
                    oAL.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            oex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCONTASVALORESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex
        ' ToArray with the element type turns the untyped ArrayList into a BOContaValor array,
        ' which is empty when no row was read.
        Return oAL.ToArray(GetType(BOContaValor))
    End Function


    ''' <summary>
    ''' Runs the same filtered and optionally TOP-limited query as CarregaArray but returns the rows
    ''' in a DataTable, with the column names from SqlSelect and TSTAMP already cast to INT. No
    ''' reader is involved here, so on failure only the error is wrapped, and the partly filled
    ''' table is dropped when oex is thrown.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroContaValor, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing
        Dim dt As DataTable = New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cm As New SqlClient.SqlCommand()

                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, cm, bWhere)

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cm)
                ' Fill opens the connection itself if it finds it closed and returns it to that
                ' state afterwards. The rows are already in dt before the adapter is disposed.
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch ex As Exception
            oex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCONTASVALORESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex
        Return dt
    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroContaValor, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            ' For example, CodValorI 10 and CodValorF 20 with bWhere False produce WHERE
            ' P.COD_VALOR >= @CodValorI AND P.COD_VALOR <= @CodValorF, each condition preceded by
            ' a tab, and leave bWhere True for the caller.
            If Filtro.CodCentral.HasValue Then
                ' This WHERE-or-AND step is repeated identically before every condition below. A
                ' new filter must copy it and use a parameter name that no other clause already
                ' takes.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Conditions refer to columns through the alias P, so the FROM written by the
                ' caller must declare that alias.
                sb.Append("" & vbTab & "P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If
            If Filtro.CodCentralI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If
            If Filtro.CodCentralF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If
            If Filtro.CodMaterial.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MATERIAL = @CodMaterial ")
                oCmd.Parameters.AddWithValue("@CodMaterial", Filtro.CodMaterial.Value)
            End If
            If Filtro.CodMaterialI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MATERIAL >= @CodMaterialI ")
                oCmd.Parameters.AddWithValue("@CodMaterialI", Filtro.CodMaterialI.Value)
            End If
            If Filtro.CodMaterialF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_MATERIAL <= @CodMaterialF ")
                oCmd.Parameters.AddWithValue("@CodMaterialF", Filtro.CodMaterialF.Value)
            End If
            If Filtro.CodProcedimento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_PROCEDIMENTO = @CodProcedimento ")
                oCmd.Parameters.AddWithValue("@CodProcedimento", Filtro.CodProcedimento.Value)
            End If
            If Filtro.CodProcedimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_PROCEDIMENTO >= @CodProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoI", Filtro.CodProcedimentoI.Value)
            End If
            If Filtro.CodProcedimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_PROCEDIMENTO <= @CodProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoF", Filtro.CodProcedimentoF.Value)
            End If
            If Filtro.CodTipoCl.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_CL = @CodTipoCl ")
                oCmd.Parameters.AddWithValue("@CodTipoCl", Filtro.CodTipoCl.Value)
            End If
            If Filtro.CodTipoClI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_CL >= @CodTipoClI ")
                oCmd.Parameters.AddWithValue("@CodTipoClI", Filtro.CodTipoClI.Value)
            End If
            If Filtro.CodTipoClF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_CL <= @CodTipoClF ")
                oCmd.Parameters.AddWithValue("@CodTipoClF", Filtro.CodTipoClF.Value)
            End If
            If Filtro.CodTipoEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
            End If
            If Filtro.CodTipoEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
            End If
            If Filtro.CodTipoEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
            End If
            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If
            ' Exact and range fields combine with AND. For example, CodValor 5 together with
            ' CodValorI 10 can match no row.
            If Filtro.CodValor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_VALOR = @CodValor ")
                oCmd.Parameters.AddWithValue("@CodValor", Filtro.CodValor.Value)
            End If
            If Filtro.CodValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_VALOR >= @CodValorI ")
                oCmd.Parameters.AddWithValue("@CodValorI", Filtro.CodValorI.Value)
            End If
            If Filtro.CodValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.COD_VALOR <= @CodValorF ")
                oCmd.Parameters.AddWithValue("@CodValorF", Filtro.CodValorF.Value)
            End If
            If Filtro.DataAtualizacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DATA_ATUALIZACAO = @DataAtualizacao ")
                oCmd.Parameters.AddWithValue("@DataAtualizacao", Filtro.DataAtualizacao.Value)
            End If
            If Filtro.DataAtualizacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DATA_ATUALIZACAO >= @DataAtualizacaoI ")
                oCmd.Parameters.AddWithValue("@DataAtualizacaoI", Filtro.DataAtualizacaoI.Value)
            End If
            If Filtro.DataAtualizacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.DATA_ATUALIZACAO <= @DataAtualizacaoF ")
                oCmd.Parameters.AddWithValue("@DataAtualizacaoF", Filtro.DataAtualizacaoF.Value)
            End If
            ' In Visual Basic a Nothing string compares equal to String.Empty, so a Nothing
            ' Descricao adds no condition, just like an empty one.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' LIKE receives the value exactly as given, and no wildcards are added here, so a
                ' partial match needs % already placed in Descricao by the caller.
                sb.Append("" & vbTab & "P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Filtro.TipoInsumo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_INSUMO = @TipoInsumo ")
                oCmd.Parameters.AddWithValue("@TipoInsumo", Filtro.TipoInsumo.Value)
            End If
            If Filtro.TipoInsumoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_INSUMO >= @TipoInsumoI ")
                oCmd.Parameters.AddWithValue("@TipoInsumoI", Filtro.TipoInsumoI.Value)
            End If
            If Filtro.TipoInsumoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.TIPO_INSUMO <= @TipoInsumoF ")
                oCmd.Parameters.AddWithValue("@TipoInsumoF", Filtro.TipoInsumoF.Value)
            End If
            ' The Valor fields are compared against VALOR as given. For example, ValorI 10.5 with
            ' ValorF 20 keeps rows whose VALOR lies in that inclusive range.
            If Filtro.Valor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.VALOR = @Valor ")
                oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor.Value)
            End If
            If Filtro.ValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.VALOR >= @ValorI ")
                oCmd.Parameters.AddWithValue("@ValorI", Filtro.ValorI.Value)
            End If
            If Filtro.ValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("" & vbTab & "P.VALOR <= @ValorF ")
                oCmd.Parameters.AddWithValue("@ValorF", Filtro.ValorF.Value)
            End If
            ' String.IsNullOrEmpty skips both Nothing and empty values, the same outcome as the
            ' Descricao check above.
            If Not String.IsNullOrEmpty(Filtro.CodInsumo) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The same LIKE rule as Descricao applies, so any wildcards must already be in
                ' CodInsumo. The parameter name @COD_INSUMO is taken by this clause and must not
                ' be reused.
                sb.Append("" & vbTab & "P.COD_INSUMO LIKE @COD_INSUMO ")
                oCmd.Parameters.AddWithValue("@COD_INSUMO", Filtro.CodInsumo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared column list for the single-entry and filtered loads. It ends after the table alias P
    ''' with a trailing space so that WHERE and filter text can be appended directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As StringBuilder = New StringBuilder

        sb.Append("SELECT" & vbTab & "COD_CENTRAL ")
        sb.Append("" & vbTab & ",COD_MATERIAL ")
        sb.Append("" & vbTab & ",COD_PROCEDIMENTO ")
        sb.Append("" & vbTab & ",COD_TIPO_CL ")
        sb.Append("" & vbTab & ",COD_TIPO_EQUIPE ")
        sb.Append("" & vbTab & ",COD_USUARIO ")
        sb.Append("" & vbTab & ",COD_VALOR ")
        sb.Append("" & vbTab & ",DATA_ATUALIZACAO ")
        sb.Append("" & vbTab & ",DESCRICAO ")
        sb.Append("" & vbTab & ",TIPO_INSUMO ")
        ' The row version is read as INT so that CarregaDR can store it in the Integer?
        ' _Tstamp. Salva casts the column the same way to compare it in its WHERE
        ' clause.
        sb.Append("" & vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("" & vbTab & ",VALOR ")
        sb.Append("" & vbTab & ",COD_INSUMO ")
        sb.Append("FROM" & vbTab & "CONTAS_VALORES AS P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into the matching fields of obj, turning DBNull into Nothing
    ''' for numbers and dates and into String.Empty for the two text columns. The reader must
    ''' contain every column named here, as SqlSelect provides, or the lookup throws. DirectCast
    ''' performs no conversion, so each column must arrive as exactly Int32, DateTime or Decimal,
    ''' which is why TSTAMP is cast to INT in SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOContaValor)

        If oDR("COD_CENTRAL") IsNot DBNull.Value Then
            obj._CodCentral = DirectCast(oDR("COD_CENTRAL"), Integer?)
        Else
            obj._CodCentral = Nothing
        End If
        If oDR("COD_MATERIAL") IsNot DBNull.Value Then
            obj._CodMaterial = DirectCast(oDR("COD_MATERIAL"), Integer?)
        Else
            obj._CodMaterial = Nothing
        End If
        If oDR("COD_PROCEDIMENTO") IsNot DBNull.Value Then
            obj._CodProcedimento = DirectCast(oDR("COD_PROCEDIMENTO"), Integer?)
        Else
            obj._CodProcedimento = Nothing
        End If
        If oDR("COD_TIPO_CL") IsNot DBNull.Value Then
            obj._CodTipoCl = DirectCast(oDR("COD_TIPO_CL"), Integer?)
        Else
            obj._CodTipoCl = Nothing
        End If
        If oDR("COD_TIPO_EQUIPE") IsNot DBNull.Value Then
            obj._CodTipoEquipe = DirectCast(oDR("COD_TIPO_EQUIPE"), Integer?)
        Else
            obj._CodTipoEquipe = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("COD_VALOR") IsNot DBNull.Value Then
            obj._CodValor = DirectCast(oDR("COD_VALOR"), Integer?)
        Else
            obj._CodValor = Nothing
        End If
        If oDR("DATA_ATUALIZACAO") IsNot DBNull.Value Then
            obj._DataAtualizacao = DirectCast(oDR("DATA_ATUALIZACAO"), DateTime?)
        Else
            obj._DataAtualizacao = Nothing
        End If
        ' Text columns map NULL to String.Empty, and Salva sends an empty string back as NULL. A
        ' NULL DESCRICAO or COD_INSUMO therefore survives a load followed by a save, but an empty
        ' string is never stored.
        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If
        If oDR("TIPO_INSUMO") IsNot DBNull.Value Then
            obj._TipoInsumo = DirectCast(oDR("TIPO_INSUMO"), Integer?)
        Else
            obj._TipoInsumo = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("VALOR") IsNot DBNull.Value Then
            obj._Valor = DirectCast(oDR("VALOR"), Decimal?)
        Else
            obj._Valor = Nothing
        End If
        If oDR("COD_INSUMO") IsNot DBNull.Value Then
            obj._CodInsumo = CType(oDR("COD_INSUMO"), String)
        Else
            obj._CodInsumo = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodValor has no value, and otherwise updates the row with that COD_VALOR.
    ''' On success, _CodValor and _Tstamp match the stored row. Without Trans, every statement runs
    ''' in a transaction begun, committed or rolled back here, and Finally releases the connection
    ''' on every path. A duplicate-key SqlException gets its own message, an update that changes no
    ''' row gets WDadoAlteradoM, and every other failure gets a general save message.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOContaValor, Optional Trans As Object = Nothing)

        ' bInsert records which statement was built, so that only an insert reads back the new key
        ' afterwards.
        Dim bInsert As Boolean
        ' bExternalTrans is False when Trans was not passed, and this method then opens, commits or
        ' rolls back and releases its own transaction and connection. It is True when the
        ' caller supplied Trans, and the caller keeps ownership of both.
        Dim bExternalTrans As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            ' The transaction begins inside Try, so a failure to begin it is wrapped like any
            ' other error and Finally still releases the connection.
            If Not bExternalTrans Then Trans = cn.BeginTransaction

            Using cm As New SqlClient.SqlCommand()
                cm.Connection = cn
                cm.Transaction = Trans

                sb = New StringBuilder

                With cm
                    ' A missing key is the only test for a new row, so an object filled from a row
                    ' that has a COD_VALOR always goes down the update path.
                    If Not obj._CodValor.HasValue Then
                        bInsert = True

                        ' COD_VALOR and TSTAMP are absent from the column list, so the database
                        ' supplies both values. They are read back once the insert has run.
                        sb.Append("INSERT INTO CONTAS_VALORES( ")
                        sb.Append("" & vbTab & "COD_CENTRAL ")
                        sb.Append("" & vbTab & ",COD_MATERIAL ")
                        sb.Append("" & vbTab & ",COD_PROCEDIMENTO ")
                        sb.Append("" & vbTab & ",COD_TIPO_CL ")
                        sb.Append("" & vbTab & ",COD_TIPO_EQUIPE ")
                        sb.Append("" & vbTab & ",COD_USUARIO ")
                        sb.Append("" & vbTab & ",DATA_ATUALIZACAO ")
                        sb.Append("" & vbTab & ",DESCRICAO ")
                        sb.Append("" & vbTab & ",TIPO_INSUMO ")
                        sb.Append("" & vbTab & ",COD_INSUMO ")
                        sb.Append("" & vbTab & ",VALOR ")
                        sb.Append(") VALUES ( ")
                        sb.Append("" & vbTab & "@COD_CENTRAL ")
                        sb.Append("" & vbTab & ",@COD_MATERIAL ")
                        sb.Append("" & vbTab & ",@COD_PROCEDIMENTO ")
                        sb.Append("" & vbTab & ",@COD_TIPO_CL ")
                        sb.Append("" & vbTab & ",@COD_TIPO_EQUIPE ")
                        sb.Append("" & vbTab & ",@COD_USUARIO ")
                        sb.Append("" & vbTab & ",@DATA_ATUALIZACAO ")
                        sb.Append("" & vbTab & ",@DESCRICAO ")
                        sb.Append("" & vbTab & ",@TIPO_INSUMO ")
                        sb.Append("" & vbTab & ",@COD_INSUMO ")
                        sb.Append("" & vbTab & ",@VALOR ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE CONTAS_VALORES SET ")
                        sb.Append("" & vbTab & "COD_CENTRAL = @COD_CENTRAL ")
                        sb.Append("" & vbTab & ",COD_MATERIAL = @COD_MATERIAL ")
                        sb.Append("" & vbTab & ",COD_PROCEDIMENTO = @COD_PROCEDIMENTO ")
                        sb.Append("" & vbTab & ",COD_TIPO_CL = @COD_TIPO_CL ")
                        sb.Append("" & vbTab & ",COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                        sb.Append("" & vbTab & ",COD_USUARIO = @COD_USUARIO ")
                        sb.Append("" & vbTab & ",DATA_ATUALIZACAO = @DATA_ATUALIZACAO ")
                        sb.Append("" & vbTab & ",DESCRICAO = @DESCRICAO ")
                        sb.Append("" & vbTab & ",TIPO_INSUMO = @TIPO_INSUMO ")
                        sb.Append("" & vbTab & ",COD_INSUMO = @COD_INSUMO ")
                        sb.Append("" & vbTab & ",VALOR = @VALOR ")
                        sb.Append("WHERE" & vbTab & "COD_VALOR = @COD_VALOR ")
                        ' @COD_VALOR is added only in the update branch, since the insert text
                        ' never refers to it.
                        .Parameters.AddWithValue("@COD_VALOR", obj._CodValor.Value)
                        ' Optimistic concurrency check. @TSTAMP holds the INT form that
                        ' SqlSelect produced from the row version, and the column is cast the
                        ' same way here for the comparison. If the row changed after it was loaded, or
                        ' was deleted, no row matches, nothing is updated and the zero-row
                        ' branch below raises WDadoAlteradoM. Any change to the cast in
                        ' SqlSelect must be matched here.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' The eleven column parameters are added after either statement text, because
                    ' both texts name the same eleven. SQL Server binds them by name, so the order
                    ' of addition does not matter.
                    If obj._CodCentral.HasValue Then
                        .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                    Else
                        ' A missing value is sent as DBNull with an explicit SqlDbType, so the
                        ' NULL parameter carries a declared column type instead of one inferred
                        ' from the value. The same pattern repeats for each nullable column below.
                        .Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
                        .Parameters("@COD_CENTRAL").Value = DBNull.Value
                    End If
                    If obj._CodMaterial.HasValue Then
                        .Parameters.AddWithValue("@COD_MATERIAL", obj._CodMaterial.Value)
                    Else
                        .Parameters.Add("@COD_MATERIAL", SqlDbType.Int)
                        .Parameters("@COD_MATERIAL").Value = DBNull.Value
                    End If
                    If obj._CodProcedimento.HasValue Then
                        .Parameters.AddWithValue("@COD_PROCEDIMENTO", obj._CodProcedimento.Value)
                    Else
                        .Parameters.Add("@COD_PROCEDIMENTO", SqlDbType.Int)
                        .Parameters("@COD_PROCEDIMENTO").Value = DBNull.Value
                    End If
                    If obj._CodTipoCl.HasValue Then
                        .Parameters.AddWithValue("@COD_TIPO_CL", obj._CodTipoCl.Value)
                    Else
                        .Parameters.Add("@COD_TIPO_CL", SqlDbType.Int)
                        .Parameters("@COD_TIPO_CL").Value = DBNull.Value
                    End If
                    If obj._CodTipoEquipe.HasValue Then
                        .Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
                    Else
                        .Parameters.Add("@COD_TIPO_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_TIPO_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._DataAtualizacao.HasValue Then
                        .Parameters.AddWithValue("@DATA_ATUALIZACAO", obj._DataAtualizacao.Value)
                    Else
                        .Parameters.Add("@DATA_ATUALIZACAO", SqlDbType.DateTime)
                        .Parameters("@DATA_ATUALIZACAO").Value = DBNull.Value
                    End If
                    ' An empty or Nothing description is written as NULL, the counterpart of
                    ' CarregaDR reading NULL as String.Empty.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If obj._TipoInsumo.HasValue Then
                        .Parameters.AddWithValue("@TIPO_INSUMO", obj._TipoInsumo.Value)
                    Else
                        .Parameters.Add("@TIPO_INSUMO", SqlDbType.Int)
                        .Parameters("@TIPO_INSUMO").Value = DBNull.Value
                    End If
                    If obj._Valor.HasValue Then
                        .Parameters.AddWithValue("@VALOR", obj._Valor.Value)
                    Else
                        .Parameters.Add("@VALOR", SqlDbType.Decimal)
                        .Parameters("@VALOR").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._CodInsumo) Then
                        .Parameters.AddWithValue("@COD_INSUMO", obj._CodInsumo)
                    Else
                        .Parameters.Add("@COD_INSUMO", SqlDbType.VarChar)
                        .Parameters("@COD_INSUMO").Value = DBNull.Value
                    End If
                    .CommandText = sb.ToString()

                    ' Zero affected rows is treated as a failed concurrency check. When this
                    ' method owns the transaction it rolls back here, and with a caller's
                    ' transaction the rollback is left to the caller. Exit Try skips the rest of
                    ' the block, Finally releases the connection, and the stored oex is thrown
                    ' after End Try.
                    If (.ExecuteNonQuery() = 0) Then
                        oex = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabCONTASVALORESSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    End If
                End With

                If bInsert Then
                    cm.Parameters.Clear()
                    ' @@IDENTITY returns the last identity value generated on this connection in
                    ' any scope. It is read straight after the insert, on the same command and
                    ' transaction.
                    cm.CommandText = "SELECT @@IDENTITY"
                    obj._CodValor = CType(cm.ExecuteScalar, Integer)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cm.Parameters.Clear()
                cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONTAS_VALORES WHERE COD_VALOR = @COD_VALOR"
                cm.Parameters.AddWithValue("@COD_VALOR", obj._CodValor.Value)
                obj._Tstamp = CType(cm.ExecuteScalar, Integer)
            End Using

            ' The commit comes only after the key and TSTAMP have been read back, so a failure in
            ' either of those reads rolls back the insert or update as well.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Only the two duplicate-key error numbers get the dedicated message, which is built
            ' from further Valor entries. Every other SqlException gets the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ' Cadastro Duplicao
                oex = New ApplicationException(String.Format(Valor("WErroJaCadastradoM"), Valor("TabCONTASVALORESSingular"), String.Format("{0} {1}, {2},{3} e {4}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmContasValoresColTipoCliente"), Valor("frmContasValoresColTipoEquipe"), Valor("frmContasValoresColProcedimento"), Valor("frmContasValoresColMaterial"))), ex)
            Else
                oex = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCONTASVALORESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction has been
                ' committed or ended by the server. This check therefore skips a rollback that
                ' would itself throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing inside Catch still runs Finally, so the connection is released before the
            ' exception leaves. The Throw after End Try is reached only through Exit Try.
            Throw oex
        Catch ex As Exception
            oex = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCONTASVALORESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oex
        Finally
            ' Finally runs on success, on Exit Try and on both rethrows. With a caller's
            ' transaction the connection stays open for the caller.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)
        End Try

        If Not oex Is Nothing Then Throw oex

    End Sub

    ''' <summary>
    ''' Deletes the row whose COD_VALOR is obj._CodValor, inside its own transaction unless Trans is
    ''' given. No TSTAMP comparison is made and the affected-row count is not read, so a row that is
    ''' already gone raises no error. A SqlException numbered SQL_POSSUI_DEPENDENCIAS gets a
    ''' dependency message. Other failures, including a missing _CodValor whose .Value throws, get
    ''' the general removal message.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOContaValor, Optional Trans As Object = Nothing)

        Dim bExternalTrans As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oex As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' erro na conexão com o banco de dados
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCONTASVALORESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            ' As in Salva, the transaction begins inside Try, so a failure to begin it is wrapped
            ' and the connection is still released after the Try.
            If Not bExternalTrans Then Trans = cn.BeginTransaction

            Using cm As New SqlClient.SqlCommand()
                cm.Connection = cn
                cm.Transaction = Trans

                With cm
                    sb = New StringBuilder
                    sb.Append("DELETE FROM CONTAS_VALORES ")
                    sb.Append("WHERE" & vbTab & "COD_VALOR = @COD_VALOR ")
                    .Parameters.AddWithValue("@COD_VALOR", obj._CodValor.Value)
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oex = New ApplicationException(String.Format(Valor("WErroDependenciaM"), Valor("TabCONTASVALORESSingular")), ex)
            Else
                oex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCONTASVALORESSingular")), ex)
            End If
            ' Unlike Salva, these catches store the error without throwing, so execution falls
            ' through to the release below before oex is thrown.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCONTASVALORESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Runs after both success and failure, because neither catch throws. Any stored error is
        ' raised only once the connection has been returned.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)

        If Not oex Is Nothing Then Throw oex

    End Sub

#End Region

End Class
