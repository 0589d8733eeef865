' Reads and writes rows of the ESCALAS_LOG table as BOEscalaLog objects: one row by key, a
' filtered list, an insert or update, and a delete. Each public method either opens its own
' connection through DBControl or borrows the connection of a transaction the caller passes in,
' and releases only connections it opened itself. SqlSelect supplies the column list that Carrega
' and CarregaArray share, MontaFiltros appends WHERE conditions and their parameters, and
' CarregaDR copies the current reader row into the object's underscore fields. Salva and Remove
' start, commit and roll back their own transaction only when the caller gave none. Failures reach
' the caller wrapped in ApplicationException with the original exception as inner exception.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Conjunto de métodos estáticos de acesso ao banco de dados para a classe [_BOEscalaLog].
''' </summary>
''' <remarks>
''' Não posicione properties sobre os atributos desta classe.
''' </remarks>
Public Class DBEscalaLog
    Friend BOEscalaLog As Object

    ''' <summary>
    ''' Carrega um objeto BOEscalaLog, a partir de um registro da tabela ESCALAS_LOG.
    ''' </summary> 
    Public Shared Function Carrega(ByRef obj As BOEscalaLog, ByVal CodEscalasLog As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Returns True only when a row with the given key exists; if none does, obj is left as it
        ' was and the result is False.
        Dim cn As SqlConnection = Nothing        'Conexão com o Banco de Dados.
        Dim sb As StringBuilder                  'StringBuilder para contruir o comando SQL.
        Dim err As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing        'DataReader que irá armazenar os registros retornados do comando SQL no Banco de Dados.
        Dim bRet As Boolean = False

        ' Without a transaction the database is chosen from obj.CurrentDB, so obj must not be
        ' Nothing here.
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)               'Obtém uma conexão com o Banco de Dados.
            Catch ex As Exception
                ' A connection failure is thrown at once, since no reader or command exists yet to
                ' clean up.
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, and Option Strict Off lets .Connection be resolved at run
            ' time; the borrowed connection belongs to the caller and is not released at the end
            ' of this method.
            cn = Trans.Connection
        End If
        Try
            sb = New StringBuilder
            ' SqlSelect ends with a trailing space after the table name, so the WHERE text can be
            ' appended directly.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_ESCALAS_LOG = @COD_ESCALAS_LOG ")

            Using cmd As New SqlCommand(sb.ToString, cn)
                cmd.Parameters.AddWithValue("@COD_ESCALAS_LOG", CodEscalasLog)
                ' A command on a connection with a pending transaction must carry that
                ' transaction, otherwise ADO.NET refuses to execute it.
                If Not Trans Is Nothing _
                    Then cmd.Transaction = Trans
                'Parametriza o comando SQL.
                dr = cmd.ExecuteReader                                      'Executa o comando SQL e atribui o resultado no DataReader.
                ' Only the first row is read into obj; any further rows are ignored.
                If dr.Read Then
                    bRet = True
                    CarregaDR(dr, obj)                                      'Carrega o BO a partir do DataReader.
                End If
                ' The reader is closed before the connection is released or reused, since a
                ' connection serves one open reader at a time.
                dr.Close()
            End Using
        Catch ex As Exception
            ' The exception is stored instead of thrown so that the connection release below still
            ' runs; it is rethrown right after.
            DBControl.FechaDataReader(dr)                                   'Fecha o DataReader.
            err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)

        End Try
        ' Only a connection this method opened is released; a caller's transaction keeps its
        ' connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not err Is Nothing Then Throw err
        Return bRet
    End Function

    ''' <summary>
    ''' Carrega um array de objetos BOEscalaLog, a partior de campos da tabela ESCALAS_LOG.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaLog, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaLog()
        ' Returns every matching row as an array; with no matching rows the result is a
        ' zero-length array rather than Nothing.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim err As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alRet As New ArrayList
        Dim obj As BOEscalaLog

        If Trans Is Nothing Then
            Try
                ' Without a transaction the query always goes to eDatabases.Producao, since there
                ' is no object here whose CurrentDB could choose.
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("EscalaLog: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using cmd As New SqlCommand
                sb = New StringBuilder

                sb.Append(SqlSelect)

                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False because the base SELECT has no WHERE; MontaFiltros adds its
                ' parameters to this same command, so it must run before the command text is set
                ' and executed.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = cn
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If
                dr = cmd.ExecuteReader
                Do While dr.Read
                    ' The constructor arguments are placeholders; CarregaDR overwrites all nine
                    ' fields from the row.
                    obj = New BOEscalaLog(Nothing, "", Nothing, Nothing, Nothing, Nothing, Nothing)
                    CarregaDR(dr, obj)
                    alRet.Add(obj)
                Loop
                dr.Close()
                ' The reader variable is cleared once closed, so the catch block does not try to
                ' close it again.
                dr = Nothing
            End Using
        Catch ex As Exception
            ' On failure the error is kept and the connection released before rethrowing, as in
            ' Carrega.
            DBControl.FechaDataReader(dr)
            err = New ApplicationException("Erro durante a carga do array de EscalaLog. ", ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If Not err Is Nothing Then Throw err
        ' ToArray with the element type yields a BOEscalaLog array, which CType gives its static
        ' type.
        Return CType(alRet.ToArray(GetType(BOEscalaLog)), BOEscalaLog())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaLog, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' With no filter object the command keeps the bare SELECT and returns all rows, subject to
        ' TOP.
        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodEscala.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Each condition carries a leading tab and a trailing space, so consecutive fragments
            ' stay separated.
            sb.Append("	COD_ESCALA = @CodEscala ")
            oCmd.Parameters.AddWithValue("@CodEscala", Filtro.CodEscala.Value)

        End If

        If Filtro.CodEscalaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALA >= @CodEscalaI ")
            oCmd.Parameters.AddWithValue("@CodEscalaI", Filtro.CodEscalaI.Value)

        End If

        If Filtro.CodEscalaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALA <= @CodEscalaF ")
            oCmd.Parameters.AddWithValue("@CodEscalaF", Filtro.CodEscalaF.Value)

        End If

        If Filtro.CodEscalasGeracao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO = @CodEscalasGeracao ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracao", Filtro.CodEscalasGeracao.Value)

        End If

        If Filtro.CodEscalasGeracaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO >= @CodEscalasGeracaoI ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracaoI", Filtro.CodEscalasGeracaoI.Value)

        End If

        If Filtro.CodEscalasGeracaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_GERACAO <= @CodEscalasGeracaoF ")
            oCmd.Parameters.AddWithValue("@CodEscalasGeracaoF", Filtro.CodEscalasGeracaoF.Value)

        End If

        If Filtro.CodEscalasLog.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_LOG = @CodEscalasLog ")
            oCmd.Parameters.AddWithValue("@CodEscalasLog", Filtro.CodEscalasLog.Value)

        End If

        If Filtro.CodEscalasLogI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_LOG >= @CodEscalasLogI ")
            oCmd.Parameters.AddWithValue("@CodEscalasLogI", Filtro.CodEscalasLogI.Value)

        End If

        If Filtro.CodEscalasLogF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_ESCALAS_LOG <= @CodEscalasLogF ")
            oCmd.Parameters.AddWithValue("@CodEscalasLogF", Filtro.CodEscalasLogF.Value)

        End If

        If Filtro.CodObservacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_OBSERVACAO = @CodObservacao ")
            oCmd.Parameters.AddWithValue("@CodObservacao", Filtro.CodObservacao.Value)

        End If

        If Filtro.CodObservacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_OBSERVACAO >= @CodObservacaoI ")
            oCmd.Parameters.AddWithValue("@CodObservacaoI", Filtro.CodObservacaoI.Value)

        End If

        If Filtro.CodObservacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_OBSERVACAO <= @CodObservacaoF ")
            oCmd.Parameters.AddWithValue("@CodObservacaoF", Filtro.CodObservacaoF.Value)

        End If

        If Filtro.CodPessoaResponsavel.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOA_RESPONSAVEL = @CodPessoaResponsavel ")
            oCmd.Parameters.AddWithValue("@CodPessoaResponsavel", Filtro.CodPessoaResponsavel.Value)

        End If

        If Filtro.CodPessoaResponsavelI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOA_RESPONSAVEL >= @CodPessoaResponsavelI ")
            oCmd.Parameters.AddWithValue("@CodPessoaResponsavelI", Filtro.CodPessoaResponsavelI.Value)

        End If

        If Filtro.CodPessoaResponsavelF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOA_RESPONSAVEL <= @CodPessoaResponsavelF ")
            oCmd.Parameters.AddWithValue("@CodPessoaResponsavelF", Filtro.CodPessoaResponsavelF.Value)

        End If

        If Filtro.CodPessoainserida.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAINSERIDA = @CodPessoainserida ")
            oCmd.Parameters.AddWithValue("@CodPessoainserida", Filtro.CodPessoainserida.Value)

        End If

        If Filtro.CodPessoainseridaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAINSERIDA >= @CodPessoainseridaI ")
            oCmd.Parameters.AddWithValue("@CodPessoainseridaI", Filtro.CodPessoainseridaI.Value)

        End If

        If Filtro.CodPessoainseridaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAINSERIDA <= @CodPessoainseridaF ")
            oCmd.Parameters.AddWithValue("@CodPessoainseridaF", Filtro.CodPessoainseridaF.Value)

        End If

        If Filtro.CodPessoaremovida.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAREMOVIDA = @CodPessoaremovida ")
            oCmd.Parameters.AddWithValue("@CodPessoaremovida", Filtro.CodPessoaremovida.Value)

        End If

        If Filtro.CodPessoaremovidaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAREMOVIDA >= @CodPessoaremovidaI ")
            oCmd.Parameters.AddWithValue("@CodPessoaremovidaI", Filtro.CodPessoaremovidaI.Value)

        End If

        If Filtro.CodPessoaremovidaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	COD_PESSOAREMOVIDA <= @CodPessoaremovidaF ")
            oCmd.Parameters.AddWithValue("@CodPessoaremovidaF", Filtro.CodPessoaremovidaF.Value)

        End If

        If Filtro.HoraAlteracao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	HORA_ALTERACAO = @HoraAlteracao ")
            oCmd.Parameters.AddWithValue("@HoraAlteracao", Filtro.HoraAlteracao.Value)

        End If

        If Filtro.HoraAlteracaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	HORA_ALTERACAO >= @HoraAlteracaoI ")
            oCmd.Parameters.AddWithValue("@HoraAlteracaoI", Filtro.HoraAlteracaoI.Value)

        End If

        If Filtro.HoraAlteracaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	HORA_ALTERACAO <= @HoraAlteracaoF ")
            oCmd.Parameters.AddWithValue("@HoraAlteracaoF", Filtro.HoraAlteracaoF.Value)

        End If
        ' In Visual Basic a Nothing string compares equal to String.Empty, so both Nothing and ""
        ' skip this condition.
        If Filtro.Operacao <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE unchanged, so any wildcard must already be in it: "INS%"
            ' matches values starting with INS, and without wildcards the test behaves like
            ' equality.
            sb.Append("	OPERACAO LIKE @Operacao ")
            oCmd.Parameters.AddWithValue("@Operacao", Filtro.Operacao)
        End If
    End Sub

    ''' <summary>
    ''' Retorna a string que será utilizada na montagem dos comandos SELECT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        ' The names listed here must match those that CarregaDR reads by name; their order does
        ' not matter, because the reader is indexed by column name.
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_ESCALA ")
        sb.Append("	,COD_ESCALAS_GERACAO ")
        sb.Append("	,COD_ESCALAS_LOG ")
        sb.Append("	,COD_OBSERVACAO ")
        sb.Append("	,COD_PESSOA_RESPONSAVEL ")
        sb.Append("	,COD_PESSOAINSERIDA ")
        sb.Append("	,COD_PESSOAREMOVIDA ")
        sb.Append("	,HORA_ALTERACAO ")
        sb.Append("	,OPERACAO ")
        ' The trailing space lets callers append WHERE, AND or TOP edits without joining words
        ' together.
        sb.Append("FROM	ESCALAS_LOG ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Carrega um objeto BOEscalaLog a partir de um DataReader.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEscalaLog)
        ' Each column is tested for DBNull first, because DirectCast cannot convert DBNull; a NULL
        ' becomes Nothing in the nullable field.
        If oDR("COD_ESCALA") IsNot DBNull.Value Then
            ' DirectCast needs the boxed value to be exactly Integer, so the column must come back
            ' as int for this to succeed.
            obj._CodEscala = DirectCast(oDR("COD_ESCALA"), Integer?)
        Else
            obj._CodEscala = Nothing
        End If

        If oDR("COD_ESCALAS_GERACAO") IsNot DBNull.Value Then
            obj._CodEscalasGeracao = DirectCast(oDR("COD_ESCALAS_GERACAO"), Integer?)
        Else
            obj._CodEscalasGeracao = Nothing
        End If

        If oDR("COD_ESCALAS_LOG") IsNot DBNull.Value Then
            obj._CodEscalasLog = DirectCast(oDR("COD_ESCALAS_LOG"), Integer?)
        Else
            obj._CodEscalasLog = Nothing
        End If

        If oDR("COD_OBSERVACAO") IsNot DBNull.Value Then
            obj._CodObservacao = DirectCast(oDR("COD_OBSERVACAO"), Integer?)
        Else
            obj._CodObservacao = Nothing
        End If

        If oDR("COD_PESSOA_RESPONSAVEL") IsNot DBNull.Value Then
            obj._CodPessoaResponsavel = DirectCast(oDR("COD_PESSOA_RESPONSAVEL"), Integer?)
        Else
            obj._CodPessoaResponsavel = Nothing
        End If

        If oDR("COD_PESSOAINSERIDA") IsNot DBNull.Value Then
            obj._CodPessoainserida = DirectCast(oDR("COD_PESSOAINSERIDA"), Integer?)
        Else
            obj._CodPessoainserida = Nothing
        End If

        If oDR("COD_PESSOAREMOVIDA") IsNot DBNull.Value Then
            obj._CodPessoaremovida = DirectCast(oDR("COD_PESSOAREMOVIDA"), Integer?)
        Else
            obj._CodPessoaremovida = Nothing
        End If

        If oDR("HORA_ALTERACAO") IsNot DBNull.Value Then
            ' HORA_ALTERACAO is read as a nullable Date, matching the DateTime parameter that
            ' Salva sends for it.
            obj._HoraAlteracao = DirectCast(oDR("HORA_ALTERACAO"), Date?)
        Else
            obj._HoraAlteracao = Nothing
        End If

        If oDR("OPERACAO") IsNot DBNull.Value Then
            ' A NULL OPERACAO becomes String.Empty, and Salva writes String.Empty back as NULL, so
            ' a stored empty string also turns into NULL on the next save.
            obj._Operacao = CStr(oDR("OPERACAO"))
        Else
            obj._Operacao = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Salva um objeto BOEscalaLog na tabela ESCALAS_LOG.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEscalaLog, Optional ByVal Trans As Object = Nothing)
        ' Inserts when obj has no COD_ESCALAS_LOG and updates the row with that key otherwise;
        ' after an insert the new key is written into obj.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim err As ApplicationException = Nothing
        Dim bNew As Boolean
        ' Records who owns the transaction: only when it is False does this method commit, roll
        ' back, dispose and release the connection.
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If
        Try
            ' A local transaction keeps the INSERT and the following identity read on one
            ' connection and lets a zero-row result be undone.
            If Not bExternalTrans Then Trans = cn.BeginTransaction
            'Declarar uma transaction, caso a mesma já não tenha sido instanciada.
            Using cmd As New SqlCommand
                cmd.Connection = cn
                ' For a local transaction Trans now holds the one just begun, so the same
                ' assignment serves both cases.
                cmd.Transaction = Trans
                sb = New StringBuilder

                With cmd
                    ' The INSERT omits COD_ESCALAS_LOG because the database generates it, as the
                    ' identity read below relies on.
                    If obj._CodEscalasLog.HasValue = False Then
                        bNew = True
                        sb.Append("INSERT INTO ESCALAS_LOG( ")
                        sb.Append("	COD_ESCALA ")
                        sb.Append("	,COD_ESCALAS_GERACAO ")
                        sb.Append("	,COD_OBSERVACAO ")
                        sb.Append("	,COD_PESSOA_RESPONSAVEL ")
                        sb.Append("	,COD_PESSOAINSERIDA ")
                        sb.Append("	,COD_PESSOAREMOVIDA ")
                        sb.Append("	,HORA_ALTERACAO ")
                        sb.Append("	,OPERACAO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_ESCALA ")
                        sb.Append("	,@COD_ESCALAS_GERACAO ")
                        sb.Append("	,@COD_OBSERVACAO ")
                        sb.Append("	,@COD_PESSOA_RESPONSAVEL ")
                        sb.Append("	,@COD_PESSOAINSERIDA ")
                        sb.Append("	,@COD_PESSOAREMOVIDA ")
                        sb.Append("	,@HORA_ALTERACAO ")
                        sb.Append("	,@OPERACAO ")
                        sb.Append(") ")

                    Else
                        ' The UPDATE rewrites every column except the key, so fields left empty in
                        ' obj are set to NULL in the row.
                        sb.Append("UPDATE ESCALAS_LOG SET ")
                        sb.Append("	COD_ESCALA = @COD_ESCALA ")
                        sb.Append("	,COD_ESCALAS_GERACAO = @COD_ESCALAS_GERACAO ")
                        sb.Append("	,COD_OBSERVACAO = @COD_OBSERVACAO ")
                        sb.Append("	,COD_PESSOA_RESPONSAVEL = @COD_PESSOA_RESPONSAVEL ")
                        sb.Append("	,COD_PESSOAINSERIDA = @COD_PESSOAINSERIDA ")
                        sb.Append("	,COD_PESSOAREMOVIDA = @COD_PESSOAREMOVIDA ")
                        sb.Append("	,HORA_ALTERACAO = @HORA_ALTERACAO ")
                        sb.Append("	,OPERACAO = @OPERACAO ")
                        sb.Append("WHERE	COD_ESCALAS_LOG = @COD_ESCALAS_LOG ")
                        'Monta string de comando SQL para UPDATE.
                        .Parameters.AddWithValue("@COD_ESCALAS_LOG", obj._CodEscalasLog.Value)
                    End If
                    ' Every parameter named in the SQL must be supplied: a present value goes
                    ' through AddWithValue, a missing one as a typed parameter holding
                    ' DBNull.Value so the column becomes NULL.
                    If obj._CodEscala.HasValue Then
                        .Parameters.AddWithValue("@COD_ESCALA", obj._CodEscala.Value)
                    Else
                        .Parameters.Add("@COD_ESCALA", SqlDbType.Int)
                        .Parameters("@COD_ESCALA").Value = DBNull.Value
                    End If
                    If obj._CodEscalasGeracao.HasValue Then
                        .Parameters.AddWithValue("@COD_ESCALAS_GERACAO", obj._CodEscalasGeracao.Value)
                    Else
                        .Parameters.Add("@COD_ESCALAS_GERACAO", SqlDbType.Int)
                        .Parameters("@COD_ESCALAS_GERACAO").Value = DBNull.Value
                    End If
                    If obj._CodObservacao.HasValue Then
                        .Parameters.AddWithValue("@COD_OBSERVACAO", obj._CodObservacao.Value)
                    Else
                        .Parameters.Add("@COD_OBSERVACAO", SqlDbType.Int)
                        .Parameters("@COD_OBSERVACAO").Value = DBNull.Value
                    End If
                    If obj._CodPessoaResponsavel.HasValue Then
                        .Parameters.AddWithValue("@COD_PESSOA_RESPONSAVEL", obj._CodPessoaResponsavel.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA_RESPONSAVEL", SqlDbType.Int)
                        .Parameters("@COD_PESSOA_RESPONSAVEL").Value = DBNull.Value
                    End If
                    If obj._CodPessoainserida.HasValue Then
                        .Parameters.AddWithValue("@COD_PESSOAINSERIDA", obj._CodPessoainserida.Value)
                    Else
                        .Parameters.Add("@COD_PESSOAINSERIDA", SqlDbType.Int)
                        .Parameters("@COD_PESSOAINSERIDA").Value = DBNull.Value
                    End If
                    If obj._CodPessoaremovida.HasValue Then
                        .Parameters.AddWithValue("@COD_PESSOAREMOVIDA", obj._CodPessoaremovida.Value)
                    Else
                        .Parameters.Add("@COD_PESSOAREMOVIDA", SqlDbType.Int)
                        .Parameters("@COD_PESSOAREMOVIDA").Value = DBNull.Value
                    End If
                    If obj._HoraAlteracao.HasValue Then
                        .Parameters.AddWithValue("@HORA_ALTERACAO", obj._HoraAlteracao.Value)
                    Else
                        .Parameters.Add("@HORA_ALTERACAO", SqlDbType.DateTime)
                        .Parameters("@HORA_ALTERACAO").Value = DBNull.Value
                    End If
                    ' Both Nothing and an empty OPERACAO are saved as NULL.
                    If obj._Operacao <> String.Empty Then
                        .Parameters.AddWithValue("@OPERACAO", obj._Operacao)
                    Else
                        .Parameters.Add("@OPERACAO", SqlDbType.VarChar)
                        .Parameters("@OPERACAO").Value = DBNull.Value
                    End If

                    ' The SQL is set only now, after INSERT or UPDATE has been chosen and all
                    ' parameters added.
                    .CommandText = sb.ToString
                    ' Zero affected rows means the UPDATE found no row with this key; the error is
                    ' prepared, a local transaction is undone, and a caller's transaction is left
                    ' for the caller to decide.
                    If .ExecuteNonQuery() = 0 Then
                        'Executa o comando SQL no Banco de Dados.
                        err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")))
                        'Caso o comando SQL não tenha afetado nenhum registro, o dado foi alterado por outro usuário, e a alteração será desfeita.
                        If Not bExternalTrans Then
                            ' Rollback runs only for a transaction this method began.
                            Trans.Rollback()
                            'Desfaz a transaction.
                            Trans.Dispose()
                            'Libera a transaction.
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity read and the commit but still passes through
                        ' Finally, which releases the connection; the stored error is thrown after
                        ' the Try block.
                        Exit Try
                    End If
                End With
                ' After an INSERT, the parameters are cleared because SELECT @@IDENTITY takes
                ' none; run on the same connection and transaction, it returns the last identity
                ' value produced there, here by the INSERT just executed.
                If bNew Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    ' Writing the key back into obj makes a later Salva of the same object take
                    ' the UPDATE path.
                    obj._CodEscalasLog = CInt(cmd.ExecuteScalar)
                End If
                'Caso o comando SQL seja um INSERT, busca a nova chave primária gerada.
            End Using

            ' Commit happens only for a local transaction; with a caller's transaction the changes
            ' stay pending until the caller commits.
            If Not bExternalTrans Then
                Trans.Commit()
                'Efetiva a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Duplicate-key error numbers produce the already-registered message; any other SQL
            ' error produces the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                'Caso seja erro de chave primário duplicada.
                err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular"), String.Empty), ex)
            Else
                err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            End If
            ' A SqlTransaction whose Connection is Nothing has already been committed or rolled
            ' back, so Rollback is called only on one still open.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'Desfaz a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If
            ' Throwing from the catch block still runs Finally, so the connection is released
            ' before the error reaches the caller.
            Throw err
        Catch ex As Exception
            ' Non-SQL failures, such as a conversion error on the identity value, take the generic
            ' save message and the same rollback.
            err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'Desfaz a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If
            Throw err
        Finally
            ' Finally releases the connection on every path, normal, Exit Try or thrown, but only
            ' when this method opened it.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)
            'Libera a conexão.
        End Try
        ' Reached with an error only on the zero-rows path, where err was set before Exit Try.
        If Not err Is Nothing Then
            Throw err
        End If
    End Sub

    ''' <summary>
    ''' Remove um objeto BOEscalaLog da tabela ESCALAS_LOG.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEscalaLog, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row whose key is in obj; the affected-row count is not inspected, so a key
        ' with no matching row finishes without an error.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim err As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            ' Both the local transaction and the read of obj._CodEscalasLog.Value happen inside
            ' the Try, so an object without a key fails as a removal error and the transaction is
            ' rolled back.
            If Not bExternalTrans Then Trans = cn.BeginTransaction

            Using cmd As New SqlCommand
                'Instância uma Transaction para o Banco de Dados.
                cmd.Connection = cn
                ' With a caller's transaction the delete joins it and becomes permanent only when
                ' the caller commits.
                cmd.Transaction = Trans
                'Define a conexão e a transação para o comando SQL.

                With cmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM ESCALAS_LOG ")
                    sb.Append("WHERE	COD_ESCALAS_LOG = @COD_ESCALAS_LOG ")
                    'Monta o comando SQL.

                    .Parameters.AddWithValue("@COD_ESCALAS_LOG", obj._CodEscalasLog.Value)
                    'Parametriza o comando SQL.

                    .CommandText = sb.ToString
                    'Atribui o comando SQL ao objeto Command.

                    .ExecuteNonQuery()
                    'Executa o comando SQL no Banco de Dados.
                End With

            End Using
            ' Commit, dispose and clear apply only to a transaction this method began.
            If Not bExternalTrans Then
                Trans.Commit()
                'Efetiva a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A dependency error from the database gets its own message; all other SQL errors get
            ' the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                'Caso seja erro de dependência de DB.
                err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            Else
                err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is skipped when the transaction no longer has a connection, since it
                ' has then already completed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'Desfaz a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If
        Catch ex As Exception
            ' Errors are stored rather than thrown in both catch blocks, so the release below runs
            ' before the rethrow.
            err = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabESCALAS_LOGSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                'Desfaz a transaction.
                Trans.Dispose()
                'Libera a transaction.
                Trans = Nothing
            End If
        End Try
        ' Without a Finally block, this line is where the locally opened connection is released on
        ' success and on failure.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)
        'Libera a conexão com o Banco de Dados.
        If Not err Is Nothing Then Throw err
    End Sub
End Class
