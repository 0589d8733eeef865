' Reads, writes and deletes rows of the CHECKLIST_ARQUIVOS table for BOChecklistArquivo objects,
' filling the object's underscore fields directly. Each public method either opens its own
' connection to the CHK database or, when given a transaction, runs on that transaction's
' connection and leaves its end and the connection's release to the caller. Queries are built from
' the text SqlSelect returns plus the conditions MontaFiltros appends, and object loads read each
' row through CarregaDR. Salva takes its column values from ParametrosSqlCommand and shares with
' CarregaDR the TSTAMP value cast to INT, which lets an update notice a row that changed after it
' was read. Errors are rethrown as ApplicationException with a localized message and the original
' exception as the inner one.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace Checklist
''' <summary>
''' All members are Shared and the class keeps no state, so each call stands alone apart from the
''' transaction passed in.
''' </summary>
Public Class DBChecklistArquivo

#Region "Carrega"
    ''' <summary>
    ''' Loads the file whose key is CodChecklistArquivo into obj, content included, and returns True
    ''' when a row was found; when none matches, obj is left untouched and False is returned. Trans
    ''' is used late bound: its Connection is taken and it is set on the command, so it must be a
    ''' transaction on a SqlConnection.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistArquivo, CodChecklistArquivo As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' Only a connection opened here is released at the end; with a caller's transaction the
        ' connection stays open for the rest of that transaction.
        If (Trans Is Nothing) Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                ' A connection failure is thrown at once, since nothing has been opened that would
                ' need releasing.
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE ")
            sb.Append(" COD_CHECKLIST_ARQUIVO = @COD_CHECKLIST_ARQUIVO ")

            Using cm As New System.Data.SqlClient.SqlCommand(sb.ToString, cn)
                cm.Parameters.AddWithValue("@COD_CHECKLIST_ARQUIVO", CodChecklistArquivo)
                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                ' Only the first row is read, so a second matching row would be ignored.
                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed here because the exception skipped the Close inside the Using;
            ' the error is kept in MyExcept so the connection below is released before it is
            ' thrown.
            Call DBControl.FechaDataReader(dr)
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaDo"), _
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
        End Try

        If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)
        If Not MyExcept Is Nothing Then Throw MyExcept
        Return ret
    End Function

    ''' <summary>
    ''' Loads, with content, the file that has both the given response code and the given name, and
    ''' returns True when a row matched. Only the first matching row is read and the query has no
    ''' ORDER BY, so if several rows share both values the one that fills obj depends on the order
    ''' the server returns.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistArquivo, CodChecklistResposta As Integer, Nome As String, Optional Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim ret As Boolean = False

        If (Trans Is Nothing) Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cm As New System.Data.SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE ")
                sb.Append(" COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                ' Each parameter is added next to the clause that names it, before the text is set
                ' on the command.
                cm.Parameters.AddWithValue("@CodChecklistResposta", CodChecklistResposta)
                sb.Append("AND ")
                sb.Append(" NOME = @Nome ")
                cm.Parameters.AddWithValue("@Nome", Nome)

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                If dr.Read Then
                    ret = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(dr)
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaDo"), _
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
        End Try

        If (Trans Is Nothing) Then DBControl.ReleaseDBConnection(cn)
        If Not MyExcept Is Nothing Then Throw MyExcept
        Return ret
    End Function

    ''' <summary>
    ''' Fills oList.Items with one item per file, whose value is COD_CHECKLIST_ARQUIVO and whose
    ''' text is the response code followed directly by the name, sorted by name; response 12 with
    ''' name "foto.jpg" gives the text "12foto.jpg". oList and oExceptionList are used late bound
    ''' and need an Items collection, and each Value found in oExceptionList is left out of the
    ''' result. nMaxReg keeps its default of 0 when not given, which means no TOP limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistArquivo, oExceptionList As Object, Optional ByVal nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If (Trans Is Nothing) Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using cm As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT")
                sb.Append("	")
                ' With nMaxReg 50 the text begins "SELECT", a tab, then "TOP 50
                ' COD_CHECKLIST_ARQUIVO"; zero or a negative number adds nothing.
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append("COD_CHECKLIST_ARQUIVO")
                sb.Append(", CAST(COD_CHECKLIST_RESPOSTA AS VARCHAR(12)) +  NOME ")
                sb.Append("FROM")
                ' The alias P is needed because MontaFiltros qualifies every column it filters on
                ' with P.
                sb.Append("	CHECKLIST_ARQUIVOS AS P ")
                MontaFiltros(Filtro, sb, cm, bWhere)
                ' The exclusion is added only for a non-empty list, since NOT IN with nothing
                ' inside is not valid SQL; bWhere as left by MontaFiltros decides whether it opens
                ' the WHERE clause or joins it with AND.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_CHECKLIST_ARQUIVO NOT IN ( ")
                    Dim s As New Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each excluded value gets its own parameter, so three items give "NOT IN (
                    ' @Excecao0,@Excecao1,@Excecao2 )" with no value written into the text.
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If s.Length > 0 Then s.Append(",")
                        s.Append("@Excecao" & nExcecao.ToString)
                        cm.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, li.Value)
                        nExcecao += 1
                    Next
                    sb.Append(s.ToString)
                    sb.Append(" ) ")
                End If
                sb.Append("ORDER BY NOME ")

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                ' The list is cleared only after the query has run, so a query that fails to
                ' execute leaves the previous items in place.
                oList.Items.Clear()
                Do While dr.Read
                    ' ListItem takes the text first and the value second: column 1 is the combined
                    ' code and name, column 0 the file key.
                    oList.Items.Add(New SyleNia.ListItem(CStr(dr(1)), CStr(dr(0))))
                Loop

                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(dr)
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
        End Try

        If (Trans Is Nothing) Then _
            Call DBControl.ReleaseDBConnection(cn)

        If Not MyExcept Is Nothing Then Throw MyExcept
    End Sub

    ''' <summary>
    ''' Returns all files matching Filtro as a typed array, in no set order, and an empty array when
    ''' nothing matches. When CarregarConteudo is False the CONTEUDO column is neither selected nor
    ''' read, so each returned object keeps whatever _Conteudo a new BOChecklistArquivo starts with.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroChecklistArquivo, CarregarConteudo As Boolean, Optional ByVal nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As BOChecklistArquivo()
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim array As New ArrayList
        Dim obj As BOChecklistArquivo

        If (Trans Is Nothing) Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cm As New System.Data.SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect(CarregarConteudo))
                If nMaxReg > 0 Then
                    ' The Replace runs before MontaFiltros so it only meets the single SELECT from
                    ' SqlSelect; run afterwards it would also put TOP into the evaluation
                    ' subquery. With nMaxReg 10, "SELECT" followed by a tab and
                    ' "P.COD_CHECKLIST_ARQUIVO" becomes "SELECT TOP 10", a tab and the same
                    ' column.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' The conditions follow straight after "FROM CHECKLIST_ARQUIVOS P", which has no
                ' WHERE yet, so bWhere starts False.
                MontaFiltros(Filtro, sb, cm, bWhere)

                cm.CommandText = sb.ToString
                cm.Connection = cn

                If Not Trans Is Nothing Then cm.Transaction = Trans

                dr = cm.ExecuteReader

                Do While dr.Read
                    obj = New BOChecklistArquivo
                    CarregaDR(dr, obj, CarregarConteudo)
                    array.Add(obj)
                Loop

                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(dr)
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteCargaArray"),
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
        End Try

        If (Trans Is Nothing) Then _
            Call DBControl.ReleaseDBConnection(cn)

        If Not MyExcept Is Nothing Then Throw MyExcept
        ' ArrayList.ToArray with an element type returns an Object that is a BOChecklistArquivo
        ' array underneath, hence the DirectCast.
        Return DirectCast(array.ToArray(GetType(BOChecklistArquivo)), BOChecklistArquivo())
    End Function

    ''' <summary>
    ''' Appends one condition for each filter value that is set, the first opened with WHERE and the
    ''' rest joined with AND, and adds the matching parameters to oCmd. bWhere is ByRef, so it must
    ''' be True on entry if the text already has a WHERE, and afterwards tells the caller whether
    ''' one exists. Every column is qualified with P, so the query must name CHECKLIST_ARQUIVOS as
    ''' P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistArquivo, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        With Filtro
            ' The Nothing check comes before any member of Filtro is read, so a Nothing filter
            ' appends nothing and raises nothing.
            If Filtro Is Nothing Then Exit Sub
            If .CodChecklistResposta.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                oCmd.Parameters.AddWithValue("@CodChecklistResposta", .CodChecklistResposta.Value)
            End If
            If .CodChecklistArquivo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_ARQUIVO = @CodChecklistArquivo ")
                oCmd.Parameters.AddWithValue("@CodChecklistArquivo", .CodChecklistArquivo.Value)
            End If
            ' ConteudoNull True gives "P.CONTEUDO IS NULL" and False gives "P.CONTEUDO IS NOT
            ' NULL"; the tab before NULL keeps NOT and NULL apart, and no parameter is needed.
            If .ConteudoNull.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONTEUDO IS ")
                If Not .ConteudoNull Then sb.Append("NOT")
                sb.Append("	NULL ")
            End If
            ' A name that is empty or only whitespace is not used as a filter.
            If Not String.IsNullOrWhiteSpace(.Nome) Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME = @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", .Nome)
            End If
            If .Tipo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO = @Tipo ")
                oCmd.Parameters.AddWithValue("@Tipo", .Tipo.Value)
            End If
            If .Timestamp.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The stamp is written into the text as a number rather than passed as a parameter
                ' and compared with the INT cast of TSTAMP; Timestamp 1500 gives " CAST(P.TSTAMP
                ' AS INT) > 1500 ", keeping rows whose stamp is greater than 1500.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", .Timestamp.Value)
            End If

            If Filtro.CodChecklistAvaliacao.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps only files whose response belongs to a group of the given evaluation: the
                ' subquery joins CHECKLIST_RESPOSTAS to CHECKLIST_AVALIACOES_GRUPOS on the group
                ' code and filters on AG.COD_CHECKLIST_AVALIACAO.
                sb.Append("	P.COD_CHECKLIST_RESPOSTA IN ( ")
                sb.Append(" SELECT	R.COD_CHECKLIST_RESPOSTA")
                sb.Append(" FROM	CHECKLIST_RESPOSTAS	R")
                sb.Append("		INNER JOIN CHECKLIST_AVALIACOES_GRUPOS AG ON AG.COD_CHECKLIST_AVALIACAO_GRUPO = R.COD_CHECKLIST_AVALIACAO_GRUPO")
                sb.Append(" WHERE	AG.COD_CHECKLIST_AVALIACAO = @CodChecklistAvaliacao) ")
                oCmd.Parameters.AddWithValue("@CodChecklistAvaliacao", Filtro.CodChecklistAvaliacao.Value)
            End If
        End With 'filtro
    End Sub

    ''' <summary>
    ''' Returns the SELECT text up to "FROM CHECKLIST_ARQUIVOS P" with no WHERE, for callers to
    ''' extend. CONTEUDO is listed only when CarregarConteudo is True, the default, so Carrega and
    ''' CarregaAK1 always load content; the column names must match those CarregaDR reads by name.
    ''' </summary>
    Protected Shared Function SqlSelect(Optional ByVal CarregarConteudo As Boolean = True) As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	P.COD_CHECKLIST_ARQUIVO ")
        sb.Append("	,P.COD_CHECKLIST_RESPOSTA ")
        If CarregarConteudo Then sb.Append("	,P.CONTEUDO ")
        sb.Append("	,P.NOME ")
        sb.Append("	,P.TIPO ")
        ' Cast to INT so the stamp can be held as a number and compared. Salva casts the row's
        ' TSTAMP to INT the same way.
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHECKLIST_ARQUIVOS P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields by column name, turning each DBNull into Nothing,
    ''' except NOME, which becomes String.Empty. CarregarConteudo must match the value given to
    ''' SqlSelect: with True the reader must have a CONTEUDO column, and with False that column is
    ''' not read and _Conteudo is not assigned.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistArquivo, Optional ByVal CarregarConteudo As Boolean = True)
        If oDR.Item("COD_CHECKLIST_RESPOSTA") IsNot DBNull.Value Then
            obj._CodChecklistResposta = oDR.Item("COD_CHECKLIST_RESPOSTA")
        Else
            obj._CodChecklistResposta = Nothing
        End If
        If oDR.Item("COD_CHECKLIST_ARQUIVO") IsNot DBNull.Value Then
            obj._CodChecklistArquivo = oDR.Item("COD_CHECKLIST_ARQUIVO")
        Else
            obj._CodChecklistArquivo = Nothing
        End If
        If CarregarConteudo Then
            If oDR.Item("CONTEUDO") IsNot DBNull.Value Then
                obj._Conteudo = oDR.Item("CONTEUDO")
            Else
                obj._Conteudo = Nothing
            End If
        End If
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR.Item("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If oDR.Item("TIPO") IsNot DBNull.Value Then
            obj._Tipo = oDR.Item("TIPO")
        Else
            obj._Tipo = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            ' _Tstamp receives the INT from the cast in SqlSelect; Salva sends this value back as
            ' @TSTAMP when it updates the row.
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts obj when it has no key and updates it otherwise, then reads the stored TSTAMP back
    ''' into obj, and after an insert also the generated key. Without Trans it runs in its own
    ''' transaction, committed on success and rolled back on failure; with Trans it never commits or
    ''' rolls back, so after an exception the caller must undo the work. A duplicate key is reported
    ''' with the "already registered" message.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistArquivo, Optional Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim bTransExterna As Boolean, bIsInsert As Boolean

        If (Trans Is Nothing) Then
            bTransExterna = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cn = Trans.Connection
        End If

        Try
            ' The own transaction is begun inside the Try, so a failure here is wrapped and the
            ' connection is still released in Finally.
            If Not bTransExterna Then Trans = cn.BeginTransaction

            Using cm As New System.Data.SqlClient.SqlCommand
                cm.Connection = cn
                cm.Transaction = Trans

                sb = New StringBuilder

                With cm
                    If obj._CodChecklistArquivo Is Nothing Then
                        bIsInsert = True
                        sb.Append("INSERT INTO CHECKLIST_ARQUIVOS( ")
                        sb.Append("	COD_CHECKLIST_RESPOSTA ")
                        sb.Append("	,CONTEUDO ")
                        sb.Append("	,NOME ")
                        sb.Append("	,TIPO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CHECKLIST_RESPOSTA ")
                        sb.Append("	,@CONTEUDO ")
                        sb.Append("	,@NOME ")
                        sb.Append("	,@TIPO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE CHECKLIST_ARQUIVOS SET ")
                        sb.Append("	COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA ")
                        sb.Append("	,CONTEUDO = @CONTEUDO ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("	,TIPO = @TIPO ")
                        sb.Append("WHERE	COD_CHECKLIST_ARQUIVO = @COD_CHECKLIST_ARQUIVO ")
                        ' The update matches only while the row's TSTAMP still equals the value
                        ' read at load time. _Tstamp holds the INT cast from SqlSelect, so the
                        ' column is cast to INT for the comparison. If another writer changed the
                        ' row meanwhile, no row matches.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' @TSTAMP is added before the shared parameters; SqlClient binds
                        ' parameters by name, so the order does not matter.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' On insert the key is Nothing, so no key parameter is added and the INSERT
                    ' names none; on update the key parameter fills the WHERE.
                    ParametrosSqlCommand(cm, obj)

                    .CommandText = sb.ToString
                    ' Zero rows affected means the update found no row with this key and the stamp
                    ' read at load time. The error is kept and thrown only after Exit Try has
                    ' passed through Finally, which releases the connection; a caller's
                    ' transaction is left for the caller.
                    If .ExecuteNonQuery = 0 Then
                        MyExcept = New ApplicationException( _
                                String.Format(ML.Valor("WDadoAlteradoM"),
                                ML.Valor("TabCHECKLIST_ARQUIVOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With 'cm

                If bIsInsert Then
                    cm.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction straight after the
                    ' INSERT and returns the last identity value generated in this session.
                    cm.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistArquivo = CInt(cm.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cm.Parameters.Clear()
                ' The key, whether it came from obj or from the identity just read, is bound again
                ' because Parameters.Clear removed every parameter.
                cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_ARQUIVOS WHERE COD_CHECKLIST_ARQUIVO = @COD_CHECKLIST_ARQUIVO"
                cm.Parameters.AddWithValue("@COD_CHECKLIST_ARQUIVO", obj._CodChecklistArquivo.Value)
                obj._Tstamp = CInt(cm.ExecuteScalar)
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Both duplicate-key error numbers give the same message, saying values must not
            ' repeat between the evaluation and the response.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                MyExcept = New ApplicationException( _
                        String.Format(ML.Valor("WErroJaCadastradoM"),
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular"),
                        String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_AVALIACAOSSingular"), ML.Valor("TabCHECKLIST_RESPOSTASSingular"))), ex)
            Else
                MyExcept = New ApplicationException( _
                        String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End If

            ' Rollback is tried only while the transaction still has a connection; a
            ' SqlTransaction already ended on the server reports Connection as Nothing, and
            ' Rollback on it would throw.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs Finally first, so the key and stamp reset and the
            ' connection release happen before the caller sees the exception.
            Throw MyExcept
        Catch ex As Exception
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw MyExcept
        Finally
            ' A new file whose save failed does not keep the key and stamp read before the failure.
            If bIsInsert AndAlso MyExcept IsNot Nothing Then
                obj._CodChecklistArquivo = Nothing
                obj._Tstamp = Nothing
            End If
            If Not bTransExterna Then _
                DBControl.ReleaseDBConnection(cn)
        End Try
        ' An error reaches this point only through the zero-rows path, since both Catch blocks
        ' have already thrown.
        If Not MyExcept Is Nothing Then Throw MyExcept
    End Sub

#End Region

#Region "Exclui"
    ''' <summary>
    ''' Deletes the row with obj's key, in its own transaction when no Trans is given. There is no
    ''' stamp check, so the row is deleted whatever changed after it was read, and a key that no
    ''' longer exists just affects zero rows without any error. obj itself is not changed, so its
    ''' key and stamp stay set after the delete.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistArquivo, Optional Trans As Object = Nothing)
        Dim cn As SqlConnection = Nothing, sb As StringBuilder, MyExcept As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If (Trans Is Nothing) Then
            bTransExterna = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException( _
                        String.Format(ML.Valor("WErroDeConexaoBD"), _
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            cn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then Trans = cn.BeginTransaction

            Using cm As New System.Data.SqlClient.SqlCommand
                cm.Connection = cn
                cm.Transaction = Trans

                With cm
                    sb = New StringBuilder
                    sb.Append("DELETE FROM CHECKLIST_ARQUIVOS ")
                    sb.Append("WHERE	COD_CHECKLIST_ARQUIVO = @COD_CHECKLIST_ARQUIVO ")
                    ' obj must carry a key here; the DELETE is bound to that value alone.
                    .Parameters.AddWithValue("@COD_CHECKLIST_ARQUIVO", obj._CodChecklistArquivo.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With 'cm
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' The error number SQL_POSSUI_DEPENDENCIAS gets its own message, WErroDependenciaM;
            ' any other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                MyExcept = New ApplicationException( _
                        String.Format(ML.Valor("WErroDependenciaM"),
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            Else
                MyExcept = New ApplicationException( _
                        String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                        ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)
            End If

            ' Unlike Salva, the Catch blocks only record the error; the connection is released
            ' below and the exception is thrown last.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            MyExcept = New ApplicationException( _
                    String.Format(ML.Valor("WErroDuranteRemocaoDa"),
                    ML.Valor("TabCHECKLIST_ARQUIVOSSingular")), ex)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bTransExterna Then _
            DBControl.ReleaseDBConnection(cn)

        If Not MyExcept Is Nothing Then Throw MyExcept
    End Sub

#End Region

#Region "Util"
    ''' <summary>
    ''' Adds one parameter for each column that Salva's INSERT and UPDATE write. A missing value is
    ''' sent as DBNull through a parameter created with an explicit SqlDbType, so the NULL carries
    ''' the column's type rather than one inferred from the value.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistArquivo)
        With oCmd
            ' The key parameter is added only when the key is set, which is the UPDATE case, where
            ' it fills the WHERE.
            If obj._CodChecklistArquivo IsNot Nothing Then
                .Parameters.AddWithValue("@COD_CHECKLIST_ARQUIVO", obj._CodChecklistArquivo.Value)
            End If
            If Not obj._CodChecklistResposta Is Nothing Then
                .Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", obj._CodChecklistResposta)
            Else
                .Parameters.Add("@COD_CHECKLIST_RESPOSTA", SqlDbType.Int)
                .Parameters("@COD_CHECKLIST_RESPOSTA").Value = DBNull.Value
            End If
            If obj._Conteudo IsNot Nothing Then
                .Parameters.AddWithValue("@CONTEUDO", obj._Conteudo)
            Else
                .Parameters.Add("@CONTEUDO", SqlDbType.Image)
                .Parameters("@CONTEUDO").Value = DBNull.Value
            End If
            ' A name that is empty or only whitespace is stored as NULL, so "  " is saved as NULL,
            ' and CarregaDR later reads it back as String.Empty.
            If Not String.IsNullOrWhiteSpace(obj._Nome) Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Tipo IsNot Nothing Then
                .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
            Else
                .Parameters.Add("@TIPO", SqlDbType.Int)
                .Parameters("@TIPO").Value = DBNull.Value
            End If
        End With
    End Sub

#End Region
End Class
End Namespace
