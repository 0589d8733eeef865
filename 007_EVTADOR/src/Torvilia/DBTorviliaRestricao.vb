' Reads and writes rows of TORVILIA_RESTRICOES, moving each row into a BOTorviliaRestricao. Every
' read starts from the column list in SqlSelect. Carrega and CarregaAK1 add a key condition,
' CarregaArray adds clauses from MontaFiltros, and CarregaDR copies each reader row into an
' object. Salva builds an INSERT or UPDATE whose values come from ParametrosSqlCommand, and Remove
' deletes by key. Both wrap their single command in a transaction they begin themselves unless the
' caller passes one. Every method keeps a failure in oE, releases a connection it took itself, and
' only then throws.
Option Explicit On

Imports System.Text
Imports EVTADOR.DBControl
Imports TeldeRex
Imports EVTADOR.eDatabases
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace Torvilia

    ''' <summary>
    ''' Data access for TORVILIA_RESTRICOES. Each method either opens and releases its own connection
    ''' or joins a caller's SqlTransaction, and reports failures as ApplicationException with
    ''' localized text.
    ''' </summary>
    Public Class DBTorviliaRestricao

        ''' <summary>
        ''' Loads the row whose COD_TORVILIA_RESTRICAO equals CodTorviliaRestricao into obj and
        ''' returns True, or returns False and leaves obj untouched when no row matches. obj must
        ''' already exist, because its CurrentDB picks the database when no transaction is given.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOTorviliaRestricao, ByVal CodTorviliaRestricao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

            Dim oCn As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oE As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bFound As Boolean = False

            'Obtenção da Conexão
            If Trans Is Nothing Then
                ' Connection failures are wrapped at once and thrown directly, since there is
                ' nothing to release yet.
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                End Try
            Else
                ' Trans is typed Object, so Connection is resolved at run time. With a transaction
                ' the method borrows its connection and must never release it.
                oCn = DirectCast(Trans.Connection, SqlConnection)
            End If

            Try

                sb = New StringBuilder()
                sb.Append(SqlSelect())
                ' SqlSelect ends with a space after the table alias, so the condition can follow
                ' directly. The column needs no P. prefix because only one table is queried.
                sb.Append("WHERE  COD_TORVILIA_RESTRICAO = @COD_TORVILIA_RESTRICAO ")

                Using oCmd As New SqlCommand(sb.ToString(), oCn)

                    oCmd.Parameters.AddWithValue("@COD_TORVILIA_RESTRICAO", CodTorviliaRestricao)

                    If Trans IsNot Nothing Then
                        oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                    End If

                    ' A key lookup matches at most one row, so only the first Read is used.
                    oDR = oCmd.ExecuteReader()
                    If oDR.Read() Then
                        bFound = True
                        CarregaDR(oDR, obj)
                    End If

                    oDR.Close()
                End Using

            Catch ex As Exception
                ' The reader is closed before the error is kept rather than thrown, so the
                ' connection release below still runs before oE is raised.
                FechaDataReader(oDR)
                oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
            End Try

            ' Only a connection taken in this method is released. A borrowed one stays open for
            ' the caller's transaction.
            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If oE IsNot Nothing Then
                Throw oE
            End If

            Return bFound
        End Function

        ''' <summary>
        ''' Loads the first row matching both CodEquipe and CodEvento into obj and returns whether
        ''' one was found. The connection, error and release handling is the same as in Carrega.
        ''' With no ORDER BY, if several rows share the pair, the server picks which one comes
        ''' first.
        ''' </summary>
        Public Shared Function CarregaAK1(ByRef obj As BOTorviliaRestricao, ByVal CodEquipe As Integer, ByVal CodEvento As Integer, Optional ByVal Trans As Object = Nothing)

            Dim oCn As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oE As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bFound As Boolean = False

            'Obtenção da Conexão
            If Trans Is Nothing Then
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                End Try
            Else
                oCn = DirectCast(Trans.Connection, SqlConnection)
            End If

            Try

                Using oCmd As New SqlCommand

                    sb = New StringBuilder()
                    sb.Append(SqlSelect())
                    sb.Append("WHERE  COD_EQUIPE = @CodEquipe ")
                    ' Each parameter is added right after the text that names it, so the SQL and
                    ' the parameter collection are built in one pass on the same command.
                    oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
                    sb.Append("AND  COD_EVENTO = @CodEvento ")
                    oCmd.Parameters.AddWithValue("@CodEvento", CodEvento)

                    oCmd.CommandText = sb.ToString
                    oCmd.Connection = oCn
                    If Trans IsNot Nothing Then
                        oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                    End If

                    oDR = oCmd.ExecuteReader()
                    If oDR.Read() Then
                        bFound = True
                        CarregaDR(oDR, obj)
                    End If

                    oDR.Close()
                    ' Clearing oDR after Close means that if a later step fails, the catch block
                    ' has no reader left to close again.
                    oDR = Nothing

                End Using

            Catch ex As Exception
                FechaDataReader(oDR)
                oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
            End Try

            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If oE IsNot Nothing Then
                Throw oE
            End If

            Return bFound
        End Function

        ''' <summary>
        ''' Returns every row that passes Filtro, at most nMaxReg rows when nMaxReg is above zero,
        ''' as a typed array. No matching rows gives an empty array, not Nothing. With no
        ''' transaction, UseDB chooses the database because there is no object to ask.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaRestricao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTorviliaRestricao()

            Dim oCn As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oE As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bHasFilter As Boolean = False
            Dim alRetorno As New ArrayList()
            Dim obj As BOTorviliaRestricao

            'Obtenção da Conexão
            If Trans Is Nothing Then
                Try
                    oCn = GetDBConnection(UseDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                End Try
            Else
                oCn = DirectCast(Trans.Connection, SqlConnection)
            End If
            Try

                Using oCmd As New SqlCommand()
                    sb = New StringBuilder()
                    sb.Append(SqlSelect())
                    ' Replace changes every "SELECT" in the builder, so it has to run before
                    ' MontaFiltros. At that point the text holds only SqlSelect's single SELECT.
                    ' Afterwards the PodeArquivar subquery would also get a TOP. For example,
                    ' nMaxReg = 50 turns "SELECT \tP.COD..." into "SELECT TOP 50 \tP.COD...". A
                    ' value of 0 or less adds no limit.
                    If nMaxReg > 0 Then
                        sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If
                    ' bHasFilter starts False, so the first filter that is set opens the WHERE
                    ' clause. A Nothing filter, or one with no values set, returns all rows.
                    MontaFiltros(Filtro, sb, oCmd, bHasFilter)

                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = oCn
                    If Trans IsNot Nothing Then
                        oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                    End If

                    oDR = oCmd.ExecuteReader()
                    ' A fresh object is made for each row, so no entry in the result shares state
                    ' with another.
                    While oDR.Read()
                        obj = New BOTorviliaRestricao()
                        CarregaDR(oDR, obj)
                        alRetorno.Add(obj)
                    End While

                    oDR.Close()
                    oDR = Nothing

                End Using

            Catch ex As Exception
                FechaDataReader(oDR)
                oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
            End Try

            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If oE IsNot Nothing Then
                Throw oE
            End If

            ' The untyped ArrayList is copied into a BOTorviliaRestricao array. A null filter on
            ' the way in still yields a zero-length array on the way out.
            Return DirectCast(alRetorno.ToArray(GetType(BOTorviliaRestricao)), BOTorviliaRestricao())
        End Function

        ''' <summary>
        ''' Appends one condition for each filter value that is set, in a fixed order, and adds any
        ''' matching parameters to oCmd. bWhere is ByRef and carries whether a WHERE already exists,
        ''' so the first condition starts with WHERE and each later one with AND.
        ''' </summary>
        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaRestricao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

            If Filtro IsNot Nothing Then
                If Filtro.Acao.HasValue Then
                    ' This WHERE-or-AND step repeats before every condition. A new filter must
                    ' copy it, or the SQL will have two WHERE clauses or none.
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ACAO = @Acao ")
                    oCmd.Parameters.AddWithValue("@Acao", Filtro.Acao.Value)
                End If

                If Filtro.CodTorviliaRestricao.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The parameter name does not follow the column name. It only has to match
                    ' between this appended text and the AddWithValue call below.
                    sb.Append("	P.COD_TORVILIA_RESTRICAO = @CodTorviliaServicoTipoSocorro ")
                    oCmd.Parameters.AddWithValue("@CodTorviliaServicoTipoSocorro", Filtro.CodTorviliaRestricao.Value)
                End If

                If Filtro.CodEvento.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_EVENTO = @CodEvento ")
                    oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
                End If

                If Filtro.CodEventoRemocao.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_EVENTO_REMOCAO = @CodEventoRemocao ")
                    oCmd.Parameters.AddWithValue("@CodEventoRemocao", Filtro.CodEventoRemocao.Value)
                End If

                ' This adds no parameter. True gives "P.COD_EVENTO_REMOCAO IS NULL" and False
                ' gives "IS NOT NULL". The tab before NULL supplies the space after NOT.
                If Filtro.CodEventoRemocaoNull.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("P.COD_EVENTO_REMOCAO IS ")
                    If Not Filtro.CodEventoRemocaoNull.GetValueOrDefault(False) Then sb.Append("NOT")
                    sb.Append("	NULL ")
                End If

                If Filtro.CodEquipe.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                    oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
                End If

                If Filtro.ErrosI.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Both ERROS bounds are inclusive. ErrosI = 1 with ErrosF = 3 keeps rows with
                    ' 1, 2 or 3 errors.
                    sb.Append("	P.ERROS >= @ErrosI ")
                    oCmd.Parameters.AddWithValue("@ErrosI", Filtro.ErrosI.Value)
                End If

                If Filtro.ErrosF.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ERROS <= @ErrosF ")
                    oCmd.Parameters.AddWithValue("@ErrosF", Filtro.ErrosF.Value)
                End If

                If Filtro.HorarioRegistroI.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Time ranges are half-open: the start bound uses >= and the end bound uses <.
                    ' HorarioRegistroI = midnight of one day and HorarioRegistroF = midnight of
                    ' the next keeps exactly that day, with no overlap onto the next range.
                    sb.Append("	P.HORARIO_REGISTRO >= @HorarioRegistroI ")
                    oCmd.Parameters.AddWithValue("@HorarioRegistroI", Filtro.HorarioRegistroI.Value)
                End If

                If Filtro.HorarioRegistroF.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_REGISTRO < @HorarioRegistroF ")
                    oCmd.Parameters.AddWithValue("@HorarioRegistroF", Filtro.HorarioRegistroF.Value)
                End If

                If Filtro.HorarioSincronismoI.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_SINCRONISMO >= @HorarioSincronismoI ")
                    oCmd.Parameters.AddWithValue("@HorarioSincronismoI", Filtro.HorarioSincronismoI.Value)
                End If

                If Filtro.HorarioSincronismoF.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_SINCRONISMO < @HorarioSincronismoF ")
                    oCmd.Parameters.AddWithValue("@HorarioSincronismoF", Filtro.HorarioSincronismoF.Value)
                End If

                If Filtro.IdRestricao.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_RESTRICAO = @IdRestricao ")
                    oCmd.Parameters.AddWithValue("@IdRestricao", Filtro.IdRestricao.Value)
                End If
                ' True keeps rows whose COD_EVENTO has no row in EVENTOS and whose ACAO is 0 or
                ' whose ERROS is at least 999. False puts NOT in front and keeps the rest. The
                ' condition adds no parameters.
                If Filtro.PodeArquivar.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    If Not Filtro.PodeArquivar Then
                        sb.Append(" NOT ")
                    End If

                    ' AppendFormat puts the literal 0 into ACAO = {0}. The subquery's SELECT is
                    ' added after the TOP replacement in CarregaArray, so it keeps no row limit.
                    sb.AppendFormat("	( NOT EXISTS ( SELECT 1 FROM EVENTOS X WHERE X.COD_EVENTO = P.COD_EVENTO) AND ( P.ACAO = {0} OR P.ERROS >= 999 )) ", 0)

                End If

                If Filtro.Sincronizar.HasValue Then
                    If (Not bWhere) Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Keeps rows with ERROS = 0, plus rows with errors whose HORARIO_SINCRONISMO
                    ' is earlier than the given time. Under SQL comparison rules, a row with a
                    ' NULL ERROS, or with errors and a NULL HORARIO_SINCRONISMO, matches neither
                    ' branch.
                    sb.Append("	(( P.HORARIO_SINCRONISMO < @Sincronizar AND P.ERROS > 0 ) OR P.ERROS = 0) ")

                    oCmd.Parameters.AddWithValue("@Sincronizar", Filtro.Sincronizar.Value)
                End If


            End If
        End Sub

        ''' <summary>
        ''' Returns the shared SELECT and FROM with no WHERE. The table is aliased P, and the filter
        ''' conditions in MontaFiltros depend on that alias. CarregaDR reads these columns by name,
        ''' so any column added here must also be mapped there.
        ''' </summary>
        Protected Shared Function SqlSelect() As String

            Dim sb = New StringBuilder()

            sb.Append("SELECT ")
            sb.Append("	P.COD_TORVILIA_RESTRICAO ")
            sb.Append("	,P.ACAO ")
            sb.Append("	,P.COD_EQUIPE ")
            sb.Append("	,P.COD_EVENTO ")
            sb.Append("	,P.COD_EVENTO_REMOCAO ")
            sb.Append("	,P.ERROS ")
            sb.Append("	,P.ID_RESTRICAO ")
            sb.Append("	,P.HORARIO_REGISTRO ")
            sb.Append("	,P.HORARIO_SINCRONISMO ")
            sb.Append("	,P.MENSAGEM ")
            ' The trailing space lets callers append WHERE directly. CarregaArray's TOP
            ' replacement depends on this text holding exactly one "SELECT".
            sb.Append("FROM	TORVILIA_RESTRICOES P ")

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Copies every column of the reader's current row into obj's backing fields. A DBNull
        ''' column sets the field to Nothing, so a reused object keeps no stale value from an
        ''' earlier row.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaRestricao)

            If (oDR("ACAO") IsNot DBNull.Value) Then
                ' DirectCast to Integer? unboxes only a boxed Integer. A column returned as any
                ' other numeric type would throw InvalidCastException here.
                obj._Acao = DirectCast(oDR("ACAO"), Integer?)
            Else
                obj._Acao = Nothing
            End If

            If (oDR("COD_TORVILIA_RESTRICAO") IsNot DBNull.Value) Then
                obj._CodTorviliaRestricao = DirectCast(oDR("COD_TORVILIA_RESTRICAO"), Integer?)
            Else
                obj._CodTorviliaRestricao = Nothing
            End If

            If (oDR("COD_EQUIPE") IsNot DBNull.Value) Then
                obj._CodEquipe = DirectCast(oDR("COD_EQUIPE"), Integer?)
            Else
                obj._CodEquipe = Nothing
            End If

            If (oDR("COD_EVENTO") IsNot DBNull.Value) Then
                obj._CodEvento = DirectCast(oDR("COD_EVENTO"), Integer?)
            Else
                obj._CodEvento = Nothing
            End If

            If (oDR("COD_EVENTO_REMOCAO") IsNot DBNull.Value) Then
                obj._CodEventoRemocao = DirectCast(oDR("COD_EVENTO_REMOCAO"), Integer?)
            Else
                obj._CodEventoRemocao = Nothing
            End If

            If (oDR("ERROS") IsNot DBNull.Value) Then
                obj._Erros = DirectCast(oDR("ERROS"), Integer?)
            Else
                obj._Erros = Nothing
            End If

            If (oDR("ID_RESTRICAO") IsNot DBNull.Value) Then
                ' ID_RESTRICAO must come back as a Guid, matching the UniqueIdentifier type used
                ' when it is written as NULL.
                obj._IdRestricao = DirectCast(oDR("ID_RESTRICAO"), Guid?)
            Else
                obj._IdRestricao = Nothing
            End If

            If (oDR("HORARIO_REGISTRO") IsNot DBNull.Value) Then
                obj._HorarioRegistro = DirectCast(oDR("HORARIO_REGISTRO"), DateTime?)
            Else
                obj._HorarioRegistro = Nothing
            End If

            If (oDR("HORARIO_SINCRONISMO") IsNot DBNull.Value) Then
                obj._HorarioSincronismo = DirectCast(oDR("HORARIO_SINCRONISMO"), DateTime?)
            Else
                obj._HorarioSincronismo = Nothing
            End If

            If (oDR("MENSAGEM") IsNot DBNull.Value) Then
                ' MENSAGEM is kept as text. When it is written, empty or whitespace-only text is
                ' stored as NULL, so it comes back here as Nothing.
                obj._Mensagem = CStr(oDR("MENSAGEM"))
            Else
                obj._Mensagem = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Inserts or updates obj as one statement inside a transaction. On success after a plain
        ''' insert, obj holds the key the database generated. On any failure an ApplicationException
        ''' is thrown. With an external transaction, the caller has to roll back.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOTorviliaRestricao, Optional ByVal Trans As Object = Nothing)

            Dim oCn As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oE As ApplicationException = Nothing
            ' bExternalTrans is True when the caller passed a transaction. In that case the caller
            ' owns commit, rollback and the connection, and this method only enlists its command.
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oCn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                End Try
            Else
                bExternalTrans = True
                oCn = DirectCast(Trans.Connection, SqlConnection)
            End If

            Dim bNewRecord As Boolean
            Try

                If Not bExternalTrans Then
                    ' The local transaction covers both the write and the identity read below. If
                    ' either fails, the catch blocks roll it back.
                    Trans = oCn.BeginTransaction()
                End If

                Using oCmd As New SqlCommand()

                    oCmd.Connection = oCn
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                    sb = New StringBuilder()
                    With oCmd

                        ' A missing key or SaveAs forces an INSERT, and anything else is an UPDATE
                        ' by key. SaveAs names COD_TORVILIA_RESTRICAO only when _CodTorviliaRestricao
                        ' has a value, because ParametrosSqlCommand adds @COD_TORVILIA_RESTRICAO only
                        ' when it does. With no value, SaveAs stays a plain insert.
                        If (Not obj._CodTorviliaRestricao.HasValue) OrElse (obj.SaveAs) Then
                            bNewRecord = True

                            sb.Append("INSERT INTO TORVILIA_RESTRICOES( ")
                            sb.Append("	ACAO ")
                            sb.Append("	,COD_EQUIPE ")
                            sb.Append("	,COD_EVENTO ")
                            sb.Append("	,COD_EVENTO_REMOCAO ")
                            sb.Append("	,ERROS ")
                            sb.Append("	,ID_RESTRICAO ")
                            sb.Append("	,HORARIO_REGISTRO ")
                            sb.Append("	,HORARIO_SINCRONISMO ")
                            sb.Append("	,MENSAGEM ")
                            If obj.SaveAs AndAlso obj._CodTorviliaRestricao.HasValue Then
                                sb.Append("	,COD_TORVILIA_RESTRICAO ")
                            End If
                            sb.Append(") VALUES ( ")
                            sb.Append("	@ACAO ")
                            sb.Append("	,@COD_EQUIPE ")
                            sb.Append("	,@COD_EVENTO ")
                            sb.Append("	,@COD_EVENTO_REMOCAO ")
                            sb.Append("	,@ERROS ")
                            sb.Append("	,@ID_RESTRICAO ")
                            sb.Append("	,@HORARIO_REGISTRO ")
                            sb.Append("	,@HORARIO_SINCRONISMO ")
                            sb.Append("	,@MENSAGEM ")
                            If obj.SaveAs AndAlso obj._CodTorviliaRestricao.HasValue Then
                                sb.Append("	,@COD_TORVILIA_RESTRICAO ")
                            End If
                            sb.Append(") ")
                        Else
                            sb.Append("UPDATE TORVILIA_RESTRICOES SET ")
                            sb.Append("	ACAO = @ACAO ")
                            sb.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                            sb.Append("	,COD_EVENTO = @COD_EVENTO ")
                            sb.Append("	,COD_EVENTO_REMOCAO = @COD_EVENTO_REMOCAO ")
                            sb.Append("	,ERROS = @ERROS ")
                            sb.Append("	,ID_RESTRICAO = @ID_RESTRICAO ")
                            sb.Append("	,HORARIO_REGISTRO = @HORARIO_REGISTRO ")
                            sb.Append("	,HORARIO_SINCRONISMO = @HORARIO_SINCRONISMO ")
                            sb.Append("	,MENSAGEM = @MENSAGEM ")
                            sb.Append("WHERE	COD_TORVILIA_RESTRICAO = @COD_TORVILIA_RESTRICAO ")
                        End If

                        ' The parameters are added before CommandText is set. Order does not
                        ' matter to SqlCommand, but every @name in the text must have a parameter
                        ' by the time the command runs.
                        ParametrosSqlCommand(oCmd, obj)

                        .CommandText = sb.ToString()

                        ' Zero affected rows means the statement changed nothing, for example an
                        ' UPDATE whose key no longer matches a row. The local transaction is
                        ' rolled back here. An external one is left for the caller.
                        If .ExecuteNonQuery() = 0 Then
                            oE = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_RESTRICOESSingular")))
                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If

                            ' Exit Try skips the commit but still runs Finally, which clears a new
                            ' key and releases the connection. oE is then thrown after the Try
                            ' block.
                            Exit Try
                        End If

                        ' Only a plain insert needs the generated key read back. With SaveAs and a
                        ' key the key was written explicitly from the object.
                        If (bNewRecord And Not (obj.SaveAs AndAlso obj._CodTorviliaRestricao.HasValue)) Then
                            ' The parameters are cleared because the identity query takes none.
                            ' @@IDENTITY is read on the same connection and transaction right
                            ' after the INSERT, and CInt turns the returned numeric into the
                            ' object's key.
                            oCmd.Parameters.Clear()
                            oCmd.CommandText = "SELECT @@IDENTITY"
                            obj._CodTorviliaRestricao = CInt(oCmd.ExecuteScalar())
                        End If
                    End With

                End Using

                ' Only a transaction begun here is committed. With an external one, nothing is
                ' final until the caller commits.
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If

            Catch sqlEx As SqlException
                ' Either duplicate-key error number becomes the "already registered" message. Any
                ' other SQL error becomes the generic save message. Both keep the SqlException as
                ' the inner exception.
                If (sqlEx.Number = SQL_CHAVE_DUPLICADA Or sqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                    oE = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_RESTRICOESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaServicoTipoSocorrosColCOD_DECISAO"))), sqlEx)
                Else
                    oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), sqlEx)
                End If
                ' A SqlTransaction whose Connection is Nothing is already finished, and calling
                ' Rollback on it would throw. So only a live local transaction is rolled back, and
                ' it is always disposed.
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oE
            Catch ex As Exception
                oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oE
            Finally
                ' After a failed plain insert, the key is cleared so obj still counts as new and a
                ' retry will insert it again. With SaveAs, the key the caller supplied is kept.
                If bNewRecord AndAlso Not obj.SaveAs AndAlso oE IsNot Nothing Then obj._CodTorviliaRestricao = Nothing
                If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
            End Try

            ' The catch blocks throw on their own, so oE is still set here only on the zero-rows
            ' path that left through Exit Try.
            If oE IsNot Nothing Then
                Throw oE
            End If

        End Sub

        ''' <summary>
        ''' Deletes the row whose key is obj's COD_TORVILIA_RESTRICAO, inside a local transaction
        ''' unless one is passed. Errors are kept in oE and thrown only after the connection is
        ''' released.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOTorviliaRestricao, Optional ByVal Trans As Object = Nothing)

            Dim oCn As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim oE As ApplicationException = Nothing
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oCn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                End Try
            Else
                bExternalTrans = True
                oCn = DirectCast(Trans.Connection, SqlConnection)
            End If

            Try

                If Not bExternalTrans Then
                    Trans = oCn.BeginTransaction()
                End If

                Using oCmd As New SqlCommand()

                    oCmd.Connection = oCn
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                    With oCmd
                        sb = New StringBuilder()
                        sb.Append("DELETE FROM TORVILIA_RESTRICOES ")
                        sb.Append("WHERE	COD_TORVILIA_RESTRICAO = @COD_TORVILIA_RESTRICAO ")
                        ' A null key makes .Value throw InvalidOperationException. That is caught
                        ' by the general handler and reported with the removal message.
                        .Parameters.AddWithValue("@COD_TORVILIA_RESTRICAO", obj._CodTorviliaRestricao.Value)
                        .CommandText = sb.ToString()
                        ' The affected-row count is not checked, so a key that matches no row
                        ' deletes nothing and raises no error.
                        .ExecuteNonQuery()
                    End With

                End Using

                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If

            Catch sqlEx As SqlException
                ' SQL_POSSUI_DEPENDENCIAS picks the dependency message so callers can tell a row
                ' that other data refers to apart from other removal errors.
                If sqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
                    oE = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), sqlEx)
                Else
                    oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), sqlEx)
                End If
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oE = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_RESTRICOESSingular")), ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            ' Unlike Salva, the catch blocks here do not throw, so the release has to come after
            ' the Try block to run on both success and failure.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oCn)
            End If

            If oE IsNot Nothing Then
                Throw oE
            End If

        End Sub

        ''' <summary>
        ''' Adds one parameter for each column used by Salva's SQL. Values that are set go in
        ''' through AddWithValue. Unset values become typed parameters holding DBNull, because
        ''' AddWithValue with Nothing cannot infer a SQL type.
        ''' </summary>
        Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOTorviliaRestricao)

            With oCmd

                'Parâmetro COD_TORVILIA_RESTRICAO
                If obj._CodTorviliaRestricao.HasValue Then
                    ' The key parameter is added only when the key has a value. An UPDATE always
                    ' has one, and an INSERT names the column only under SaveAs with a key. A
                    ' plain insert leaves it unused.
                    .Parameters.AddWithValue("@COD_TORVILIA_RESTRICAO", obj._CodTorviliaRestricao.Value)
                End If

                'Parâmetro ACAO
                If obj._Acao.HasValue Then
                    .Parameters.AddWithValue("@ACAO", obj._Acao)
                Else
                    ' Declaring SqlDbType.Int with DBNull writes NULL into the column instead of
                    ' leaving the parameter untyped.
                    .Parameters.Add("@ACAO", SqlDbType.Int)
                    .Parameters("@ACAO").Value = DBNull.Value
                End If

                'Parâmetro COD_EQUIPE
                If obj._CodEquipe.HasValue Then
                    .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe)
                Else
                    .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                    .Parameters("@COD_EQUIPE").Value = DBNull.Value
                End If

                'Parâmetro COD_EVENTO
                If obj._CodEvento.HasValue Then
                    .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento)
                Else
                    .Parameters.Add("@COD_EVENTO", SqlDbType.Int)
                    .Parameters("@COD_EVENTO").Value = DBNull.Value
                End If

                'Parâmetro COD_EVENTO_REMOCAO
                If obj._CodEventoRemocao.HasValue Then
                    .Parameters.AddWithValue("@COD_EVENTO_REMOCAO", obj._CodEventoRemocao)
                Else
                    .Parameters.Add("@COD_EVENTO_REMOCAO", SqlDbType.Int)
                    .Parameters("@COD_EVENTO_REMOCAO").Value = DBNull.Value
                End If

                'Parâmetro ERROS
                If obj._Erros.HasValue Then
                    .Parameters.AddWithValue("@ERROS", obj._Erros)
                Else
                    .Parameters.Add("@ERROS", SqlDbType.Int)
                    .Parameters("@ERROS").Value = DBNull.Value
                End If

                'Parâmetro ID_RESTRICAO
                If obj._IdRestricao.HasValue Then
                    .Parameters.AddWithValue("@ID_RESTRICAO", obj._IdRestricao)
                Else
                    .Parameters.Add("@ID_RESTRICAO", SqlDbType.UniqueIdentifier)
                    .Parameters("@ID_RESTRICAO").Value = DBNull.Value
                End If

                'Parâmetro HORARIO_REGISTRO
                If obj._HorarioRegistro.HasValue Then
                    .Parameters.AddWithValue("@HORARIO_REGISTRO", obj._HorarioRegistro)
                Else
                    .Parameters.Add("@HORARIO_REGISTRO", SqlDbType.DateTime)
                    .Parameters("@HORARIO_REGISTRO").Value = DBNull.Value
                End If

                'Parâmetro HORARIO_SINCRONISMO
                If obj._HorarioSincronismo.HasValue Then
                    .Parameters.AddWithValue("@HORARIO_SINCRONISMO", obj._HorarioSincronismo)
                Else
                    .Parameters.Add("@HORARIO_SINCRONISMO", SqlDbType.DateTime)
                    .Parameters("@HORARIO_SINCRONISMO").Value = DBNull.Value
                End If

                'Parâmetro MENSAGEM
                If (Not String.IsNullOrWhiteSpace(obj._Mensagem)) Then
                    ' Text that is empty or only whitespace counts as missing. For example, "   "
                    ' is stored as NULL, not as spaces.
                    .Parameters.AddWithValue("@MENSAGEM", obj._Mensagem)
                Else
                    .Parameters.Add("@MENSAGEM", SqlDbType.VarChar)
                    .Parameters("@MENSAGEM").Value = DBNull.Value
                End If

            End With
        End Sub


    End Class

End Namespace
