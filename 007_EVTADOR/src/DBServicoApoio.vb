' Reads and writes rows of the SERVICOS_APOIO table for BOServicoApoio objects through SqlClient.
' Readers start from SqlSelect or from their own column list, append WHERE conditions through
' MontaFiltros, and then fill a business object with CarregaDR, fill a code/label item list, or
' build an array or a List. MontaFiltros shares three things with its caller: the StringBuilder,
' the SqlCommand's parameter collection, and the bWhere flag, which decides between WHERE and AND.
' Salva and Remove first change the main table and then repeat the same change on a copy of the
' table, whose name is built from DBControl.UserDW, all within one transaction. With an optional
' transaction object, a method runs on that transaction's connection and leaves the commit and the
' connection to the caller. Without one, the method takes a connection from DBControl, opens and
' commits its own transaction for writes, and releases the connection before the error reaches the
' caller.
Imports SyleNia
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' All the methods below are Shared and receive the business object or filter as a parameter, so
''' the class needs no instance to do its work.
''' </summary>
Public Class DBServicoApoio

    Friend BOServicoApoio As Object

    ''' <summary>
    ''' Loads one record by code into obj and returns True only when a row is found; otherwise
    ''' obj is left unchanged. The read uses obj.CurrentDB, as CarregaAK1 does, while the list readers always use
    ''' the production database.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOServicoApoio, ByVal CodServico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' With no transaction, this method owns the connection: it opens it for obj.CurrentDB and
        ' releases it after the query. With a transaction, the connection belongs to the caller
        ' and is not released here.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once, because there is no connection to
                ' release yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so this property read is late bound. Whatever is passed must
            ' expose Connection and must also cast to SqlTransaction further down.
            oConn = Trans.Connection
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect())
            ' SqlSelect ends with "FROM SERVICOS_APOIO P ", so the WHERE clause can be appended
            ' directly.
            sb.Append("WHERE  COD_SERVICO = @COD_SERVICO ")
            Using oCmd As New SqlCommand(sb.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico)
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                ' Only the first row is read. When nothing matches, bAchou stays False and
                ' CarregaDR never touches obj.
                If oDR.Read() Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is kept rather than thrown, so the connection release below still runs.
            ' The wrapped exception is raised only after that.
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
        Return bAchou
    End Function

    ''' <summary>
    ''' Follows the same flow as Carrega but looks the row up by exact NOME instead of by code. The
    ''' found flag is returned boxed as Object because of the declared return type, and only the
    ''' first matching row is loaded into obj.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOServicoApoio, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Object
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")
                ' The comparison is an exact equality, not LIKE, so wildcard characters in Nome
                ' are matched literally.
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                If oDR.Read() Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the variable means a failure after this point does not hand the already
                ' closed reader to FechaDataReader.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
        Return bAchou
    End Function

    ''' <summary>
    ''' Fills oList with one item per service: the value is the code and the text is a label.
    ''' Services whose codes appear in oExceptionList are left out. The label's form depends on
    ''' which location filter is set.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroServicoApoio, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                ' List readers always open the production database, whatever the caller's
                ' CurrentDB.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Dim oItem As ListItem
        Dim sbExcecoes As StringBuilder

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append("SELECT" & vbTab)
                ' A positive nMaxReg limits the row count; for example, 50 gives "SELECT\tTOP 50
                ' ". Zero or a negative value applies no limit.
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                If Filtro IsNot Nothing Then
                    ' This branch builds the full-path label "country\state\city\bairro\name". The
                    ' three nullable properties are negated, so a property with no value makes the
                    ' test not True, and the ElseIf chain decides instead.
                    If Not Filtro.PossuiMotivoChamado AndAlso Not Filtro.CodPais.HasValue AndAlso Not Filtro.FiltroEquipes Then
                        sb.Append("P.COD_SERVICO, PA.NOME + '\' + E.NOME + '\' + C.NOME + '\' + B.NOME + '\' + P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                        sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                        sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                        sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                    ElseIf Filtro.CodBairro.HasValue Then
                        sb.Append("P.COD_SERVICO, P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                        sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                        sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                        sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                    ElseIf Filtro.CodCidade.HasValue Then
                        sb.Append("P.COD_SERVICO, B.NOME + '\' + P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                        sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                        sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                        sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                    ElseIf Filtro.CodEstado.HasValue Then
                        sb.Append("P.COD_SERVICO, C.NOME + '\' + B.NOME + '\' + P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                        sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                        sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                        sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                    ElseIf Filtro.CodPais.HasValue Then
                        sb.Append("P.COD_SERVICO, E.NOME + '\' + C.NOME + '\' + B.NOME + '\' + P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                        sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                        sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                        sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                        sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                    Else
                        sb.Append("P.COD_SERVICO, P.NOME ")
                        sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                    End If
                Else
                    sb.Append("P.COD_SERVICO, P.NOME ")
                    sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                End If
                ' Conditions are added after FROM and any joins. bWhere comes back True if
                ' MontaFiltros wrote WHERE, so the exclusion clause below knows whether to start
                ' with WHERE or AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' oExceptionList is late bound; it needs an Items collection whose elements have a
                ' Value property.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" P.COD_SERVICO NOT IN ( ")
                    sbExcecoes = New StringBuilder()
                    ' Each excluded value is converted with CInt before it is written into the SQL
                    ' text. Items "4" and "9" give "P.COD_SERVICO NOT IN ( 4,9 )". A non-numeric
                    ' value throws, and the error is reported as a list-load error.
                    For Each oItem In oExceptionList.Items
                        If sbExcecoes.Length > 0 Then
                            sbExcecoes.Append(",")
                        End If
                        sbExcecoes.Append(CInt(oItem.Value).ToString())
                    Next
                    sb.Append(sbExcecoes.ToString())
                    sb.Append(" ) ")
                End If
                ' Rows are ordered by the first column, which is the service code, not the label.
                sb.Append("ORDER BY 1 ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                ' The list is cleared only after the query has executed, so a failure while
                ' building or running the command leaves the previous items in place.
                oList.Items.Clear()
                While oDR.Read()
                    ' Column 1 (the label) becomes the item text and column 0 (the code) becomes
                    ' the item value.
                    oList.Items.Add(New ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSERVICOS_APOIOPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
    End Sub

    ''' <summary>
    ''' Returns fully loaded business objects for the active services that are referenced by
    ''' EQUIPES, ordered by name. When no row matches, the list is empty.
    ''' </summary>
    Public Shared Function CarregaListaServicosComEquipes(ByVal Filtro As FiltroServicoApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOServicoApoio)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim lstServicos As New List(Of BOServicoApoio)

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append("COD_SERVICO, NOME ")
                sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                ' These two settings are written into the caller's filter object and remain there
                ' after the call. A Nothing filter fails at this point, and the error is wrapped
                ' as a list-load error.
                Filtro.FiltroEquipes = True
                Filtro.Ativo = True
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' Both the ordering and the conditions use only P columns, because this query has
                ' no joins.
                sb.Append("ORDER BY p.nome ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                ' All codes are collected and the reader is closed before any object is loaded.
                ' Each load runs its own command, which cannot run on the same connection while a
                ' reader is still open.
                Dim lstCodigos As New List(Of Integer)
                While oDR.Read()
                    lstCodigos.Add(CInt(oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
                For Each nCodigo As Integer In lstCodigos
                    Dim oServico As New BOServicoApoio()
                    ' Each code is loaded through the business object's own Carrega with the same
                    ' transaction, so the method issues one extra query per service.
                    oServico.Carrega(nCodigo, Trans)
                    lstServicos.Add(oServico)
                Next
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabEQUIPESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
        Return lstServicos
    End Function

    ''' <summary>
    ''' Fills oList with one item per service: the value is the phone number and the text is the
    ''' service name, ordered by name.
    ''' </summary>
    Public Shared Sub CarregaListaTelefone(ByVal oList As Object, ByVal Filtro As FiltroServicoApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append("P.TELEFONE, P.NOME ")
                sb.Append("FROM" & vbTab & "SERVICOS_APOIO AS P ")
                ' The joins are always added, so MontaFiltros conditions that use the C and E
                ' aliases are valid in this query.
                sb.Append("     INNER JOIN BAIRROS B ON B.COD_BAIRRO = P.COD_BAIRRO ")
                sb.Append("     INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                sb.Append("     INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO ")
                sb.Append("     INNER JOIN PAISES PA ON PA.COD_PAIS = E.COD_PAIS ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' Ordering is by the second selected column, NOME.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                oList.Items.Clear()
                While oDR.Read()
                    ' A NULL TELEFONE becomes an empty item value, so the item is still listed.
                    oList.Items.Add(New ListItem(CStr(oDR(1)), If(oDR.IsDBNull(0), String.Empty, CStr(oDR(0)))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSERVICOS_APOIOPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
    End Sub

    ''' <summary>
    ''' Appends one condition for each filter property that has a value. The first condition is
    ''' prefixed with WHERE and every later one with AND, tracked through bWhere, which is ByRef so
    ''' the caller can keep appending. A Nothing filter adds nothing. Parameter names are fixed, so
    ''' this method can run only once per command.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroServicoApoio, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            ' The exact value and the I/F bounds can be combined. For example, CodBairroI=10 and
            ' CodBairroF=20 give "WHERE P.COD_BAIRRO >= @CodBairroI AND P.COD_BAIRRO <=
            ' @CodBairroF", an inclusive range.
            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            If Filtro.CodServicoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_SERVICO >= @CodServicoI ")
                oCmd.Parameters.AddWithValue("@CodServicoI", Filtro.CodServicoI.Value)
            End If
            If Filtro.CodServicoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_SERVICO <= @CodServicoF ")
                oCmd.Parameters.AddWithValue("@CodServicoF", Filtro.CodServicoF.Value)
            End If
            ' In Visual Basic, Nothing compares equal to String.Empty, so an unset string filter
            ' is skipped, exactly like an empty one.
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value goes to LIKE exactly as given and no wildcards are added. Without % in
                ' the value, the condition matches only the whole column.
                sb.Append(vbTab & "P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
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
            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            If Filtro.Referencia <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.REFERENCIA LIKE @Referencia ")
                oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
            End If
            If Filtro.Telefone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TELEFONE LIKE @Telefone ")
                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The timestamp is written into the SQL text rather than passed as a parameter.
                ' Only rows whose stamp, cast to INT, is strictly greater than the given value are
                ' kept.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
            ' The conditions on CodCidade, CodEstado and CodPais use the aliases C and E. They
            ' work only in queries that have added the BAIRROS/CIDADES/ESTADOS joins.
            If Filtro.CodCidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "C.COD_CIDADE = @CodCidade ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If
            If Filtro.CodEstado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "E.COD_ESTADO = @CodEstado ")
                oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
            End If
            If Filtro.CodPais.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "E.COD_PAIS = @CodPais ")
                oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
            End If
            ' The comma-separated list becomes one parameter per entry, so "1,2" gives
            ' "P.MOTIVOS_CH_PERMITIDOS IN (@MotivoCh0,@MotivoCh1)". A malformed list throws an
            ' ArgumentException from MontaParametrosLista.
            If Filtro.MotivosChPermitidos <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.MOTIVOS_CH_PERMITIDOS IN (")
                MontaParametrosLista(Filtro.MotivosChPermitidos, "MotivoCh", sb, oCmd)
                sb.Append(") ")
            End If
            ' A value of True keeps only services whose code appears in EQUIPES.COD_SERVICO_APOIO.
            ' A value of False or no value adds nothing.
            If Filtro.FiltroEquipes.HasValue AndAlso Filtro.FiltroEquipes.Value Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_SERVICO IN (SELECT DISTINCT COD_SERVICO_APOIO FROM EQUIPES) ")
            End If
            If Filtro.ServicosDisponiveis <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_SERVICO IN (")
                MontaParametrosLista(Filtro.ServicosDisponiveis, "ServicoDisp", sb, oCmd)
                sb.Append(") ")
            End If
            ' A value of True keeps services with a non-empty MOTIVOS_CH_PERMITIDOS. A value of
            ' False negates the whole test, so it keeps rows where that column is NULL or empty.
            If Filtro.PossuiMotivoChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.PossuiMotivoChamado.Value Then
                    sb.Append("NOT")
                End If
                sb.Append(" (P.MOTIVOS_CH_PERMITIDOS IS NOT NULL AND LEN(P.MOTIVOS_CH_PERMITIDOS) > 0 ) ")
            End If
            ' Both sides are wrapped in commas so that only whole entries of the comma-separated
            ' column match. A column "123,456" becomes ",123,456,", which matches "%,456,%" but
            ' not "%,45,%".
            If Filtro.TelefoneAtendimento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" ',' + P.TELEFONE_ATENDIMENTO + ',' LIKE '%,' + @TelefoneAtendimento + ',%' ")
                oCmd.Parameters.AddWithValue("@TelefoneAtendimento", Filtro.TelefoneAtendimento)
            End If
            ' Each colour channel has an exact filter plus inclusive I/F bounds, appended in the
            ' same way as the code ranges above.
            If Filtro.CorR.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_R = @CorR ")
                oCmd.Parameters.AddWithValue("@CorR", Filtro.CorR.Value)
            End If
            If Filtro.CorRI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_R >= @CorRI ")
                oCmd.Parameters.AddWithValue("@CorRI", Filtro.CorRI.Value)
            End If
            If Filtro.CorRF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_R <= @CorRF ")
                oCmd.Parameters.AddWithValue("@CorRF", Filtro.CorRF.Value)
            End If
            If Filtro.CorG.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_G = @CorG ")
                oCmd.Parameters.AddWithValue("@CorG", Filtro.CorG.Value)
            End If
            If Filtro.CorGI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_G >= @CorGI ")
                oCmd.Parameters.AddWithValue("@CorGI", Filtro.CorGI.Value)
            End If
            If Filtro.CorGF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_G <= @CorGF ")
                oCmd.Parameters.AddWithValue("@CorGF", Filtro.CorGF.Value)
            End If
            If Filtro.CorB.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_B = @CorB ")
                oCmd.Parameters.AddWithValue("@CorB", Filtro.CorB.Value)
            End If
            If Filtro.CorBI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_B >= @CorBI ")
                oCmd.Parameters.AddWithValue("@CorBI", Filtro.CorBI.Value)
            End If
            If Filtro.CorBF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COR_B <= @CorBF ")
                oCmd.Parameters.AddWithValue("@CorBF", Filtro.CorBF.Value)
            End If
            ' A value of True keeps services that have at least one row in SERVICOS_APOIO_CIDADES.
            ' A value of False adds NOT and keeps only services that have none.
            If Filtro.CidadeVinculada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.CidadeVinculada Then
                    sb.Append("NOT")
                End If
                sb.Append(vbTab & "P.COD_SERVICO IN (SELECT DISTINCT COD_SERVICO FROM SERVICOS_APOIO_CIDADES) ")
            End If
        End If
    End Sub

    Private Shared Sub MontaParametrosLista(ByVal sLista As String, ByVal sPrefixo As String, ByVal sb As StringBuilder, ByVal oCmd As SqlCommand)
        Dim nPos As Integer = 0
        Dim nItem As Integer = 0
        Do While nPos < sLista.Length
            Do While nPos < sLista.Length AndAlso Char.IsWhiteSpace(sLista(nPos))
                nPos += 1
            Loop
            If nPos >= sLista.Length Then Exit Do
            Dim oValor As Object
            ' Inside quotes, a doubled quote adds one literal quote and a single quote ends the
            ' value. If the text ends before the closing quote, an ArgumentException carrying the
            ' whole list is thrown.
            If sLista(nPos) = "'"c Then
                Dim sbValor As New StringBuilder()
                nPos += 1
                Do
                    If nPos >= sLista.Length Then Throw New ArgumentException(sLista)
                    If sLista(nPos) = "'"c Then
                        If nPos + 1 < sLista.Length AndAlso sLista(nPos + 1) = "'"c Then
                            sbValor.Append("'"c)
                            nPos += 2
                        Else
                            nPos += 1
                            Exit Do
                        End If
                    Else
                        sbValor.Append(sLista(nPos))
                        nPos += 1
                    End If
                Loop
                oValor = sbValor.ToString()
            Else
                ' An unquoted entry runs up to the next comma or the end of the text and must
                ' parse as a Long. An empty entry, as in "1,,2", fails the parse and throws.
                Dim nFim As Integer = sLista.IndexOf(","c, nPos)
                If nFim < 0 Then nFim = sLista.Length
                Dim nNumero As Long
                If Not Long.TryParse(sLista.Substring(nPos, nFim - nPos).Trim(), nNumero) Then Throw New ArgumentException(sLista)
                oValor = nNumero
                nPos = nFim
            End If
            Do While nPos < sLista.Length AndAlso Char.IsWhiteSpace(sLista(nPos))
                nPos += 1
            Loop
            ' After an entry, only a comma or the end of the text may follow, so "'a' 'b'" throws.
            ' A trailing comma is consumed and ends the loop without adding an empty entry.
            If nPos < sLista.Length Then
                If sLista(nPos) <> ","c Then Throw New ArgumentException(sLista)
                nPos += 1
            End If
            ' Names are numbered from 0 with the given prefix. MontaFiltros uses different
            ' prefixes for its two lists so their parameters do not collide.
            Dim sNome As String = String.Format("@{0}{1}", sPrefixo, nItem)
            If nItem > 0 Then sb.Append(",")
            sb.Append(sNome)
            oCmd.Parameters.AddWithValue(sNome, oValor)
            nItem += 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns the common column list for loading a whole record, ending at "FROM SERVICOS_APOIO P
    ''' " with no WHERE, so that callers can append conditions or rewrite the SELECT keyword.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder()
        sb.Append("SELECT" & vbTab & "ATIVO ")
        sb.Append(vbTab & ",COD_BAIRRO ")
        sb.Append(vbTab & ",COD_SERVICO ")
        sb.Append(vbTab & ",ENDERECO ")
        sb.Append(vbTab & ",IGNORAR_VINCULOS_CIDADES ")
        sb.Append(vbTab & ",NOME ")
        sb.Append(vbTab & ",NUMERAL ")
        sb.Append(vbTab & ",REFERENCIA ")
        sb.Append(vbTab & ",TELEFONE ")
        ' The stamp is returned as INT under its own name. CarregaDR can then unbox it as Integer,
        ' and Salva compares it in the same INT form.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append(vbTab & ",MOTIVOS_CH_PERMITIDOS ")
        sb.Append(vbTab & ",P.LOGOTIPO ")
        sb.Append(vbTab & ",TELEFONE_ATENDIMENTO ")
        sb.Append(vbTab & ",COR_R ")
        sb.Append(vbTab & ",COR_G ")
        sb.Append(vbTab & ",COR_B ")
        sb.Append("FROM" & vbTab & "SERVICOS_APOIO P ")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields by column name. NULL text columns become
    ''' String.Empty, NULL numeric and flag columns become Nothing, and a NULL logo becomes Nothing.
    ''' ParametrosSqlCommand maps empty strings back to NULL, so the two directions match.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOServicoApoio)
        If oDR("ATIVO") IsNot DBNull.Value Then
            ' DirectCast to a nullable type requires the column's runtime type to match exactly
            ' (bit to Boolean, int to Integer). A different column type throws
            ' InvalidCastException, which the loading method reports as a load error.
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = DirectCast(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If
        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = DirectCast(oDR("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If
        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CStr(oDR("ENDERECO"))
        Else
            obj._Endereco = String.Empty
        End If
        If oDR("IGNORAR_VINCULOS_CIDADES") IsNot DBNull.Value Then
            obj._IgnorarVinculosCidades = DirectCast(oDR("IGNORAR_VINCULOS_CIDADES"), Boolean?)
        Else
            obj._IgnorarVinculosCidades = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CStr(oDR("NUMERAL"))
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = CStr(oDR("REFERENCIA"))
        Else
            obj._Referencia = String.Empty
        End If
        If oDR("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CStr(oDR("TELEFONE"))
        Else
            obj._Telefone = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("MOTIVOS_CH_PERMITIDOS") IsNot DBNull.Value Then
            obj._MotivosChPermitidos = CStr(oDR("MOTIVOS_CH_PERMITIDOS"))
        Else
            obj._MotivosChPermitidos = String.Empty
        End If
        If oDR("LOGOTIPO") IsNot DBNull.Value Then
            obj._Logotipo = CType(oDR("LOGOTIPO"), Byte())
        Else
            obj._Logotipo = Nothing
        End If
        If oDR("TELEFONE_ATENDIMENTO") IsNot DBNull.Value Then
            obj._TelefoneAtendimento = CStr(oDR("TELEFONE_ATENDIMENTO"))
        Else
            obj._TelefoneAtendimento = String.Empty
        End If
        If oDR("COR_R") IsNot DBNull.Value Then
            obj._CorR = DirectCast(oDR("COR_R"), Integer?)
        Else
            obj._CorR = Nothing
        End If
        If oDR("COR_G") IsNot DBNull.Value Then
            obj._CorG = DirectCast(oDR("COR_G"), Integer?)
        Else
            obj._CorG = Nothing
        End If
        If oDR("COR_B") IsNot DBNull.Value Then
            obj._CorB = DirectCast(oDR("COR_B"), Integer?)
        Else
            obj._CorB = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts the row when obj has no code and otherwise updates it with a stamp check. It then
    ''' mirrors the same values into the copy table and stores the new stamp (and, on insert, the
    ''' new code) in obj.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOServicoApoio, Optional ByVal Trans As Object = Nothing)
        Dim bInclusao As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        ' Records whether the transaction belongs to the caller. Only a transaction opened here is
        ' committed, rolled back or disposed by this method.
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction()
            End If
            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                If DBControl.UtilizarLinkServer Then
                    ' With XACT_ABORT ON, a run-time error aborts the whole transaction, which
                    ' writes through a linked server need in order to stay atomic.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sb = New StringBuilder()
                Dim sTabela As String
                With oCmd
                    ' The presence of a code decides insert versus update, so a new object must
                    ' have no code before its first save.
                    If Not obj._CodServico.HasValue Then
                        bInclusao = True
                        sb.Append("INSERT INTO SERVICOS_APOIO( ")
                        sb.Append(vbTab & "ATIVO ")
                        sb.Append(vbTab & ",COD_BAIRRO ")
                        sb.Append(vbTab & ",ENDERECO ")
                        sb.Append(vbTab & ",IGNORAR_VINCULOS_CIDADES ")
                        sb.Append(vbTab & ",NOME ")
                        sb.Append(vbTab & ",NUMERAL ")
                        sb.Append(vbTab & ",REFERENCIA ")
                        sb.Append(vbTab & ",TELEFONE ")
                        sb.Append(vbTab & ",MOTIVOS_CH_PERMITIDOS ")
                        sb.Append(vbTab & ",LOGOTIPO ")
                        sb.Append(vbTab & ",TELEFONE_ATENDIMENTO ")
                        sb.Append(vbTab & ",COR_R ")
                        sb.Append(vbTab & ",COR_G ")
                        sb.Append(vbTab & ",COR_B ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@ATIVO ")
                        sb.Append(vbTab & ",@COD_BAIRRO ")
                        sb.Append(vbTab & ",@ENDERECO ")
                        sb.Append(vbTab & ",@IGNORAR_VINCULOS_CIDADES ")
                        sb.Append(vbTab & ",@NOME ")
                        sb.Append(vbTab & ",@NUMERAL ")
                        sb.Append(vbTab & ",@REFERENCIA ")
                        sb.Append(vbTab & ",@TELEFONE ")
                        sb.Append(vbTab & ",@MOTIVOS_CH_PERMITIDOS ")
                        sb.Append(vbTab & ",@LOGOTIPO ")
                        sb.Append(vbTab & ",@TELEFONE_ATENDIMENTO ")
                        sb.Append(vbTab & ",@COR_R ")
                        sb.Append(vbTab & ",@COR_G ")
                        sb.Append(vbTab & ",@COR_B ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE SERVICOS_APOIO SET ")
                        sb.Append(vbTab & "ATIVO = @ATIVO ")
                        sb.Append(vbTab & ",COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append(vbTab & ",ENDERECO = @ENDERECO ")
                        sb.Append(vbTab & ",IGNORAR_VINCULOS_CIDADES = @IGNORAR_VINCULOS_CIDADES ")
                        sb.Append(vbTab & ",NOME = @NOME ")
                        sb.Append(vbTab & ",NUMERAL = @NUMERAL ")
                        sb.Append(vbTab & ",REFERENCIA = @REFERENCIA ")
                        sb.Append(vbTab & ",TELEFONE = @TELEFONE ")
                        sb.Append(vbTab & ",MOTIVOS_CH_PERMITIDOS = @MOTIVOS_CH_PERMITIDOS ")
                        sb.Append(vbTab & ",LOGOTIPO = @LOGOTIPO ")
                        sb.Append(vbTab & ",TELEFONE_ATENDIMENTO = @TELEFONE_ATENDIMENTO ")
                        sb.Append(vbTab & ",COR_R = @COR_R ")
                        sb.Append(vbTab & ",COR_G = @COR_G ")
                        sb.Append(vbTab & ",COR_B = @COR_B ")
                        sb.Append("WHERE" & vbTab & "COD_SERVICO = @COD_SERVICO ")
                        ' Optimistic concurrency: the row is updated only while its TSTAMP
                        ' still equals the value read at load time. SqlSelect returns TSTAMP
                        ' as INT, and it is compared in that form here. The
                        ' new TSTAMP is read back after the write.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' @COD_SERVICO is added only when obj has a code, so the insert statement does
                    ' not receive it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sb.ToString()
                    ' Zero affected rows on an update means the stamp no longer matches or the
                    ' code no longer exists. The data-changed error is recorded, an owned
                    ' transaction is rolled back, and Exit Try goes straight to Finally.
                    If .ExecuteNonQuery() = 0 Then
                        oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSERVICOS_APOIOSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' Reading back the stamp lets the next Salva on this object pass the
                    ' concurrency check. After an insert, the new row is located by @@IDENTITY,
                    ' the last identity value created in this session.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SERVICOS_APOIO WHERE COD_SERVICO = " & If(bInclusao, "@@IDENTITY", "@COD_SERVICO")
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With
                If DBControl.UtilizarLinkServer Then
                    ' When the linked-server setting is on, the copy table is addressed through
                    ' SAPH_Historico; otherwise it is addressed directly in the database named by
                    ' DBControl.UserDW.
                    sTabela = String.Format("SAPH_Historico.{0}.dbo.SERVICOS_APOIO", DBControl.UserDW)
                Else
                    sTabela = String.Format("{0}.dbo.SERVICOS_APOIO", DBControl.UserDW)
                End If
                sb = New StringBuilder()
                If bInclusao Then
                    ' The parameters are cleared before the identity is read. The new code is
                    ' stored in obj so that the second ParametrosSqlCommand call adds
                    ' @COD_SERVICO.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodServico = CInt(oCmd.ExecuteScalar())
                    ' The copy receives COD_SERVICO explicitly, so its row carries the same code
                    ' as the main table.
                    sb.Append(String.Format("INSERT INTO {0}(ATIVO, COD_BAIRRO, COD_SERVICO, ENDERECO, IGNORAR_VINCULOS_CIDADES, NOME, NUMERAL, REFERENCIA, TELEFONE, MOTIVOS_CH_PERMITIDOS, LOGOTIPO, TELEFONE_ATENDIMENTO, COR_R, COR_G, COR_B ", sTabela))
                    sb.Append(") VALUES ( ")
                    sb.Append(vbTab & "@ATIVO ")
                    sb.Append(vbTab & ",@COD_BAIRRO ")
                    sb.Append(vbTab & ",@COD_SERVICO ")
                    sb.Append(vbTab & ",@ENDERECO ")
                    sb.Append(vbTab & ",@IGNORAR_VINCULOS_CIDADES ")
                    sb.Append(vbTab & ",@NOME ")
                    sb.Append(vbTab & ",@NUMERAL ")
                    sb.Append(vbTab & ",@REFERENCIA ")
                    sb.Append(vbTab & ",@TELEFONE ")
                    sb.Append(vbTab & ",@MOTIVOS_CH_PERMITIDOS ")
                    sb.Append(vbTab & ",@LOGOTIPO ")
                    sb.Append(vbTab & ",@TELEFONE_ATENDIMENTO ")
                    sb.Append(vbTab & ",@COR_R ")
                    sb.Append(vbTab & ",@COR_G ")
                    sb.Append(vbTab & ",@COR_B ")
                    sb.Append(") ")
                Else
                    ' Clearing the parameters also removes @TSTAMP; the copy-table update matches
                    ' on the code alone and has no stamp check.
                    oCmd.Parameters.Clear()
                    sb.Append(String.Format("UPDATE {0} SET ", sTabela))
                    sb.Append(vbTab & "ATIVO = @ATIVO ")
                    sb.Append(vbTab & ",COD_BAIRRO = @COD_BAIRRO ")
                    sb.Append(vbTab & ",ENDERECO = @ENDERECO ")
                    sb.Append(vbTab & ",IGNORAR_VINCULOS_CIDADES = @IGNORAR_VINCULOS_CIDADES ")
                    sb.Append(vbTab & ",NOME = @NOME ")
                    sb.Append(vbTab & ",NUMERAL = @NUMERAL ")
                    sb.Append(vbTab & ",REFERENCIA = @REFERENCIA ")
                    sb.Append(vbTab & ",TELEFONE = @TELEFONE ")
                    sb.Append(vbTab & ",MOTIVOS_CH_PERMITIDOS = @MOTIVOS_CH_PERMITIDOS ")
                    sb.Append(vbTab & ",LOGOTIPO = @LOGOTIPO ")
                    sb.Append(vbTab & ",TELEFONE_ATENDIMENTO = @TELEFONE_ATENDIMENTO ")
                    sb.Append(vbTab & ",COR_R = @COR_R ")
                    sb.Append(vbTab & ",COR_G = @COR_G ")
                    sb.Append(vbTab & ",COR_B = @COR_B ")
                    sb.Append("WHERE" & vbTab & "COD_SERVICO = @COD_SERVICO ")
                End If
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sb.ToString()
                ' If the copy table has no matching row, the save fails with the same data-changed
                ' error and an owned transaction is rolled back, so the main-table change is
                ' undone too.
                If oCmd.ExecuteNonQuery() = 0 Then
                    oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSERVICOS_APOIOSingular")))
                    If Not bTransExterna Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A duplicate-key error is reported as a repeated name. Any other SQL error is
            ' reported as a generic save error.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErro = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSERVICOS_APOIOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmServicosApoiosColNOME"))), ex)
            Else
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already ended, so no rollback is
                ' attempted on it.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally, which releases the connection and clears a failed
            ' insert's code.
            Throw oErro
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErro
        Finally
            ' Clearing the code after a failed insert makes the next Salva attempt an insert again
            ' rather than an update of a row that was never committed.
            If bInclusao AndAlso oErro IsNot Nothing Then
                obj._CodServico = Nothing
            End If
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached only through the Exit Try paths, where the error was recorded without being
        ' thrown.
        If oErro IsNot Nothing Then
            Throw oErro
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row from the main table and then from the copy table in one transaction. The
    ''' error is thrown only after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOServicoApoio, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction()
            End If
            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    sb = New StringBuilder()
                    sb.Append("DELETE FROM SERVICOS_APOIO ")
                    sb.Append("WHERE" & vbTab & "COD_SERVICO = @COD_SERVICO ")
                    ' An object with no code fails here with InvalidOperationException, which the
                    ' general catch reports as a removal error.
                    .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                    .CommandText = sb.ToString()
                    ' The affected-row count is not checked, so removing a code that has no row
                    ' completes without error.
                    .ExecuteNonQuery()
                    sb = New StringBuilder()
                    If DBControl.UtilizarLinkServer Then
                        ' The copy-table delete writes the integer code directly into the SQL
                        ' text.
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_SERVICO = {0} ", obj._CodServico.Value, String.Format("SAPH_Historico.{0}.dbo.SERVICOS_APOIO", DBControl.UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_SERVICO = {0} ", obj._CodServico.Value, String.Format("{0}.dbo.SERVICOS_APOIO", DBControl.UserDW)))
                    End If
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error gets its own message. Every other SQL failure is reported as a
            ' generic removal error.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            Else
                oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSERVICOS_APOIOSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOServicoApoio)
        With oCmd
            If obj._CodServico.HasValue Then
                .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                ' For a NULL, the parameter is added with the column's SQL type and DBNull, so the
                ' NULL goes out with the column's type.
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters("@COD_BAIRRO").Value = DBNull.Value
            End If
            ' An empty string is saved as NULL. Combined with CarregaDR, this means an empty text
            ' value and a NULL cannot be told apart after a save and reload.
            If obj._Endereco <> String.Empty Then
                .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
            Else
                .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                .Parameters("@ENDERECO").Value = DBNull.Value
            End If
            If obj._IgnorarVinculosCidades.HasValue Then
                .Parameters.AddWithValue("@IGNORAR_VINCULOS_CIDADES", obj._IgnorarVinculosCidades.Value)
            Else
                .Parameters.Add("@IGNORAR_VINCULOS_CIDADES", SqlDbType.Bit)
                .Parameters("@IGNORAR_VINCULOS_CIDADES").Value = DBNull.Value
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Numeral <> String.Empty Then
                .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
            Else
                .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                .Parameters("@NUMERAL").Value = DBNull.Value
            End If
            If obj._Referencia <> String.Empty Then
                .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
            Else
                .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                .Parameters("@REFERENCIA").Value = DBNull.Value
            End If
            If obj._Telefone <> String.Empty Then
                .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
            Else
                .Parameters.Add("@TELEFONE", SqlDbType.VarChar)
                .Parameters("@TELEFONE").Value = DBNull.Value
            End If
            If obj._MotivosChPermitidos <> String.Empty Then
                .Parameters.AddWithValue("@MOTIVOS_CH_PERMITIDOS", obj._MotivosChPermitidos)
            Else
                .Parameters.Add("@MOTIVOS_CH_PERMITIDOS", SqlDbType.VarChar)
                .Parameters("@MOTIVOS_CH_PERMITIDOS").Value = DBNull.Value
            End If
            If obj._Logotipo IsNot Nothing Then
                .Parameters.AddWithValue("@LOGOTIPO", obj._Logotipo)
            Else
                .Parameters.Add("@LOGOTIPO", SqlDbType.Image)
                .Parameters("@LOGOTIPO").Value = DBNull.Value
            End If
            If obj._TelefoneAtendimento <> String.Empty Then
                .Parameters.AddWithValue("@TELEFONE_ATENDIMENTO", obj._TelefoneAtendimento)
            Else
                .Parameters.Add("@TELEFONE_ATENDIMENTO", SqlDbType.VarChar)
                .Parameters("@TELEFONE_ATENDIMENTO").Value = DBNull.Value
            End If
            If obj._CorR.HasValue Then
                .Parameters.AddWithValue("@COR_R", obj._CorR.Value)
            Else
                .Parameters.Add("@COR_R", SqlDbType.Int)
                .Parameters("@COR_R").Value = DBNull.Value
            End If
            If obj._CorG.HasValue Then
                .Parameters.AddWithValue("@COR_G", obj._CorG.Value)
            Else
                .Parameters.Add("@COR_G", SqlDbType.Int)
                .Parameters("@COR_G").Value = DBNull.Value
            End If
            If obj._CorB.HasValue Then
                .Parameters.AddWithValue("@COR_B", obj._CorB.Value)
            Else
                .Parameters.Add("@COR_B", SqlDbType.Int)
                .Parameters("@COR_B").Value = DBNull.Value
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads every service that matches the filter as a full business object and returns them as an
    ''' array, which is empty when nothing matches. No ORDER BY is added, so SQL Server does not
    ''' guarantee the order of rows, including which rows a TOP limit keeps.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroServicoApoio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOServicoApoio()
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oErro As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arrServicos As New ArrayList()
        Dim oServico As BOServicoApoio

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Singular: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' The rewrite happens before MontaFiltros, so only the one SELECT from
                    ' SqlSelect receives the limit and any subqueries added later do not. For
                    ' example, 10 gives "SELECT TOP 10\tATIVO".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                ' SqlSelect adds no joins, so this query has no C or E alias for the city, state
                ' or country filters to refer to.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    oServico = New BOServicoApoio()
                    CarregaDR(oDR, oServico)
                    arrServicos.Add(oServico)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oErro = New ApplicationException("Erro durante a carga do array de serviços de apoio.", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If oErro IsNot Nothing Then
            Throw oErro
        End If
        ' The ArrayList is converted to a typed array of BOServicoApoio; ToArray needs the element
        ' type to do this.
        Return CType(arrServicos.ToArray(GetType(BOServicoApoio)), BOServicoApoio())
    End Function

End Class
