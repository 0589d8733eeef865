' Reads and writes rows of the FATOS_CAUSADORES table for BOFatoCausador objects through shared
' methods. Every read starts from the text built by SqlSelect, is narrowed by MontaFiltros, and
' maps each row through CarregaDR, so these three must agree on column names and on the alias P.
' Salva and Remove change the main table and then its history copy inside one transaction, and
' Salva sends the TSTAMP read back after each write so that an update whose TSTAMP no longer
' matches is refused. Each public method either reuses the connection of a transaction the caller
' passes, or obtains its own connection and releases it. Any failure reaches the caller as an
' ApplicationException wrapping the original error.
Imports TeldeRex

Public Class DBFatoCausador

    Friend BOFatoCausador As Object

#Region "CRUD"

    ''' <summary>
    ''' Loads the row whose COD_FATO equals CodFato into obj and returns True. It returns False and
    ''' leaves obj untouched when no row matches. With no Trans it connects to obj.CurrentDB. With
    ''' Trans it reuses Trans.Connection and enlists the command in that transaction, and it leaves
    ''' that connection for the caller to manage.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFatoCausador, ByVal CodFato As Integer,
                                    Optional ByVal Trans As Object = Nothing) As Boolean
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bExist As Boolean = False
        Dim dbcn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown at once. Nothing has been opened yet that would
                ' need releasing.
                dbcn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            ' Trans is late bound, so its Connection member is resolved at run time. An object
            ' without one raises its error here, outside the wrapping Try below.
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            sbSql = New System.Text.StringBuilder
            sbSql.Append(SqlSelect)
            sbSql.Append("WHERE  COD_FATO = @COD_FATO ")
            Using oCmd As New SqlClient.SqlCommand(sbSql.ToString, dbcn)
                oCmd.Parameters.AddWithValue("@COD_FATO", CodFato)
                ' SqlCommand throws when its connection has a pending transaction the command is
                ' not enlisted in, so the caller's transaction must be attached before executing.
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                ' COD_FATO is matched with equality and only one Read is made, so at most one row
                ' is copied into obj.
                If oDR.Read Then
                    bExist = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ee As Exception
            ' The reader can still be open here if ExecuteReader succeeded and CarregaDR then
            ' threw, so it is handed to DBControl.FechaDataReader before the connection is
            ' released.
            DBControl.FechaDataReader(oDR)
            ' The error is stored rather than thrown so that the connection obtained above is
            ' released first. Line order below: release, then throw.
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
        End Try
        ' Only a connection this method obtained is released. A caller's transaction connection
        ' stays open for further work.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex
        Return bExist
    End Function

    ''' <summary>
    ''' Same as Carrega but matches on NOME, and reads from obj.CurrentDB as Carrega
    ''' does. Salva reports a duplicate-key error against NOME; if several rows
    ''' matched, only the first row read is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOFatoCausador, ByVal Nome As String, _
     Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlClient.SqlCommand
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bExist As Boolean = False
        Dim dbcn As SqlClient.SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbcn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            ' The command is disposed in the inner Finally whether the query succeeds or fails.
            ' The outer Catch then turns the failure into the wrapped error.
            oCmd = New SqlClient.SqlCommand
            Try
                sbSql = New System.Text.StringBuilder
                sbSql.Append(SqlSelect)
                sbSql.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = dbcn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bExist = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close means that if Dispose throws, the outer Catch passes
                ' Nothing to DBControl.FechaDataReader rather than an already closed reader.
                oDR = Nothing
            Finally
                oCmd.Dispose()
            End Try
        Catch ee As Exception
            DBControl.FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex
        ' The function declares no return type, so callers receive this Boolean as Object. It is
        ' True only when a row with that NOME was found.
        Return bExist
    End Function

#End Region

#Region "LISTAS"

    ''' <summary>
    ''' Fills a pick list with the code and name of the rows that match Filtro, leaving out every
    ''' code already in oExceptionList, ordered by name. Both lists are late bound. oExceptionList
    ''' needs an Items collection of SyleNia.ListItem, and oList is either an
    ''' AutoCompleteStringCollection or anything with Items.Clear and Items.Add.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFatoCausador, ByVal oExceptionList As Object, _
     Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlClient.SqlCommand
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim dbcn As SqlClient.SqlConnection = Nothing

        If Trans Is Nothing Then
            Try
                ' With no Trans this list always reads eDatabases.Producao. There is no object
                ' here whose CurrentDB could choose otherwise.
                dbcn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sbSql = New System.Text.StringBuilder
                sbSql.Append("SELECT" & vbTab)
                ' nMaxReg of zero or less means no limit. For example, nMaxReg = 50 gives
                ' "SELECT<tab>TOP 50 COD_FATO, NOME ...".
                If nMaxReg > 0 Then
                    sbSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sbSql.Append("COD_FATO, NOME ")
                sbSql.Append("FROM" & vbTab & "FATOS_CAUSADORES AS P ")
                ' MontaFiltros sets bWhere to True when it wrote a WHERE, and this decides whether
                ' the exclusion clause below opens with WHERE or AND.
                MontaFiltros(Filtro, sbSql, oCmd, bWhere)
                'Carrega o filtro de exceção para o ListAka 
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sbSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sbSql.Append(" AND ")
                    End If
                    sbSql.Append(" COD_FATO NOT IN ( ")
                    Dim sbNot As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded code becomes its own numbered parameter. For example, three
                    ' items give "COD_FATO NOT IN ( @Exc0,@Exc1,@Exc2 )". The @Exc names cannot
                    ' clash with the parameter names MontaFiltros adds. An empty exception list
                    ' adds no clause.
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If sbNot.Length > 0 Then sbNot.Append(",")
                        sbNot.Append("@Exc" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sbSql.Append(sbNot.ToString)
                    sbSql.Append(" ) ")
                End If
                ' ORDER BY 2 sorts by the second selected column, NOME. This holds whether or not
                ' TOP was inserted, because TOP does not add a column.
                sbSql.Append("ORDER BY 2 ")
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = dbcn
                ' Trans is assigned late bound here. It must be the SqlTransaction that owns dbcn,
                ' or the command will not run.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader
                ' The target is recognised by its simple type name. This branch only appends
                ' names, column 1, and does not clear what the collection already holds.
                If oList.GetType().Name = "AutoCompleteStringCollection" Then
                    'Esta classe só tem o método Add logo podemos invocá-la aqui
                    While oDR.Read
                        oList.Add(oDR(1).ToString)
                    End While
                Else
                    'Pode ser um ComboBox, o nosso ListBox, etc...
                    'Para todos eles é usada a mesma construção:
                    oList.Items.Clear()
                    While oDR.Read
                        ' The name, column 1, is the first constructor argument and the code,
                        ' column 0, the second. CStr throws on a DBNull, so a row with NULL NOME
                        ' ends the load with the wrapped error.
                        oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                    End While
                End If
                oDR.Close()
                oDR = Nothing
            Finally
                oCmd.Dispose()
            End Try
        Catch ee As Exception
            DBControl.FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabFATOS_CAUSADORESPlural")), ee)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Returns one new BOFatoCausador per row matching filtro, or an empty list when none match. No
    ''' ORDER BY is added, so the order is whatever the server returns. With no trans it reads
    ''' eDatabases.Producao.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal filtro As FiltroFatoCausador, _
     Optional ByVal maxReg As Integer = 0, Optional ByVal trans As Object = Nothing) As List(Of BOFatoCausador)
        Dim oCmd As SqlClient.SqlCommand
        Dim dbcn As SqlClient.SqlConnection
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim obj As BOFatoCausador
        Dim collection As New List(Of BOFatoCausador)

        If trans Is Nothing Then
            Try
                dbcn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            dbcn = CType(trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sbSql = New System.Text.StringBuilder(SqlSelect)
                ' Replace changes every "SELECT" in the builder. SqlSelect contains exactly one,
                ' at its start, so maxReg = 10 turns "SELECT<tab>COD_FATO" into "SELECT TOP
                ' 10<tab>COD_FATO". Zero or less leaves the text unchanged.
                If maxReg > 0 Then sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", maxReg.ToString))
                MontaFiltros(filtro, sbSql, oCmd, bWhere)
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = dbcn
                If trans IsNot Nothing Then oCmd.Transaction = trans
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    ' A fresh object per row keeps list entries independent. CarregaDR fills only
                    ' the column fields, so other members keep their constructor defaults.
                    obj = New BOFatoCausador
                    CarregaDR(oDR, obj)
                    collection.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            Finally
                oCmd.Dispose()
            End Try

        Catch ee As Exception
            DBControl.FechaDataReader(oDR)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabFATOS_CAUSADORESPlural")), ee)
        End Try

        ' The connection is released before the stored error is thrown, and only when this method
        ' obtained it.
        If trans Is Nothing Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex
        Return collection
    End Function


#End Region

#Region "INFRA"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFatoCausador, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodFato.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Conditions use the alias P, so the FROM clause they follow must declare
                ' FATOS_CAUSADORES AS P. Both SqlSelect and the pick-list query do.
                sb.Append(vbTab & "P.COD_FATO = @CodFato ")
                oCmd.Parameters.AddWithValue("@CodFato", Filtro.CodFato.Value)
            End If
            If Filtro.CodFatoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_FATO >= @CodFatoI ")
                oCmd.Parameters.AddWithValue("@CodFatoI", Filtro.CodFatoI.Value)
            End If
            If Filtro.CodFatoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_FATO <= @CodFatoF ")
                oCmd.Parameters.AddWithValue("@CodFatoF", Filtro.CodFatoF.Value)
            End If
            ' VB treats Nothing as equal to String.Empty here, so both skip the filter. The value
            ' is used with LIKE as given, so the caller must supply any % wildcards; without them
            ' this is an exact match.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            If Filtro.CodTS.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TS = @CodTS ")
                oCmd.Parameters.AddWithValue("@CodTS", Filtro.CodTS.Value)
            End If
            If Filtro.Fluxo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.FLUXO = @Fluxo ")
                oCmd.Parameters.AddWithValue("@Fluxo", Filtro.Fluxo.Value)
            End If
            If Filtro.Gravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade.Value)
            End If
            If Filtro.CodTipoTransporte.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPOS_TRANSPORTE = @CodTipoTransporte ")
                oCmd.Parameters.AddWithValue("@CodTipoTransporte", Filtro.CodTipoTransporte.Value)
            End If
            If Filtro.CodTipoTransporteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPOS_TRANSPORTE >= @CodTipoTransporteI ")
                oCmd.Parameters.AddWithValue("@CodTipoTransporteI", Filtro.CodTipoTransporteI.Value)
            End If
            If Filtro.CodTipoTransporteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_TIPOS_TRANSPORTE <= @CodTipoTransporteF ")
                oCmd.Parameters.AddWithValue("@CodTipoTransporteF", Filtro.CodTipoTransporteF.Value)
            End If
            If Filtro.CodMotivoTransporte.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_MOTIVOS_TRANSPORTE = @CodMotivoTransporte ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporte", Filtro.CodMotivoTransporte.Value)
            End If
            If Filtro.CodMotivoTransporteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_MOTIVOS_TRANSPORTE >= @CodMotivoTransporteI ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporteI", Filtro.CodMotivoTransporteI.Value)
            End If
            If Filtro.CodMotivoTransporteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_MOTIVOS_TRANSPORTE <= @CodMotivoTransporteF ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporteF", Filtro.CodMotivoTransporteF.Value)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Builds the column list and FROM clause that every read extends. It ends with a space and has
    ''' no WHERE, so callers can append MontaFiltros output or ORDER BY directly. Each column listed
    ''' here must match a name CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbSql As New System.Text.StringBuilder

        sbSql.Append("SELECT" & vbTab & "COD_FATO ")
        sbSql.Append(vbTab & ",NOME ")
        sbSql.Append(vbTab & ",FLUXO ")
        sbSql.Append(vbTab & ",COD_TS ")
        sbSql.Append(vbTab & ",COD_CID10 ")
        sbSql.Append(vbTab & ",GRAVIDADE ")
        ' TSTAMP is a rowversion. It is cast to INT so it fits the object's Integer? field, and
        ' Salva casts the column the same way to compare.
        sbSql.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sbSql.Append(vbTab & ",COD_TIPOS_TRANSPORTE ")
        sbSql.Append(vbTab & ",COD_MOTIVOS_TRANSPORTE ")
        sbSql.Append(vbTab & ",COD_MOTIVOS_MANTER_REGULACAO ")
        ' The alias P is required by the conditions MontaFiltros writes.
        sbSql.Append("FROM" & vbTab & "FATOS_CAUSADORES AS P ")
        Return sbSql.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields, so Read must already have returned True.
    ''' DBNull becomes Nothing for the integer fields and String.Empty for NOME. Columns are looked
    ''' up by name, so a column missing from the SELECT raises an error from the reader.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOFatoCausador)

        If oDR("COD_FATO") IsNot System.DBNull.Value Then
            obj._CodFato = CType(oDR("COD_FATO"), Integer?)
        Else
            obj._CodFato = Nothing
        End If
        If oDR("NOME") IsNot System.DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            ' NULL NOME becomes String.Empty, and ParametrosSqlCommand turns an empty name back
            ' into NULL, so a NULL name survives a load and save unchanged.
            obj._Nome = String.Empty
        End If
        If oDR("COD_TS") IsNot System.DBNull.Value Then
            obj._CodTS = CType(oDR("COD_TS"), Integer?)
        Else
            obj._CodTS = Nothing
        End If
        If oDR("COD_CID10") IsNot System.DBNull.Value Then
            obj._CodCid10 = CType(oDR("COD_CID10"), Integer?)
        Else
            obj._CodCid10 = Nothing
        End If
        If oDR("FLUXO") IsNot System.DBNull.Value Then
            obj._Fluxo = CType(oDR("FLUXO"), Integer?)
        Else
            obj._Fluxo = Nothing
        End If
        If oDR("GRAVIDADE") IsNot System.DBNull.Value Then
            obj._Gravidade = CType(oDR("GRAVIDADE"), Integer?)
        Else
            obj._Gravidade = Nothing
        End If
        If oDR("TSTAMP") IsNot System.DBNull.Value Then
            ' TSTAMP arrives already cast to INT by SqlSelect. This is the value Salva later
            ' compares in its UPDATE.
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("COD_TIPOS_TRANSPORTE") IsNot System.DBNull.Value Then
            obj._CodTipoTransporte = CType(oDR("COD_TIPOS_TRANSPORTE"), Integer?)
        Else
            obj._CodTipoTransporte = Nothing
        End If
        If oDR("COD_MOTIVOS_TRANSPORTE") IsNot System.DBNull.Value Then
            obj._CodMotivoTransporte = CType(oDR("COD_MOTIVOS_TRANSPORTE"), Integer?)
        Else
            obj._CodMotivoTransporte = Nothing
        End If
        If oDR("COD_MOTIVOS_MANTER_REGULACAO") IsNot System.DBNull.Value Then
            obj._CodMotivoManterRegulacao = CType(oDR("COD_MOTIVOS_MANTER_REGULACAO"), Integer?)
        Else
            obj._CodMotivoManterRegulacao = Nothing
        End If
    End Sub

