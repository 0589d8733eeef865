' Reads and writes rows of the PARAMETROS table through parameterised SQL Server commands, mapping
' each row to and from BOParametro. The single-row and array loaders start from the shared column
' list in SqlSelect, add a WHERE clause, and pass each row read to CarregaDR, which fills the
' object by column name. The list loaders instead fill any object exposing an Items collection
' with ListItem text/value pairs. Salva inserts or updates, rejecting an update whose stored
' TSTAMP no longer matches the one held in the object, then refreshes the key and TSTAMP, so an
' object must be loaded or saved before it can be updated. Every public method either borrows the
' connection of a caller's transaction or opens its own, and in the second case releases it before
' rethrowing any wrapped error.
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
Imports System.Text

''' <summary>
''' Every member is Shared. Each public method takes an optional Trans, typed Object and used
''' late-bound, so a caller can pass a SqlTransaction to run the work inside its own unit; the
''' method then never opens, commits, rolls back or releases that connection.
''' </summary>
Public Class DBParametro

#Region "-- Carregamento da classe--"
    ''' <summary>
    ''' Loads the row whose key is CodParametro into obj and returns True, or returns False and
    ''' leaves obj untouched when no row matches. obj must already exist, because its CurrentDB
    ''' picks the database when no transaction is given. Only the first row read is used.
    ''' </summary>
    Public Overloads Shared Function CarregaPK(ByRef obj As BOParametro, ByVal CodParametro As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Defaults to not found; only a successful Read below turns it True.
        CarregaPK = False
        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            Try
                ' A connection failure is rethrown at once, outside the main Try, since nothing is
                ' open yet that would need releasing.
                Cnx = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            ' Trans is Object, so Connection is resolved late-bound at run time; the value must be
            ' a SqlTransaction for this and the CType below to work.
            Cnx = Trans.Connection
        End If

        Try
            ' Carrega o comando a ser executado
            sb = New StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends with "FROM PARAMETROS " and a trailing space, so the WHERE clause can
            ' be appended directly.
            sb.Append("WHERE  COD_PARAMETRO = @COD_PARAMETRO ")

            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand(sb.ToString, Cnx)
                oCmd.Parameters.AddWithValue("@COD_PARAMETRO", CodParametro)

                ' Processa o Comando
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                ' The caller's transaction was attached to the command first, because SqlClient
                ' refuses to execute a command without it on a connection that has a pending local
                ' transaction.
                dr = oCmd.ExecuteReader()
                ' Carrega a classe com os dados do Banco
                If dr.Read() Then
                    CarregaPK = True
                    ' CarregaDR overwrites every mapped field of obj, including the ones that come
                    ' back NULL.
                    CarregaDR(dr, obj)
                End If
                ' Fecha o Objeto de Consulta
                dr.Close()
            End Using

        Catch ex As Exception
            ' The error is kept rather than thrown here, so the connection release below always
            ' runs first. dr may still be Nothing at this point if ExecuteReader itself failed.
            FechaDataReader(dr)
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)
        End Try
        ' Devolve a conexao
        If Trans Is Nothing Then
            ' Only a connection this method opened is released; a transaction's connection stays
            ' with the caller.
            ReleaseDBConnection(Cnx)
        End If

        If Not appEx Is Nothing Then
            ' Rethrown only after the connection has been handed back.
            Throw appEx
        End If
    End Function

    ''' <summary>
    ''' Loads into obj the row for a parameter type and a central, returning True when one is found
    ''' and False otherwise, with the same connection and error handling as CarregaPK.
    ''' </summary>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BOParametro, ByVal TipoParam As EVTADOR.eParametros, ByVal nCodCentral As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        CarregaAK1 = False
        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            Try
                Cnx = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            Cnx = Trans.Connection
        End If

        Try
            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                ' Carrega o comando a ser executado
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  TIPO_PARAMETRO = @TIPO_PARAMETRO ")
                ' The enum is sent as its Int32 value, the form in which TIPO_PARAMETRO is stored
                ' and later read back into _TipoParametro.
                oCmd.Parameters.AddWithValue("@TIPO_PARAMETRO", CInt(TipoParam))

                ' Nothing selects the general row with COD_CENTRAL IS NULL, because "= NULL" never
                ' matches in SQL. For example, nCodCentral = 7 instead appends "AND COD_CENTRAL =
                ' @COD_CENTRAL" with 7 bound.
                If nCodCentral Is Nothing Then
                    sb.Append(" AND COD_CENTRAL IS NULL ")
                Else
                    sb.Append(" AND COD_CENTRAL = @COD_CENTRAL ")
                    oCmd.Parameters.AddWithValue("@COD_CENTRAL", nCodCentral.Value)
                End If
                ' The text is assigned only after every conditional clause has been appended,
                ' because it depends on which branch ran.
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Cnx

                ' Processa o Comando
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                ' Carrega a classe com os dados do Banco
                If dr.Read() Then
                    CarregaAK1 = True
                    CarregaDR(dr, obj)
                End If
                ' Fecha o Objeto de Consulta
                dr.Close()
                ' Once closed, dr is cleared, so the catch only passes FechaDataReader a reader
                ' that may still be open.
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)
        End Try
        ' Devolve a conexao
        If Trans Is Nothing Then
            ReleaseDBConnection(Cnx)
        End If

        If Not appEx Is Nothing Then
            Throw appEx
        End If
    End Function

    ''' <summary>
    ''' Fills oList with parameters, using NOME as text and COD_PARAMETRO as value. It can filter by
    ''' type and central, excludes the keys listed in oExceptionList, and returns at most nMaxReg
    ''' rows when nMaxReg is positive. Both list arguments are used late-bound through Items.
    ''' Without a transaction it always reads Producao.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal FiltroTipoParametro As Nullable(Of eParametros), ByVal FiltroCodCentral As Nullable(Of Int32), ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        ' Records whether WHERE has been written, so each later filter joins with AND instead. For
        ' example, a type plus central 4 gives "WHERE TIPO_PARAMETRO = @TIPO_PARAMETRO AND
        ' COD_CENTRAL = @COD_CENTRAL".
        Dim HasWhere As Boolean = False

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            Try
                Cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            Cnx = Trans.Connection
        End If

        Try
            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                ' Carrega o comando a ser executado
                sb = New StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' nMaxReg is an Int32, so only digits reach the statement text; a value of
                    ' zero or below adds no TOP and returns every row.
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_PARAMETRO, NOME ")
                sb.Append("FROM	PARAMETROS ")
                ' A Nothing type adds no type filter at all.
                If Not FiltroTipoParametro Is Nothing Then
                    If Not HasWhere Then
                        sb.Append(" WHERE ")
                        HasWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	TIPO_PARAMETRO = @TIPO_PARAMETRO ")
                    oCmd.Parameters.AddWithValue("@TIPO_PARAMETRO", FiltroTipoParametro.Value)
                End If

                If Not FiltroCodCentral Is Nothing Then
                    If Not HasWhere Then
                        sb.Append(" WHERE ")
                        HasWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Here Nothing means no central filter, and 0 stands for the general rows with
                    ' COD_CENTRAL IS NULL. This differs from CarregaAK1, where Nothing is the
                    ' general case.
                    If FiltroCodCentral.Value = 0 Then
                        sb.Append("	COD_CENTRAL IS NULL ")
                    Else
                        sb.Append("	COD_CENTRAL = @COD_CENTRAL ")
                        oCmd.Parameters.AddWithValue("@COD_CENTRAL", FiltroCodCentral.Value)
                    End If
                End If

                If Not (oExceptionList Is Nothing) Then
                    ' An empty exception list adds no clause, because "NOT IN ( )" with nothing
                    ' inside is invalid SQL.
                    If oExceptionList.Items.Count > 0 Then
                        If Not HasWhere Then
                            sb.Append(" WHERE ")
                            HasWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" COD_PARAMETRO NOT IN ( ")
                        Dim sbVal As New StringBuilder
                        Dim nExc As Int32 = 0
                        ' Each item's Value becomes its own numbered parameter, keeping values out
                        ' of the text. For example, two items give "COD_PARAMETRO NOT IN (
                        ' @EXC0,@EXC1 )".
                        For Each li As ListItem In oExceptionList.Items
                            If sbVal.Length > 0 Then sbVal.Append(",")
                            sbVal.Append("@EXC" & nExc.ToString)
                            oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, li.Value)
                            nExc += 1
                        Next
                        sb.Append(sbVal.ToString)
                        sb.Append(" ) ")
                    End If
                End If
                ' Sorts by the second selected column, NOME, so this must change if the select
                ' list is reordered.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Cnx

                ' Processa o Comando
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                ' Carrega a classe com os dados do Banco
                oList.Items.Clear()
                ' The items were cleared just above, after ExecuteReader succeeded, so a failing
                ' query leaves the previous entries in place. Each row adds NOME as text and
                ' COD_PARAMETRO converted to a string as value.
                Do While dr.Read
                    ' usa a add do ArrayList
                    oList.Items.Add(New ListItem(dr.Item(1).ToString(), CType(dr.Item(0), String)))
                Loop
                ' Fecha o Objeto de Consulta
                dr.Close()
                dr = Nothing

            End Using
        Catch ex As Exception
            ' As in the other loaders, the error waits until the connection has been released.
            FechaDataReader(dr)
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROSSingular")), ex)
        End Try
        ' Devolve a conexao
        If Trans Is Nothing Then
            ReleaseDBConnection(Cnx)
        End If

        If Not appEx Is Nothing Then
            Throw appEx
        End If

    End Sub

    ''' <summary>
    ''' Fills oList with the general parameters, those with no central. Each gets one ListItem with
    ''' NOME as text and TIPO_PARAMETRO, not the row key, as value, sorted by NOME. Without a
    ''' transaction it always reads Producao.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaPadrao(ByVal oList As Object, Optional ByVal Trans As Object = Nothing)
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            Try
                Cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            Cnx = Trans.Connection
        End If

        Try
            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                ' Carrega o comando a ser executado
                sb = New StringBuilder
                sb.Append("SELECT   TIPO_PARAMETRO, NOME ")
                sb.Append("FROM	    PARAMETROS ")
                ' Only general rows are listed. The central-specific rows that TornarPadrao
                ' deletes never appear here.
                sb.Append("WHERE    COD_CENTRAL IS NULL ")
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Cnx

                ' Processa o Comando
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                ' Carrega a classe com os dados do Banco
                oList.Items.Clear()
                ' The value here is the type, so a selected item maps back to a TIPO_PARAMETRO
                ' rather than to one particular row.
                Do While dr.Read
                    ' usa a add do ArrayList
                    oList.Items.Add(New ListItem(dr.Item(1).ToString(), CType(dr.Item(0), String)))
                Loop
                ' Fecha o Objeto de Consulta
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            ' The message uses list wording with the plural table name, unlike the single-row
            ' loaders.
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROSPlural")), ex)
        End Try
        ' Devolve a conexao
        If Trans Is Nothing Then
            ReleaseDBConnection(Cnx)
        End If

        If Not appEx Is Nothing Then
            Throw appEx
        End If

    End Sub

    ''' <summary>
    ''' Returns every matching parameter as a fully loaded BOParametro in reader order, at most
    ''' nMaxReg of them when nMaxReg is positive. UseDB only picks the database when no transaction
    ''' is given. Rows build up in an ArrayList that becomes a typed array only after success, so an
    ''' error throws instead of returning part of the rows, and no rows gives an empty array.
    ''' </summary>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroParametro, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametro()
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim HasWhere As Boolean = False
        Dim al As New ArrayList
        Dim obj As BOParametro

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            Try
                Cnx = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                ' Uses a literal message text here and for the load error below, instead of the
                ' formatted messages of the other methods.
                Throw New ApplicationException("Parametros: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Cnx = Trans.Connection
        End If

        Try
            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                ' Carrega o comando a ser executado
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Replace rewrites every "SELECT" in the builder, and the base text contains
                ' exactly one. For example, nMaxReg = 50 gives "SELECT TOP 50 COD_CENTRAL ...".
                ' This must run before any filter text is appended, or that text would be
                ' rewritten too.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sb, oCmd, HasWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Cnx

                ' Processa o Comando
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader()
                Do While dr.Read
                    ' A fresh instance is needed for each row, because CarregaDR writes into the
                    ' object it is given.
                    obj = New BOParametro
                    CarregaDR(dr, obj)
                    ' usa a add do ArrayList
                    al.Add(obj)
                Loop
                ' Fecha o Objeto de Consulta
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            appEx = New ApplicationException("Erro durante a carga do array de parametros. ", ex)
        End Try
        ' Devolve a conexao
        If Trans Is Nothing Then
            ReleaseDBConnection(Cnx)
        End If

        If Not appEx Is Nothing Then
            Throw appEx
        End If
        ' ToArray with the element type already builds a BOParametro array; CType only narrows the
        ' Array it returns.
        CarregaArray = CType(al.ToArray(GetType(BOParametro)), BOParametro())

    End Function
#End Region

#Region "-- Métodos de Apoio --"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroParametro, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    End Sub

    ''' <summary>
    ''' Builds the shared "SELECT ... FROM PARAMETROS " text, with no WHERE and a trailing space so
    ''' callers can append clauses. CarregaDR reads these columns by name, so a column added here
    ''' must also be mapped there.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_CENTRAL ")
        sb.Append("	,COD_PARAMETRO ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,ESPECIFICO ")
        sb.Append("	,LIMITE_CHARS ")
        sb.Append("	,NOME ")
        sb.Append("	,TIPO_PARAMETRO ")
        sb.Append("	,TIPO_VALOR ")
        sb.Append("	,VALOR_BIT ")
        sb.Append("	,VALOR_DATE ")
        sb.Append("	,VALOR_INT ")
        sb.Append("	,VALOR_STRING ")
        sb.Append("	,VALOR_TEXT ")
        sb.Append("	,VALOR_IMAGE ")
        ' TSTAMP is cast to INT so BOParametro can hold it as an Int32. Salva compares it
        ' with the stored row version cast to INT the same way.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PARAMETROS ")

        SqlSelect = sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name. DBNull becomes Nothing for
    ''' nullable values and for the byte array, and String.Empty for the four text columns. Salva
    ''' writes an empty string back as NULL, so a NULL text column survives a load followed by a
    ''' save.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOParametro)

        If oDR.Item("COD_CENTRAL") IsNot DBNull.Value Then
            obj._CodCentral = CType(oDR.Item("COD_CENTRAL"), Nullable(Of Int32))
        Else
            obj._CodCentral = Nothing
        End If
        If oDR.Item("COD_PARAMETRO") IsNot DBNull.Value Then
            obj._CodParametro = CType(oDR.Item("COD_PARAMETRO"), Nullable(Of Int32))
        Else
            obj._CodParametro = Nothing
        End If
        If oDR.Item("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR.Item("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If
        If oDR.Item("ESPECIFICO") IsNot DBNull.Value Then
            obj._Especifico = CType(oDR.Item("ESPECIFICO"), Nullable(Of Boolean))
        Else
            obj._Especifico = Nothing
        End If
        If oDR.Item("LIMITE_CHARS") IsNot DBNull.Value Then
            obj._LimiteChars = CType(oDR.Item("LIMITE_CHARS"), Nullable(Of Int32))
        Else
            obj._LimiteChars = Nothing
        End If
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR.Item("TIPO_PARAMETRO") IsNot DBNull.Value Then
            obj._TipoParametro = CType(oDR.Item("TIPO_PARAMETRO"), Nullable(Of Int32))
        Else
            obj._TipoParametro = Nothing
        End If
        If oDR.Item("TIPO_VALOR") IsNot DBNull.Value Then
            obj._TipoValor = CType(oDR.Item("TIPO_VALOR"), Nullable(Of Int32))
        Else
            obj._TipoValor = Nothing
        End If
        If oDR.Item("VALOR_BIT") IsNot DBNull.Value Then
            obj._ValorBit = CType(oDR.Item("VALOR_BIT"), Nullable(Of Boolean))
        Else
            obj._ValorBit = Nothing
        End If
        If oDR.Item("VALOR_DATE") IsNot DBNull.Value Then
            obj._ValorDate = CType(oDR.Item("VALOR_DATE"), Nullable(Of DateTime))
        Else
            obj._ValorDate = Nothing
        End If
        If oDR.Item("VALOR_INT") IsNot DBNull.Value Then
            obj._ValorInt = CType(oDR.Item("VALOR_INT"), Nullable(Of Int32))
        Else
            obj._ValorInt = Nothing
        End If
        If oDR.Item("VALOR_STRING") IsNot DBNull.Value Then
            obj._ValorString = CType(oDR.Item("VALOR_STRING"), String)
        Else
            obj._ValorString = String.Empty
        End If
        If oDR.Item("VALOR_TEXT") IsNot DBNull.Value Then
            obj._ValorText = CType(oDR.Item("VALOR_TEXT"), String)
        Else
            obj._ValorText = String.Empty
        End If
        If oDR.Item("VALOR_IMAGE") IsNot DBNull.Value Then
            ' Stays Nothing, not an empty array, when the column is NULL, which matches Salva's
            ' Nothing check for VALOR_IMAGE.
            obj._ValorImage = CType(oDR.Item("VALOR_IMAGE"), Byte())
        Else
            obj._ValorImage = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            ' TSTAMP arrives as INT because of the CAST in SqlSelect, so it fits the Int32 field
            ' that Salva later compares.
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Nullable(Of Int32))
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region

