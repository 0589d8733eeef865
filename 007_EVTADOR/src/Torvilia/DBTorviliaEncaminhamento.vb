' Reads and writes rows of the TORVILIA_ENCAMINHAMENTOS table for BOTorviliaEncaminhamento
' objects. Every query starts from the column list in SqlSelect. Carrega and CarregaAK1 add a
' single-column WHERE, and CarregaArray adds the conditions built by MontaFiltros. Each row read
' goes through CarregaDR into an object's fields, while Salva inserts or updates from those same
' fields through ParametrosSqlCommand, and Remove deletes by key. Without a transaction, each
' public method opens its own connection through DBControl and releases it before returning. Given
' a transaction, it runs on that transaction's connection and leaves it open for the caller, and
' failures surface as ApplicationException with a message from ML wrapping the original error.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Imports EVTADOR.Torvilia

Namespace Torvilia

    ''' <summary>
    ''' All members are Shared and each call builds its own SqlCommand, so the only state carried
    ''' between steps is the object being loaded or saved and the optional transaction.
    ''' </summary>
    Public Class DBTorviliaEncaminhamento

        ''' <summary>
        ''' Fills obj from the row whose key equals CodTorviliaEncaminhamento and returns True, or
        ''' returns False and leaves obj unchanged when no row matches. obj must already exist,
        ''' because its CurrentDB picks the database when no transaction is passed. Trans is
        ''' late-bound: it must expose Connection and be assignable as the command's SqlTransaction.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOTorviliaEncaminhamento, _
                                       ByVal CodTorviliaEncaminhamento As Int32, _
                                       Optional ByVal Trans As Object = Nothing) As Boolean


            Dim cn As SqlClient.SqlConnection = Nothing

            Dim sql As StringBuilder
            Dim e As ApplicationException = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim flgAchou As Boolean = False

            ' Without a transaction a connection is opened here and released below. With one, its
            ' connection is borrowed and must not be released, which is why the release at the end
            ' repeats this same test.
            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    ' A connection failure is raised at once, since nothing has been opened yet
                    ' that would need releasing.
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                End Try
            Else
                cn = Trans.Connection
            End If

            Try

                sql = New StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  COD_TORVILIA_ENCAMINHAMENTO = @COD_TORVILIA_ENCAMINHAMENTO ")

                Using cmn As New SqlCommand(sql.ToString, cn)
                    cmn.Parameters.AddWithValue("@COD_TORVILIA_ENCAMINHAMENTO", CodTorviliaEncaminhamento)

                    If Not Trans Is Nothing Then cmn.Transaction = Trans
                    dr = cmn.ExecuteReader
                    ' Only the first row is read; any further rows with the same key are ignored.
                    If dr.Read Then
                        flgAchou = True
                        CarregaDR(dr, obj)
                    End If
                    dr.Close()
                End Using

            Catch ex As Exception
                ' The error is kept in e instead of being thrown here, so the connection release
                ' below still runs before the caller sees it.
                DBControl.FechaDataReader(dr)
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            ' Thrown only after the connection has been released, so a failed load does not leave
            ' a connection held.
            If Not e Is Nothing Then
                Throw e
            End If
            
            Return flgAchou

        End Function
        ''' <summary>
        ''' Same flow as Carrega but matches on COD_PACIENTE and fills obj from the first row found
        ''' for that patient. With no ORDER BY, which row comes first when a patient has several is
        ''' not defined. No return type is declared, so the Boolean found flag comes back typed as
        ''' Object.
        ''' </summary>
        Public Shared Function CarregaAK1(ByRef obj As BOTorviliaEncaminhamento, _
                                              ByVal CodPaciente As Int32, _
                                              Optional ByVal Trans As Object = Nothing)


            Dim cn As SqlClient.SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim e As ApplicationException = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim flgAchou As Boolean = False
            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                End Try
            Else
                cn = Trans.Connection
            End If

            Try

                Using cmn As New SqlCommand
                    sql = New StringBuilder
                    sql.Append(SqlSelect)
                    sql.Append("WHERE  COD_PACIENTE = @CodPaciente ")
                    cmn.Parameters.AddWithValue("@CodPaciente", CodPaciente)
                    cmn.CommandText = sql.ToString
                    cmn.Connection = cn
                    If Not Trans Is Nothing Then cmn.Transaction = Trans
                    dr = cmn.ExecuteReader
                    If dr.Read Then
                        flgAchou = True
                        CarregaDR(dr, obj)
                    End If
                    dr.Close()
                    ' Cleared once closed, so the Catch below only receives a reader that may
                    ' still be open.
                    dr = Nothing
                End Using

            Catch ex As Exception
                DBControl.FechaDataReader(dr)
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            If Not e Is Nothing Then
                Throw e
            End If

            Return flgAchou

        End Function
        ''' <summary>
        ''' Returns every row that passes the filter, each as a new object, or an empty array when
        ''' none match. A Nothing filter adds no conditions and returns the whole table, up to
        ''' nMaxReg rows. UseDB picks the database only when no transaction is given; with Trans it
        ''' is ignored, because the transaction's connection is used.
        ''' </summary>
        Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaEncaminhamento, _
                                                      Optional ByVal nMaxReg As Integer = 0, _
                                                      Optional ByVal Trans As Object = Nothing, _
                                                      Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTorviliaEncaminhamento()

            Dim cn As SqlClient.SqlConnection = Nothing

            Dim sql As StringBuilder
            Dim e As ApplicationException = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing

            ' Tells MontaFiltros whether a WHERE has been written yet. SqlSelect ends at FROM, so
            ' this starts False: the first filter adds WHERE and each later one adds AND.
            Dim flgWHERE As Boolean = False

            Dim oArray As New ArrayList
            Dim obj As BOTorviliaEncaminhamento

            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(UseDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                End Try
            Else
                cn = Trans.Connection
            End If

            Try
                Using cmn As New SqlCommand
                    sql = New StringBuilder
                    sql.Append(SqlSelect)

                    ' This must run before MontaFiltros. Replace rewrites every "SELECT" in the
                    ' builder, so if it ran after the PodeArquivar filter, the NOT EXISTS subquery
                    ' would also get TOP. With nMaxReg = 50 the statement starts "SELECT TOP 50
                    ' P.COD_TORVILIA_ENCAMINHAMENTO". Zero or a negative value leaves the query
                    ' unlimited. There is no ORDER BY, so which rows TOP keeps is not defined.
                    If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                    DBTorviliaEncaminhamento.MontaFiltros(Filtro, sql, cmn, flgWHERE)

                    cmn.CommandText = sql.ToString
                    cmn.Connection = cn
                    If Not Trans Is Nothing Then cmn.Transaction = Trans
                    dr = cmn.ExecuteReader
                    ' A fresh object per row; CarregaDR sets every mapped field, so nothing
                    ' carries over from the previous row.
                    While dr.Read
                        obj = New BOTorviliaEncaminhamento
                        CarregaDR(dr, obj)
                        oArray.Add(obj)
                    End While
                    dr.Close()
                    dr = Nothing
                End Using
            Catch ex As Exception
                DBControl.FechaDataReader(dr)
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If

            If Not e Is Nothing Then
                Throw e
            End If

            ' ToArray with the element type builds a typed array, which the CType then returns as
            ' BOTorviliaEncaminhamento().
            Return CType(oArray.ToArray(GetType(BOTorviliaEncaminhamento)), BOTorviliaEncaminhamento())

        End Function

        ''' <summary>
        ''' Appends one condition per filter property that has a value, joined with AND, and adds a
        ''' parameter for each compared value instead of writing it into the SQL text. Unset
        ''' properties add nothing, and a Nothing filter leaves sb and oCmd unchanged. bWhere is
        ''' read and updated, so a caller whose SQL already holds a WHERE passes True and the first
        ''' condition starts with AND. The order of these blocks sets the order of the conditions in
        ''' the text.
        ''' </summary>
        Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaEncaminhamento, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

            If Filtro Is Nothing Then
                Return
            End If

            With Filtro
                If Filtro.Acao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ACAO = @Acao ")
                    oCmd.Parameters.AddWithValue("@Acao", Filtro.Acao.Value)
                End If
                If Filtro.CodTorviliaEncaminhamento.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The parameter name differs from the column name but is used consistently in
                    ' both places. Any new filter must use a parameter name not already added to
                    ' oCmd, because one command cannot hold two parameters with the same name.
                    sb.Append("	P.COD_TORVILIA_ENCAMINHAMENTO = @CodTorviliaServicoTipoSocorro ")
                    oCmd.Parameters.AddWithValue("@CodTorviliaServicoTipoSocorro", Filtro.CodTorviliaEncaminhamento.Value)
                End If
                If Filtro.CodDecisao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_DECISAO = @CodDecisao ")
                    oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
                End If
                If Filtro.CodPaciente.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_PACIENTE = @CodPaciente ")
                    oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
                End If
                ' ErrosI and ErrosF are both inclusive: ErrosI = 1 with ErrosF = 3 keeps rows with
                ' 1, 2 or 3 errors.
                If Filtro.ErrosI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ERROS >= @ErrosI ")
                    oCmd.Parameters.AddWithValue("@ErrosI", Filtro.ErrosI.Value)
                End If
                If Filtro.ErrosF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ERROS <= @ErrosF ")
                    oCmd.Parameters.AddWithValue("@ErrosF", Filtro.ErrosF.Value)
                End If
                If Filtro.HorarioRegistroI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_REGISTRO >= @HorarioRegistroI ")
                    oCmd.Parameters.AddWithValue("@HorarioRegistroI", Filtro.HorarioRegistroI.Value)
                End If
                If Filtro.HorarioRegistroF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_REGISTRO < @HorarioRegistroF ")
                    oCmd.Parameters.AddWithValue("@HorarioRegistroF", Filtro.HorarioRegistroF.Value)
                End If
                If Filtro.HorarioSincronismoI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_SINCRONISMO >= @HorarioSincronismoI ")
                    oCmd.Parameters.AddWithValue("@HorarioSincronismoI", Filtro.HorarioSincronismoI.Value)
                End If
                If Filtro.HorarioSincronismoF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.HORARIO_SINCRONISMO < @HorarioSincronismoF ")
                    oCmd.Parameters.AddWithValue("@HorarioSincronismoF", Filtro.HorarioSincronismoF.Value)
                End If
                If Filtro.IdEspecialidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_ESPECIALIDADE = @IdEspecialidade ")
                    oCmd.Parameters.AddWithValue("@IdEspecialidade", Filtro.IdEspecialidade.Value)
                End If
                If Filtro.IdHabilitacao.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_HABILITACAO = @IdHabilitacao ")
                    oCmd.Parameters.AddWithValue("@IdHabilitacao", Filtro.IdHabilitacao.Value)
                End If
                If Filtro.IdHabilitacaoGrupo.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_HABILITACAO_GRUPO = @IdHabilitacaoGrupo ")
                    oCmd.Parameters.AddWithValue("@IdHabilitacaoGrupo", Filtro.IdHabilitacaoGrupo.Value)
                End If


                If Filtro.IdEncaminhamento.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ID_ENCAMINHAMENTO = @IdEncaminhamento ")
                    oCmd.Parameters.AddWithValue("@IdEncaminhamento", Filtro.IdEncaminhamento.Value)
                End If

                ' True keeps rows where no PACIENTES row has this COD_PACIENTE and either ACAO is
                ' 0 or ERROS is at least 999. False prefixes NOT and keeps the others. Take a row
                ' with no matching patient whose ACAO and ERROS are both NULL: the grouped test is
                ' unknown, so both True and False leave that row out.
                If Filtro.PodeArquivar.HasValue Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    If Not Filtro.PodeArquivar Then
                        sb.Append(" NOT ")
                    End If
                    ' The 0 is formatted into the text rather than passed as a parameter, so this
                    ' condition adds nothing to oCmd.
                    sb.AppendFormat("	( NOT EXISTS ( SELECT 1 FROM PACIENTES X WHERE X.COD_PACIENTE = P.COD_PACIENTE) AND ( P.ACAO = {0} OR P.ERROS >= 999 )) ", 0)
                End If

                ' Selects rows due for synchronizing: any row with zero errors, and a row with
                ' errors only if its last synchronization is earlier than Sincronizar. With
                ' Sincronizar ten minutes before now, a row with ERROS 2 last synced 30 minutes
                ' ago is kept, and one synced 5 minutes ago is not. A row with NULL ERROS, or one
                ' with errors and a NULL HORARIO_SINCRONISMO, is not selected.
                If .Sincronizar.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	(( P.HORARIO_SINCRONISMO < @Sincronizar AND P.ERROS > 0 ) OR P.ERROS = 0) ")
                    oCmd.Parameters.AddWithValue("@Sincronizar", .Sincronizar.Value)
                End If

            End With

        End Sub

        ''' <summary>
        ''' Shared column list for all three loaders. It ends after FROM with a trailing space, so a
        ''' WHERE can be appended directly, and P is the alias that the conditions in MontaFiltros
        ''' refer to. Every column CarregaDR reads by name has to be listed here.
        ''' </summary>
        Protected Overloads Shared Function SqlSelect() As String

            Dim sql As New StringBuilder

            ' CarregaArray rewrites this keyword into SELECT TOP n with a case-sensitive Replace,
            ' so it must stay spelled in capitals.
            sql.Append("SELECT ")
            sql.Append("	P.COD_TORVILIA_ENCAMINHAMENTO ")
            sql.Append("	,P.ACAO ")
            sql.Append("	,P.COD_DECISAO ")
            sql.Append("	,P.COD_HOSPITAL ")
            sql.Append("	,P.COD_PACIENTE ")
            sql.Append("	,P.CNES ")
            sql.Append("	,P.ERROS ")
            sql.Append("	,P.ID_ESPECIALIDADE ")
            sql.Append("	,P.ID_HABILITACAO ")
            sql.Append("	,P.ID_HABILITACAO_GRUPO ")
            sql.Append("	,P.ID_ENCAMINHAMENTO ")
            sql.Append("	,P.HORARIO_REGISTRO ")
            sql.Append("	,P.HORARIO_SINCRONISMO ")
            sql.Append("	,P.MENSAGEM ")
            sql.Append("FROM	TORVILIA_ENCAMINHAMENTOS P ")

            Return sql.ToString

        End Function

        ''' <summary>
        ''' Copies the current reader row into obj's fields by column name, so column order in
        ''' SqlSelect does not matter, but a column left out of the query makes the indexer throw.
        ''' DBNull becomes Nothing, and each CType expects a value that converts to the field's
        ''' type: Int32?, Guid?, DateTime? or String. A throw here reaches the caller's Catch and
        ''' becomes a load error.
        ''' </summary>
        Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTorviliaEncaminhamento)
            If oDR("ACAO") IsNot DBNull.Value Then obj._Acao = CType(oDR("ACAO"), Int32?) Else obj._Acao = Nothing
            If oDR("COD_TORVILIA_ENCAMINHAMENTO") IsNot DBNull.Value Then obj._CodTorviliaEncaminhamento = CType(oDR("COD_TORVILIA_ENCAMINHAMENTO"), Int32?) Else obj._CodTorviliaEncaminhamento = Nothing
            If oDR("COD_DECISAO") IsNot DBNull.Value Then obj._CodDecisao = CType(oDR("COD_DECISAO"), Int32?) Else obj._CodDecisao = Nothing
            If oDR("COD_PACIENTE") IsNot DBNull.Value Then obj._CodPaciente = CType(oDR("COD_PACIENTE"), Int32?) Else obj._CodPaciente = Nothing
            If oDR("COD_HOSPITAL") IsNot DBNull.Value Then obj._CodHospital = CType(oDR("COD_HOSPITAL"), Int32?) Else obj._CodHospital = Nothing
            If oDR("CNES") IsNot DBNull.Value Then obj._Cnes = CType(oDR("CNES"), String) Else obj._Cnes = Nothing
            If oDR("ERROS") IsNot DBNull.Value Then obj._Erros = CType(oDR("ERROS"), Int32?) Else obj._Erros = Nothing
            If oDR("ID_ESPECIALIDADE") IsNot DBNull.Value Then obj._IdEspecialidade = CType(oDR("ID_ESPECIALIDADE"), System.Guid?) Else obj._IdEspecialidade = Nothing
            If oDR("ID_HABILITACAO") IsNot DBNull.Value Then obj._IdHabilitacao = CType(oDR("ID_HABILITACAO"), System.Guid?) Else obj._IdHabilitacao = Nothing
            If oDR("ID_HABILITACAO_GRUPO") IsNot DBNull.Value Then obj._IdHabilitacaoGrupo = CType(oDR("ID_HABILITACAO_GRUPO"), System.Guid?) Else obj._IdHabilitacaoGrupo = Nothing
            If oDR("ID_ENCAMINHAMENTO") IsNot DBNull.Value Then obj._IdEncaminhamento = CType(oDR("ID_ENCAMINHAMENTO"), System.Guid?) Else obj._IdEncaminhamento = Nothing
            If oDR("HORARIO_REGISTRO") IsNot DBNull.Value Then obj._HorarioRegistro = CType(oDR("HORARIO_REGISTRO"), System.DateTime?) Else obj._HorarioRegistro = Nothing
            If oDR("HORARIO_SINCRONISMO") IsNot DBNull.Value Then obj._HorarioSincronismo = CType(oDR("HORARIO_SINCRONISMO"), System.DateTime?) Else obj._HorarioSincronismo = Nothing
            If oDR("MENSAGEM") IsNot DBNull.Value Then obj._Mensagem = CType(oDR("MENSAGEM"), String) Else obj._Mensagem = Nothing
        End Sub

        ''' <summary>
        ''' Inserts obj when it has no key or SaveAs is set, otherwise updates the row with its key,
        ''' and on success leaves obj holding that row's key. Without Trans it runs in its own
        ''' transaction, committed on success and rolled back on failure. With Trans it only runs
        ''' commands and leaves commit or rollback to the caller. Any failure is rethrown as
        ''' ApplicationException after the connection has been released.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOTorviliaEncaminhamento, Optional ByVal Trans As Object = Nothing)
            ' True when the caller owns the transaction; in that case this method does not commit,
            ' roll back or release the connection.
            Dim flgExecutaCMD As Boolean
            Dim cn As System.Data.SqlClient.SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim e As ApplicationException = Nothing
            Dim flgNovo As Boolean 

            If Trans Is Nothing Then
                flgExecutaCMD = False
                Try
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                End Try
            Else
                flgExecutaCMD = True
                cn = Trans.Connection
            End If

            Try
                ' Trans is a ByVal parameter, so the transaction begun here and the Nothing
                ' assignments below change only the local variable, never the caller's.
                If Not flgExecutaCMD Then Trans = cn.BeginTransaction

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = cn
                    cmd.Transaction = Trans
                    sql = New StringBuilder
                    With cmd
                        ' A record without a key, or any record flagged SaveAs, is inserted.
                        ' SaveAs inserts the key already held by the object when
                        ' _CodTorviliaEncaminhamento has a value. With no value, SaveAs stays a
                        ' plain insert and reads its new key back.
                        If (Not obj._CodTorviliaEncaminhamento.HasValue) Or obj.SaveAs Then
                            flgNovo = True
                            sql.Append("INSERT INTO TORVILIA_ENCAMINHAMENTOS( ")
                            sql.Append("	ACAO ")
                            sql.Append("	,COD_DECISAO ")
                            sql.Append("	,COD_HOSPITAL ")
                            sql.Append("	,COD_PACIENTE ")
                            sql.Append("	,CNES ")
                            sql.Append("	,ERROS ")
                            sql.Append("	,ID_ESPECIALIDADE ")
                            sql.Append("	,ID_HABILITACAO ")
                            sql.Append("	,ID_HABILITACAO_GRUPO ")
                            sql.Append("	,ID_ENCAMINHAMENTO ")
                            sql.Append("	,HORARIO_REGISTRO ")
                            sql.Append("	,HORARIO_SINCRONISMO ")
                            sql.Append("	,MENSAGEM ")
                            If obj.SaveAs AndAlso obj._CodTorviliaEncaminhamento.HasValue Then
                                sql.Append("	,COD_TORVILIA_ENCAMINHAMENTO ")
                            End If
                            sql.Append(") VALUES ( ")
                            sql.Append("	@ACAO ")
                            sql.Append("	,@COD_DECISAO ")
                            sql.Append("	,@COD_HOSPITAL ")
                            sql.Append("	,@COD_PACIENTE ")
                            sql.Append("	,@CNES ")
                            sql.Append("	,@ERROS ")
                            sql.Append("	,@ID_ESPECIALIDADE ")
                            sql.Append("	,@ID_HABILITACAO ")
                            sql.Append("	,@ID_HABILITACAO_GRUPO ")
                            sql.Append("	,@ID_ENCAMINHAMENTO ")
                            sql.Append("	,@HORARIO_REGISTRO ")
                            sql.Append("	,@HORARIO_SINCRONISMO ")
                            sql.Append("	,@MENSAGEM ")
                            If obj.SaveAs AndAlso obj._CodTorviliaEncaminhamento.HasValue Then
                                sql.Append("	,@COD_TORVILIA_ENCAMINHAMENTO ")
                            End If
                            sql.Append(") ")
                        Else
                            sql.Append("UPDATE TORVILIA_ENCAMINHAMENTOS SET ")
                            sql.Append("	ACAO = @ACAO ")
                            sql.Append("	,COD_DECISAO = @COD_DECISAO ")
                            sql.Append("	,COD_HOSPITAL = @COD_HOSPITAL ")
                            sql.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                            sql.Append("	,CNES = @CNES ")
                            sql.Append("	,ERROS = @ERROS ")
                            sql.Append("	,ID_ESPECIALIDADE = @ID_ESPECIALIDADE ")
                            sql.Append("	,ID_HABILITACAO = @ID_HABILITACAO ")
                            sql.Append("	,ID_HABILITACAO_GRUPO = @ID_HABILITACAO_GRUPO ")
                            sql.Append("	,ID_ENCAMINHAMENTO = @ID_ENCAMINHAMENTO ")
                            sql.Append("	,HORARIO_REGISTRO = @HORARIO_REGISTRO ")
                            sql.Append("	,HORARIO_SINCRONISMO = @HORARIO_SINCRONISMO ")
                            sql.Append("	,MENSAGEM = @MENSAGEM ")
                            sql.Append("WHERE	COD_TORVILIA_ENCAMINHAMENTO = @COD_TORVILIA_ENCAMINHAMENTO ")
                        End If
                        ' One set of parameters serves both statements. The key parameter is added
                        ' only when the key has a value, which both the UPDATE branch and the
                        ' SaveAs-with-key insert ensure.
                        ParametrosSqlCommand(cmd, obj)

                        cmd.CommandText = sql.ToString

                        ' Zero rows affected means the UPDATE matched no row, for example because
                        ' the key is no longer in the table. The method's own transaction is
                        ' rolled back, and Exit Try skips the commit. e is then thrown at the end,
                        ' after the Finally block has released the connection. When the caller
                        ' owns the transaction, nothing is rolled back here.
                        If cmd.ExecuteNonQuery = 0 Then
                            e = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")))
                            If Not flgExecutaCMD Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If
                        If (flgNovo) And Not (obj.SaveAs AndAlso obj._CodTorviliaEncaminhamento.HasValue) Then
                            'Pegando o Novo ID
                            .Parameters.Clear()
                            ' This runs on the same connection and transaction right after the
                            ' INSERT. @@IDENTITY is the last identity value generated on this
                            ' connection in any scope, so it is read before anything else runs on
                            ' the connection. It is skipped for a SaveAs with a key, because the key
                            ' was supplied.
                            .CommandText = "SELECT @@IDENTITY"
                            ' CInt throws if the scalar is DBNull; that lands in the general
                            ' Catch, so the save is reported as failed and its own transaction is
                            ' rolled back.
                            obj._CodTorviliaEncaminhamento = CInt(.ExecuteScalar)
                        End If

                    End With
                End Using
                ' The commit comes after the identity read, so the key stored in obj belongs to a
                ' committed row. Setting Trans to Nothing lets the Catch checks see that nothing
                ' is left to roll back.
                If Not flgExecutaCMD Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch sqlex As SqlClient.SqlException
                ' Duplicate-key errors get a message saying the record already exists, and any
                ' other SQL error gets the generic save message. The Throw below still passes
                ' through Finally.
                If (sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                    e = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaServicoTipoSocorrosColCOD_DECISAO"))), sqlex)
                Else
                    e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), sqlex)
                End If
                If Not flgExecutaCMD AndAlso Trans IsNot Nothing Then
                    ' A finished SqlTransaction reports Connection as Nothing and would throw on
                    ' Rollback, so this check keeps the original error from being replaced by that
                    ' one.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw e
            Catch ex As Exception
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                If Not flgExecutaCMD AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw e
            Finally
                ' On a failed insert the key read from @@IDENTITY, if any, is cleared again so obj
                ' still counts as new. A retry then inserts instead of updating a row that was, or
                ' may yet be, rolled back. SaveAs keeps whatever key it had.
                If flgNovo AndAlso Not obj.SaveAs AndAlso e IsNot Nothing Then obj._CodTorviliaEncaminhamento = Nothing
                If Not flgExecutaCMD Then
                    DBControl.ReleaseDBConnection(cn)
                End If
            End Try

            ' Reached with e set only from the zero-rows path, because both Catch blocks throw
            ' directly.
            If Not e Is Nothing Then
                Throw e
            End If

        End Sub
        ''' <summary>
        ''' Deletes the row with obj's key, inside its own transaction when none is given. obj must
        ''' have a key: reading .Value without one throws inside the Try and comes out as the
        ''' general removal error. A key that matches no row deletes nothing and raises no error.
        ''' Unlike in Salva, both Catch blocks only record e, so the connection is released before
        ''' the single throw at the end.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOTorviliaEncaminhamento, Optional ByVal Trans As Object = Nothing)
            Dim flgExecutaCMD As Boolean
            Dim cn As System.Data.SqlClient.SqlConnection = Nothing
            Dim sql As StringBuilder
            Dim e As ApplicationException = Nothing

            If Trans Is Nothing Then
                flgExecutaCMD = False
                Try
                    cn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                End Try
            Else
                flgExecutaCMD = True
                cn = Trans.Connection
            End If

            Try
                If Not flgExecutaCMD Then Trans = cn.BeginTransaction

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = cn
                    cmd.Transaction = Trans

                    With cmd
                        sql = New StringBuilder
                        sql.Append("DELETE FROM TORVILIA_ENCAMINHAMENTOS ")
                        sql.Append("WHERE	COD_TORVILIA_ENCAMINHAMENTO = @COD_TORVILIA_ENCAMINHAMENTO ")
                        .Parameters.AddWithValue("@COD_TORVILIA_ENCAMINHAMENTO", obj._CodTorviliaEncaminhamento.Value)
                        .CommandText = sql.ToString
                        .ExecuteNonQuery()

                    End With
                End Using

                If Not flgExecutaCMD Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If

            Catch sqlex As SqlClient.SqlException
                ' A delete blocked by dependent rows gets the dependency message, and any other
                ' SQL error gets the generic removal message.
                If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    e = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), sqlex)
                Else
                    e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), sqlex)
                End If
                If Not flgExecutaCMD AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")), ex)
                If Not flgExecutaCMD AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            If Not flgExecutaCMD Then
                DBControl.ReleaseDBConnection(cn)
            End If

            If Not e Is Nothing Then
                Throw e
            End If

        End Sub

        ''' <summary>
        ''' Adds one parameter per column from obj's fields. A field without a value is sent as
        ''' DBNull with an explicit SqlDbType, so the parameter still has a definite type. Strings
        ''' that are empty or only whitespace are stored as NULL and therefore read back as Nothing
        ''' through CarregaDR. oCmd is changed only through its Parameters collection.
        ''' </summary>
        Private Shared Overloads Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOTorviliaEncaminhamento)

            With oCmd

                ' Added only when the key has a value; the plain INSERT does not reference
                ' @COD_TORVILIA_ENCAMINHAMENTO, so it does not need it.
                If obj._CodTorviliaEncaminhamento.HasValue Then .Parameters.AddWithValue("@COD_TORVILIA_ENCAMINHAMENTO", obj._CodTorviliaEncaminhamento.Value)

                If obj._Acao.HasValue Then
                    .Parameters.AddWithValue("@ACAO", obj._Acao)
                Else
                    .Parameters.Add("@ACAO", SqlDbType.Int)
                    .Parameters("@ACAO").Value = DBNull.Value
                End If
                If obj._CodDecisao.HasValue Then
                    .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao)
                Else
                    .Parameters.Add("@COD_DECISAO", SqlDbType.Int)
                    .Parameters("@COD_DECISAO").Value = DBNull.Value
                End If
                If obj._CodHospital.HasValue Then
                    .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital)
                Else
                    .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                    .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                End If
                If obj._CodPaciente.HasValue Then
                    .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente)
                Else
                    .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                    .Parameters("@COD_PACIENTE").Value = DBNull.Value
                End If
                If Not String.IsNullOrWhiteSpace(obj._Cnes) Then
                    .Parameters.AddWithValue("@CNES", obj._Cnes)
                Else
                    .Parameters.Add("@CNES", SqlDbType.VarChar)
                    .Parameters("@CNES").Value = DBNull.Value
                End If
                If obj._Erros.HasValue Then
                    .Parameters.AddWithValue("@ERROS", obj._Erros)
                Else
                    .Parameters.Add("@ERROS", SqlDbType.Int)
                    .Parameters("@ERROS").Value = DBNull.Value
                End If
                If obj._IdEspecialidade.HasValue Then
                    .Parameters.AddWithValue("@ID_ESPECIALIDADE", obj._IdEspecialidade)
                Else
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
                If obj._IdEncaminhamento.HasValue Then
                    .Parameters.AddWithValue("@ID_ENCAMINHAMENTO", obj._IdEncaminhamento)
                Else
                    .Parameters.Add("@ID_ENCAMINHAMENTO", SqlDbType.UniqueIdentifier)
                    .Parameters("@ID_ENCAMINHAMENTO").Value = DBNull.Value
                End If
                If obj._HorarioRegistro.HasValue Then
                    .Parameters.AddWithValue("@HORARIO_REGISTRO", obj._HorarioRegistro)
                Else
                    .Parameters.Add("@HORARIO_REGISTRO", SqlDbType.DateTime)
                    .Parameters("@HORARIO_REGISTRO").Value = DBNull.Value
                End If
                If obj._HorarioSincronismo.HasValue Then
                    .Parameters.AddWithValue("@HORARIO_SINCRONISMO", obj._HorarioSincronismo)
                Else
                    .Parameters.Add("@HORARIO_SINCRONISMO", SqlDbType.DateTime)
                    .Parameters("@HORARIO_SINCRONISMO").Value = DBNull.Value
                End If
                If Not String.IsNullOrWhiteSpace(obj._Mensagem) Then
                    .Parameters.AddWithValue("@MENSAGEM", obj._Mensagem)
                Else
                    .Parameters.Add("@MENSAGEM", SqlDbType.VarChar)
                    .Parameters("@MENSAGEM").Value = DBNull.Value
                End If
            End With

        End Sub

    End Class

End Namespace