#End Region

#Region "DML"

    ''' <summary>
    ''' Inserts obj when _CodFato is Nothing and updates it otherwise, then writes the same change
    ''' to the history table in the same transaction. bExternalTrans is True when the caller passed the
    ''' transaction. In that case the caller commits or rolls back, and Salva only throws. When
    ''' Salva opens its own transaction, any failure rolls back both tables.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFatoCausador, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlClient.SqlCommand
        Dim dbcn As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWasNew As Boolean
        Dim bExternalTrans As Boolean
        Dim SQLTable As String

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbcn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            bExternalTrans = True
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Controle de transação e chave
            If Not bExternalTrans Then Trans = dbcn.BeginTransaction

            oCmd = New SqlClient.SqlCommand
            Try
                oCmd.Connection = dbcn
                oCmd.Transaction = Trans
                ' XACT_ABORT ON makes SQL Server roll back the whole transaction when any
                ' statement raises a run-time error. This keeps a failing write to the linked
                ' history table from leaving only the main-table change in place.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sbSql = New System.Text.StringBuilder
                ' A Nothing key marks a new row. The INSERT leaves out COD_FATO and TSTAMP, and
                ' the key the server assigns is read back with SELECT @@IDENTITY below.
                If obj._CodFato Is Nothing Then
                    bWasNew = True
                    sbSql.Append("INSERT INTO FATOS_CAUSADORES( ")
                    sbSql.Append(vbTab & "NOME ")
                    sbSql.Append(vbTab & ",FLUXO ")
                    sbSql.Append(vbTab & ",COD_TS ")
                    sbSql.Append(vbTab & ",COD_CID10 ")
                    sbSql.Append(vbTab & ",GRAVIDADE ")
                    sbSql.Append(vbTab & ",COD_TIPOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_MANTER_REGULACAO ")
                    sbSql.Append(") VALUES ( ")
                    sbSql.Append(vbTab & "@NOME ")
                    sbSql.Append(vbTab & ",@FLUXO ")
                    sbSql.Append(vbTab & ",@COD_TS ")
                    sbSql.Append(vbTab & ",@COD_CID10 ")
                    sbSql.Append(vbTab & ",@GRAVIDADE ")
                    sbSql.Append(vbTab & ",@COD_TIPOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",@COD_MOTIVOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",@COD_MOTIVOS_MANTER_REGULACAO ")
                    sbSql.Append(") ")
                Else
                    sbSql.Append("UPDATE FATOS_CAUSADORES SET ")
                    sbSql.Append(vbTab & "NOME = @NOME ")
                    sbSql.Append(vbTab & ",FLUXO = @FLUXO ")
                    sbSql.Append(vbTab & ",COD_TS = @COD_TS ")
                    sbSql.Append(vbTab & ",COD_CID10 = @COD_CID10 ")
                    sbSql.Append(vbTab & ",GRAVIDADE = @GRAVIDADE ")
                    sbSql.Append(vbTab & ",COD_TIPOS_TRANSPORTE = @COD_TIPOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_TRANSPORTE = @COD_MOTIVOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_MANTER_REGULACAO = @COD_MOTIVOS_MANTER_REGULACAO ")
                    sbSql.Append("WHERE" & vbTab & "COD_FATO = @COD_FATO ")
                    ' This is an optimistic check. If obj was loaded with TSTAMP 1234 and another
                    ' save has since changed the row's TSTAMP, no row matches and the update
                    ' affects zero rows.
                    sbSql.Append("AND" & vbTab & "CAST([TSTAMP] AS INT) = @TSTAMP ")
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If
                ' ParametrosSqlCommand adds @COD_FATO only when the key is set. The INSERT
                ' therefore gets no @COD_FATO, and the UPDATE gets it for its WHERE.
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sbSql.ToString
                ' Zero rows means the row was deleted or its TSTAMP changed since obj was loaded.
                ' The stored error is thrown at the end. Only an own transaction is rolled back
                ' here; a caller's transaction is left for the caller to end.
                If oCmd.ExecuteNonQuery = 0 Then
                    ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabFATOS_CAUSADORESSingular")))
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    GoTo SAIDA
                End If

                If DBControl.UtilizarLinkServer Then
                    ' The history table lives in the database named by DBControl.UserDW, prefixed
                    ' with the SAPH_Historico linked server when UtilizarLinkServer is set. For
                    ' example, UserDW "Hist" gives "Hist.dbo.FATOS_CAUSADORES" or
                    ' "SAPH_Historico.Hist.dbo.FATOS_CAUSADORES".
                    SQLTable = String.Format("SAPH_Historico.{0}.dbo.FATOS_CAUSADORES", DBControl.UserDW)
                Else
                    SQLTable = String.Format("{0}.dbo.FATOS_CAUSADORES", DBControl.UserDW)
                End If

                sbSql = New System.Text.StringBuilder
                If bWasNew Then
                    ' The insert parameters are cleared because SELECT @@IDENTITY takes none. The
                    ' key it returns is stored in obj before ParametrosSqlCommand runs again, so
                    ' the history insert receives @COD_FATO.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodFato = CInt(oCmd.ExecuteScalar)

                    ' The history row copies the main row under the same COD_FATO, with no TSTAMP
                    ' column.
                    sbSql.Append(String.Format("INSERT INTO {0}(COD_FATO, NOME, FLUXO, COD_TS, COD_CID10, GRAVIDADE, COD_TIPOS_TRANSPORTE, COD_MOTIVOS_TRANSPORTE, COD_MOTIVOS_MANTER_REGULACAO ", SQLTable))
                    sbSql.Append(") VALUES ( ")
                    sbSql.Append(vbTab & "@COD_FATO ")
                    sbSql.Append(vbTab & ",@NOME ")
                    sbSql.Append(vbTab & ",@FLUXO ")
                    sbSql.Append(vbTab & ",@COD_TS ")
                    sbSql.Append(vbTab & ",@COD_CID10 ")
                    sbSql.Append(vbTab & ",@GRAVIDADE ")
                    sbSql.Append(vbTab & ",@COD_TIPOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",@COD_MOTIVOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",@COD_MOTIVOS_MANTER_REGULACAO ")
                    sbSql.Append(") ")
                Else
                    ' Clearing drops @TSTAMP and the old values. The history update is matched on
                    ' COD_FATO alone, with no version check.
                    oCmd.Parameters.Clear()
                    sbSql.Append(String.Format("UPDATE {0} SET ", SQLTable))
                    sbSql.Append(vbTab & "NOME = @NOME ")
                    sbSql.Append(vbTab & ",FLUXO = @FLUXO ")
                    sbSql.Append(vbTab & ",COD_TS = @COD_TS ")
                    sbSql.Append(vbTab & ",COD_CID10 = @COD_CID10 ")
                    sbSql.Append(vbTab & ",GRAVIDADE = @GRAVIDADE ")
                    sbSql.Append(vbTab & ",COD_TIPOS_TRANSPORTE = @COD_TIPOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_TRANSPORTE = @COD_MOTIVOS_TRANSPORTE ")
                    sbSql.Append(vbTab & ",COD_MOTIVOS_MANTER_REGULACAO = @COD_MOTIVOS_MANTER_REGULACAO ")
                    sbSql.Append("WHERE" & vbTab & "COD_FATO = @COD_FATO ")
                End If
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sbSql.ToString
                ' The history write must also touch a row. If the history table has no row with
                ' this COD_FATO, the save fails, and with an own transaction the main-table change
                ' is rolled back too.
                If oCmd.ExecuteNonQuery = 0 Then
                    ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabFATOS_CAUSADORESSingular")))
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    GoTo SAIDA
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FATOS_CAUSADORES WHERE COD_FATO = @COD_FATO"
                oCmd.Parameters.AddWithValue("@COD_FATO", obj._CodFato.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            Finally
                oCmd.Dispose()
            End Try
            ' Only an own transaction is committed. A caller's transaction stays open with both
            ' writes pending until the caller ends it.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
' Target of both GoTo jumps on zero affected rows. ex is already set then, so it is thrown after
' Finally runs.
SAIDA:
        Catch sqle As SqlClient.SqlException
            ' The duplicate-key error numbers get a message naming the NOME column. Any other
            ' SqlException gets the generic save message.
            If sqle.Number = SQL_CHAVE_DUPLICADA Or sqle.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabFATOS_CAUSADORESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmFatosCausadoresColNOME"))), sqle)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), sqle)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' A transaction that SQL Server has already rolled back, for example under
                ' XACT_ABORT, reports Connection as Nothing, and calling Rollback on it would
                ' throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            'Tratamento específico acima.
            Throw ex
        Catch ee As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' Runs on every exit. When a new row's save failed, the key and TSTAMP read back are
            ' cleared, so obj still counts as new and the next Salva inserts instead of updating.
            If bWasNew AndAlso ex IsNot Nothing Then obj._CodFato = Nothing : obj._Tstamp = Nothing
            ' Releasing in Finally covers the normal path, the GoTo path and both rethrowing Catch
            ' blocks.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(dbcn)
        End Try

        ' Only the GoTo SAIDA path reaches this point with ex set, because both Catch blocks throw
        ' on their own.
        If ex IsNot Nothing Then Throw ex

    End Sub

    ''' <summary>
    ''' Deletes obj's row from FATOS_CAUSADORES and then the row with the same COD_FATO from the
    ''' history table, in one transaction. Row counts are ignored, so a code that is absent in
    ''' either table is not reported, and no TSTAMP check is made. obj._CodFato must be set: .Value
    ''' on Nothing throws, and that is reported as a removal error. Errors are thrown only after the
    ''' connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFatoCausador, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlClient.SqlCommand
        Dim dbcn As SqlClient.SqlConnection = Nothing
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                dbcn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            End Try
        Else
            bExternalTrans = True
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            If Not bExternalTrans Then Trans = dbcn.BeginTransaction

            oCmd = New SqlClient.SqlCommand
            Try
                oCmd.Connection = dbcn
                oCmd.Transaction = Trans
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        ' As in Salva, XACT_ABORT keeps the two deletes together when the history
                        ' table is reached through the linked server.
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    sbSql = New System.Text.StringBuilder
                    sbSql.Append("DELETE FROM FATOS_CAUSADORES ")
                    sbSql.Append("WHERE" & vbTab & "COD_FATO = @COD_FATO ")
                    .Parameters.AddWithValue("@COD_FATO", obj._CodFato.Value)
                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()

                    sbSql = New System.Text.StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' {0} is the integer key written into the text and {1} the history table
                        ' name, built the same way as in Salva. The @COD_FATO parameter left on
                        ' the command is not referenced by this text.
                        sbSql.Append(String.Format("DELETE FROM {1} WHERE COD_FATO = {0} ", obj._CodFato.Value, String.Format("SAPH_Historico.{0}.dbo.FATOS_CAUSADORES", DBControl.UserDW)))
                    Else
                        sbSql.Append(String.Format("DELETE FROM {1} WHERE COD_FATO = {0} ", obj._CodFato.Value, String.Format("{0}.dbo.FATOS_CAUSADORES", DBControl.UserDW)))
                    End If
                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()

                End With
            Finally
                oCmd.Dispose()
            End Try
            If Not bExternalTrans Then
                ' A caller's transaction is not committed here. The caller ends it after both
                ' deletes.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqle As SqlClient.SqlException
            ' The error number in SQL_POSSUI_DEPENDENCIAS gets its own dependency message. Every
            ' other SqlException gets the generic removal message.
            If sqle.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabFATOS_CAUSADORESSingular")), sqle)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), sqle)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ee As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Release comes before the throw so that an own connection is returned even on failure.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOFatoCausador)
        With oCmd
            If obj._CodFato IsNot Nothing Then
                .Parameters.AddWithValue("@COD_FATO", obj._CodFato.Value)
            End If
            ' Both an empty and a Nothing name are written as NULL, because VB compares Nothing as
            ' equal to String.Empty.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Fluxo IsNot Nothing Then
                .Parameters.AddWithValue("@FLUXO", obj._Fluxo.Value)
            Else
                .Parameters.Add("@FLUXO", SqlDbType.Int)
                .Parameters("@FLUXO").Value = DBNull.Value
            End If
            If obj._Gravidade IsNot Nothing Then
                .Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade.Value)
            Else
                .Parameters.Add("@GRAVIDADE", SqlDbType.Int)
                .Parameters("@GRAVIDADE").Value = DBNull.Value
            End If
            If obj._CodTS IsNot Nothing Then
                .Parameters.AddWithValue("@COD_TS", obj._CodTS.Value)
            Else
                .Parameters.Add("@COD_TS", SqlDbType.Int)
                .Parameters("@COD_TS").Value = DBNull.Value
            End If
            If obj._CodCid10 IsNot Nothing Then
                .Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
            Else
                .Parameters.Add("@COD_CID10", SqlDbType.Int)
                .Parameters("@COD_CID10").Value = DBNull.Value
            End If
            If obj._CodTipoTransporte IsNot Nothing Then
                .Parameters.AddWithValue("@COD_TIPOS_TRANSPORTE", obj._CodTipoTransporte.Value)
            Else
                .Parameters.Add("@COD_TIPOS_TRANSPORTE", SqlDbType.Int)
                .Parameters("@COD_TIPOS_TRANSPORTE").Value = DBNull.Value
            End If
            If obj._CodMotivoTransporte IsNot Nothing Then
                .Parameters.AddWithValue("@COD_MOTIVOS_TRANSPORTE", obj._CodMotivoTransporte.Value)
            Else
                .Parameters.Add("@COD_MOTIVOS_TRANSPORTE", SqlDbType.Int)
                .Parameters("@COD_MOTIVOS_TRANSPORTE").Value = DBNull.Value
            End If
            If obj._CodMotivoManterRegulacao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_MOTIVOS_MANTER_REGULACAO", obj._CodMotivoManterRegulacao.Value)
            Else
                .Parameters.Add("@COD_MOTIVOS_MANTER_REGULACAO", SqlDbType.Int)
                .Parameters("@COD_MOTIVOS_MANTER_REGULACAO").Value = DBNull.Value
            End If
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Fills a DataTable with the SqlSelect columns of the rows matching Filtro, ordered by NOME,
    ''' with TSTAMP as an INT. With no Trans it reads the database given by UseDB, by default
    ''' Producao. An empty table is returned when nothing matches.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroFatoCausador, _
    Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, _
    Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oCmd As SqlClient.SqlCommand
        Dim sbSql As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable
        Dim dbcn As SqlClient.SqlConnection = Nothing

        If Trans Is Nothing Then
            Try
                dbcn = DBControl.GetDBConnection(UseDB)
            Catch ee As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ee)
            End Try
        Else
            dbcn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            oCmd = New SqlClient.SqlCommand
            Try
                sbSql = New System.Text.StringBuilder
                sbSql.Append(SqlSelect)
                ' Same TOP insertion as in CarregaLista. For example, nMaxReg = 5 gives "SELECT
                ' TOP 5<tab>COD_FATO ...".
                If nMaxReg > 0 Then sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sbSql, oCmd, bWhere)
                ' ORDER BY is appended after MontaFiltros because it must follow any WHERE
                ' conditions.
                sbSql.Append("ORDER BY NOME ")
                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = dbcn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                oDT = New DataTable
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill leaves the connection in the state it found it, so releasing it, or leaving
                ' a caller's transaction connection open, is still decided below.
                da.Fill(oDT)
                da.Dispose()
            Finally
                oCmd.Dispose()
            End Try

        Catch ee As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabFATOS_CAUSADORESSingular")), ee)
        End Try
        ' Only a connection obtained here is released, and this happens before the stored error is
        ' thrown.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbcn)
        If ex IsNot Nothing Then Throw ex

        Return oDT
    End Function
End Class