#Region "-- Métodos de atualização --"
    ''' <summary>
    ''' Inserts obj when _CodParametro is Nothing, and otherwise updates its row only while the
    ''' stored TSTAMP still equals obj._Tstamp. It then reads back the key and the new TSTAMP into
    ''' obj. Every column is written, so a field left Nothing or empty overwrites its column with
    ''' NULL. Without a caller transaction the work runs in its own, committed on success and rolled
    ''' back on any failure.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOParametro, Optional ByVal Trans As Object = Nothing)
        Dim InsMode As Boolean
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        ' True when the caller owns the transaction. It decides below who commits, rolls back and
        ' releases the connection.
        Dim fTrans As Boolean

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            fTrans = False
            Try
                Cnx = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            fTrans = True
            Cnx = Trans.Connection
        End If

        Try
            If Not fTrans Then
                ' Its own transaction covers both the write and the follow-up SELECTs, so they see
                ' the uncommitted row.
                Trans = Cnx.BeginTransaction
            End If

            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                oCmd.Connection = Cnx
                oCmd.Transaction = CType(Trans, SqlTransaction)

                ' Carrega o comando a ser executado
                sb = New StringBuilder
                With oCmd
                    ' A Nothing key marks a new row. Once a load or insert has set the key, every
                    ' later save is an update.
                    If obj._CodParametro Is Nothing Then
                        InsMode = True
                        sb.Append("INSERT INTO PARAMETROS( ")
                        sb.Append("	COD_CENTRAL ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append("	,ESPECIFICO ")
                        sb.Append("	,LIMITE_CHARS ")
                        sb.Append("	,NOME ")
                        sb.Append("	,TIPO_PARAMETRO ")
                        sb.Append("	,TIPO_VALOR ")
                        sb.Append("	,VALOR_BIT ")
                        sb.Append("	,VALOR_DATE ")
                        sb.Append("	,VALOR_INT ")
                        sb.Append("	,VALOR_STRING ")
                        sb.Append("	,VALOR_TEXT ")
                        sb.Append("	,VALOR_IMAGE ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CENTRAL ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append("	,@ESPECIFICO ")
                        sb.Append("	,@LIMITE_CHARS ")
                        sb.Append("	,@NOME ")
                        sb.Append("	,@TIPO_PARAMETRO ")
                        sb.Append("	,@TIPO_VALOR ")
                        sb.Append("	,@VALOR_BIT ")
                        sb.Append("	,@VALOR_DATE ")
                        sb.Append("	,@VALOR_INT ")
                        sb.Append("	,@VALOR_STRING ")
                        sb.Append("	,@VALOR_TEXT ")
                        sb.Append("	,@VALOR_IMAGE ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE PARAMETROS SET ")
                        sb.Append("	COD_CENTRAL = @COD_CENTRAL ")
                        sb.Append("	,DESCRICAO = @DESCRICAO ")
                        sb.Append("	,ESPECIFICO = @ESPECIFICO ")
                        sb.Append("	,LIMITE_CHARS = @LIMITE_CHARS ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
                        sb.Append("	,TIPO_VALOR = @TIPO_VALOR ")
                        sb.Append("	,VALOR_BIT = @VALOR_BIT ")
                        sb.Append("	,VALOR_DATE = @VALOR_DATE ")
                        sb.Append("	,VALOR_INT = @VALOR_INT ")
                        sb.Append("	,VALOR_STRING = @VALOR_STRING ")
                        sb.Append("	,VALOR_TEXT = @VALOR_TEXT ")
                        sb.Append("	,VALOR_IMAGE = @VALOR_IMAGE ")
                        sb.Append("WHERE	COD_PARAMETRO = @COD_PARAMETRO ")
                        .Parameters.AddWithValue("@COD_PARAMETRO", obj._CodParametro.Value)
                        ' If the row was changed or deleted since obj was loaded, no row matches
                        ' this condition, and the zero affected count below reports it.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If Not (obj._CodCentral Is Nothing) Then
                        .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                    Else
                        ' A NULL parameter gets its SqlDbType stated, so the server receives a
                        ' NULL typed for the column (Image for VALOR_IMAGE, for example) rather
                        ' than one the provider would have to infer.
                        .Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
                        .Parameters("@COD_CENTRAL").Value = DBNull.Value
                    End If

                    ' VB's <> treats Nothing as equal to String.Empty, so both Nothing and "" are
                    ' stored as NULL; NOME and VALOR_STRING follow the same rule.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    If Not (obj._Especifico Is Nothing) Then
                        .Parameters.AddWithValue("@ESPECIFICO", obj._Especifico.Value)
                    Else
                        .Parameters.Add("@ESPECIFICO", SqlDbType.Bit)
                        .Parameters("@ESPECIFICO").Value = DBNull.Value
                    End If

                    If Not (obj._LimiteChars Is Nothing) Then
                        .Parameters.AddWithValue("@LIMITE_CHARS", obj._LimiteChars.Value)
                    Else
                        .Parameters.Add("@LIMITE_CHARS", SqlDbType.Int)
                        .Parameters("@LIMITE_CHARS").Value = DBNull.Value
                    End If

                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    If Not (obj._TipoParametro Is Nothing) Then
                        .Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
                    Else
                        .Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
                        .Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
                    End If

                    If Not (obj._TipoValor Is Nothing) Then
                        .Parameters.AddWithValue("@TIPO_VALOR", obj._TipoValor.Value)
                    Else
                        .Parameters.Add("@TIPO_VALOR", SqlDbType.Int)
                        .Parameters("@TIPO_VALOR").Value = DBNull.Value
                    End If

                    If Not (obj._ValorBit Is Nothing) Then
                        .Parameters.AddWithValue("@VALOR_BIT", obj._ValorBit.Value)
                    Else
                        .Parameters.Add("@VALOR_BIT", SqlDbType.Bit)
                        .Parameters("@VALOR_BIT").Value = DBNull.Value
                    End If

                    If Not (obj._ValorDate Is Nothing) Then
                        .Parameters.AddWithValue("@VALOR_DATE", obj._ValorDate.Value)
                    Else
                        .Parameters.Add("@VALOR_DATE", SqlDbType.DateTime)
                        .Parameters("@VALOR_DATE").Value = DBNull.Value
                    End If

                    If Not (obj._ValorInt Is Nothing) Then
                        .Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
                    Else
                        .Parameters.Add("@VALOR_INT", SqlDbType.Int)
                        .Parameters("@VALOR_INT").Value = DBNull.Value
                    End If

                    If obj._ValorString <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR_STRING", obj._ValorString)
                    Else
                        .Parameters.Add("@VALOR_STRING", SqlDbType.VarChar)
                        .Parameters("@VALOR_STRING").Value = DBNull.Value
                    End If

                    ' IsNullOrEmpty gives VALOR_TEXT the same outcome as the <> checks on the
                    ' other strings.
                    If Not String.IsNullOrEmpty(obj._ValorText) Then
                        .Parameters.AddWithValue("@VALOR_TEXT", obj._ValorText)
                    Else
                        .Parameters.Add("@VALOR_TEXT", SqlDbType.Text)
                        .Parameters("@VALOR_TEXT").Value = DBNull.Value
                    End If

                    If Not (obj._ValorImage Is Nothing) Then
                        .Parameters.AddWithValue("@VALOR_IMAGE", obj._ValorImage)
                    Else
                        .Parameters.Add("@VALOR_IMAGE", SqlDbType.Image)
                        .Parameters("@VALOR_IMAGE").Value = DBNull.Value

                    End If
                    .CommandText = sb.ToString

                    ' Processa o Comando
                    If .ExecuteNonQuery = 0 Then
                        ' For an update, zero rows affected means the key and TSTAMP pair matched
                        ' nothing, so the data was changed by someone else.
                        appEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPARAMETROSSingular")))
                        ' Only its own transaction is rolled back here. With a caller's
                        ' transaction, the caller must handle the error thrown at the end.
                        If Not fTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the key and TSTAMP read-back and runs the Finally block,
                        ' then reaches the Throw at the end of the method.
                        Exit Try
                    End If
                End With
                If InsMode Then
                    ' The parameters are cleared before the command is reused. SELECT @@IDENTITY
                    ' runs on the same connection and transaction right after the INSERT, so it
                    ' returns the key generated there.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The key is set before the commit; if anything later fails, the Finally block
                    ' clears it again.
                    obj._CodParametro = CType(oCmd.ExecuteScalar(), Int32)
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PARAMETROS WHERE COD_PARAMETRO = @COD_PARAMETRO"
                oCmd.Parameters.AddWithValue("@COD_PARAMETRO", obj._CodParametro.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            If Not fTrans Then
                ' Committed only after obj already holds the new key and TSTAMP.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors produce a message saying that the COD_CENTRAL and
            ' TIPO_PARAMETRO pair may not repeat; every other SQL error gets the generic save
            ' message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then ' Unique Constraint error
                appEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPARAMETROSSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmParametrosColCOD_CENTRAL"), ML.Valor("frmParametrosColTIPO_PARAMETRO"))), ex)
            Else
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROSSingular")), ex)
            End If
            If Not fTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction that has already ended reports a Nothing Connection, so
                ' Rollback is skipped in that case.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from here; the Finally block still runs and releases the connection before
            ' the exception leaves.
            Throw appEx

        Catch ex As Exception
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROSSingular")), ex)
            If Not fTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appEx
        Finally
            ' A failed insert clears the key taken from @@IDENTITY, so obj stays new and a retry
            ' inserts again instead of updating a row that may not exist.
            If InsMode AndAlso appEx IsNot Nothing Then obj._CodParametro = Nothing
            ' Devolve a conexao
            If Not fTrans Then
                ' Being in Finally, the release runs on every path, including the throws inside
                ' both catch blocks.
                ReleaseDBConnection(Cnx)
            End If
        End Try

        ' Lança a Exception
        If Not appEx Is Nothing Then
            ' Reached only through the Exit Try path for a rejected update, since the catch blocks
            ' throw on their own.
            Throw appEx
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key, with no TSTAMP check and no check of the affected count, so
    ''' a row that is already gone raises no error. obj keeps its field values. A Nothing key makes
    ''' .Value throw inside the Try, which is then reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOParametro, Optional ByVal Trans As Object = Nothing)
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim fTrans As Boolean

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            fTrans = False
            Try
                Cnx = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            fTrans = True
            Cnx = Trans.Connection
        End If

        Try
            ' Abre uma nova transação adiciona um marco
            If Not fTrans Then
                ' Its own transaction lets a failed delete roll back before the connection is
                ' released.
                Trans = Cnx.BeginTransaction
            End If

            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                oCmd.Connection = Cnx
                oCmd.Transaction = CType(Trans, SqlTransaction)

                ' Carrega o comando a ser executado
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM PARAMETROS ")
                    sb.Append("WHERE	COD_PARAMETRO = @COD_PARAMETRO ")
                    .Parameters.AddWithValue("@COD_PARAMETRO", obj._CodParametro.Value)
                    .CommandText = sb.ToString

                    ' Processa o Comando
                    .ExecuteNonQuery()
                End With
            End Using

            If Not fTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' A delete blocked by rows that reference this parameter gets the dependency message
            ' instead of the generic removal one.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then ' Foreign Key violation
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPARAMETROSSingular")), ex)
            Else
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROSSingular")), ex)
            End If
            If Not fTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROSSingular")), ex)
            If Not fTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Devolve a conexao
        If Not fTrans Then
            ' Released after any rollback, and before the stored error is thrown.
            ReleaseDBConnection(Cnx)
        End If
        ' Lança a Exception
        If Not appEx Is Nothing Then
            Throw appEx
        End If
    End Sub

    ''' <summary>
    ''' Deletes every central-specific row (COD_CENTRAL not NULL) of obj's TIPO_PARAMETRO, leaving
    ''' only the general row that CarregaListaPadrao lists and that CarregaAK1 finds when
    ''' nCodCentral is Nothing. For example, with rows for centrals NULL, 3 and 5, the rows for 3
    ''' and 5 are removed. It uses Producao rather than obj.CurrentDB, and deleting zero rows is not
    ''' an error.
    ''' </summary>
    Public Shared Sub TornarPadrao(ByRef obj As BOParametro, Optional ByVal Trans As Object = Nothing)
        Dim Cnx As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim fTrans As Boolean

        ' Se está fora de uma transação, conecta com o banco, se não, usa a conexão da transação
        If Trans Is Nothing Then
            fTrans = False
            Try
                Cnx = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROSSingular")), ex)
            End Try
        Else
            fTrans = True
            Cnx = Trans.Connection
        End If

        Try
            ' Abre uma nova transação adiciona um marco
            If Not fTrans Then
                Trans = Cnx.BeginTransaction
            End If

            ' Cria o comando e adiciona os parâmetros
            Using oCmd As New SqlCommand
                oCmd.Connection = Cnx
                oCmd.Transaction = CType(Trans, SqlTransaction)

                ' Carrega o comando a ser executado
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM PARAMETROS ")
                    sb.Append("WHERE	TIPO_PARAMETRO = @TIPO_PARAMETRO ")
                    sb.Append("AND      COD_CENTRAL IS NOT NULL ")
                    ' Only obj's type is used, so obj needs a non-Nothing _TipoParametro but no
                    ' key.
                    .Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
                    .CommandText = sb.ToString

                    ' Processa o Comando
                    .ExecuteNonQuery()
                End With
            End Using

            If Not fTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            ' Any failure, SQL or not, gets the removal message; unlike Remove, there is no
            ' separate dependency case.
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROSSingular")), ex)
            If Not fTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Devolve a conexao
        If Not fTrans Then
            ReleaseDBConnection(Cnx)
        End If
        ' Lança a Exception
        If Not appEx Is Nothing Then
            ' Thrown only after the rollback and the connection release above.
            Throw appEx
        End If
    End Sub
#End Region

End Class
