' Loads, lists, saves and deletes rows of the ESTADOS table, and mirrors each save or delete into
' a history copy of that table in the database named by DBControl.UserDW. Every public method
' follows one pattern: it uses the caller's transaction and that transaction's connection when one
' is given, and otherwise gets a connection from DBControl and releases it at the end. It builds
' the SQL in a StringBuilder and wraps any failure in an ApplicationException, which is thrown
' only after the connection has been released. SqlSelect supplies the column list that CarregaDR
' maps into a BOEstado, MontaFiltros turns a FiltroEstado into parameterized WHERE conditions, and
' ParametrosSqlCommand binds a BOEstado's fields for Salva. The TSTAMP read on load must reach
' Salva unchanged, because Salva uses it to reject an update of a row that changed in the
' meantime.
Option Explicit On
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports EVTADOR.DBControl

Public Class DBEstado
    Friend BOEstado As Object

#Region "Carrega"
    ''' <summary>
    ''' Looks up one state by COD_ESTADO and fills obj through CarregaDR. It returns True when a row
    ''' was read and False otherwise; on False, obj is not touched. Without Trans, the connection
    ''' comes from obj.CurrentDB and is released here. With Trans, the transaction's connection is
    ''' used and stays open for the caller.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEstado, ByVal CodEstado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bAchou As Boolean = False
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Cria uma transação
        If Trans Is Nothing Then
            Try
                ocn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch excdb As Exception
                ' A connection failure is wrapped and thrown at once, since there is nothing to
                ' release yet; later failures are held in oEx instead.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            ' Trans is declared As Object, so Connection and the later Transaction assignment are
            ' resolved at run time. The object passed must expose a Connection usable as a
            ' SqlConnection.
            ocn = Trans.Connection
        End If

        Try
            sSql = New System.Text.StringBuilder()
            ' SQLSELECT is the SqlSelect function below, because Visual Basic names are not
            ' case-sensitive, so the column list is rebuilt on every call. Its text ends with the
            ' alias P and a space, which lets the WHERE be appended directly.
            sSql.Append(SQLSELECT)
            sSql.Append("WHERE  P.COD_ESTADO = @COD_ESTADO ")

            Using oCmd As New SqlCommand(sSql.ToString, ocn)
                oCmd.Parameters.AddWithValue("@COD_ESTADO", CodEstado)

                If Not Trans Is Nothing Then
                    ' A command on a connection with an open local transaction must be enlisted in
                    ' that transaction or ExecuteReader fails, so the caller's transaction is
                    ' attached here.
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()
                ' Only the first row is read; any further matching rows are ignored.
                If dr.Read Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch exc0 As Exception
            ' If ExecuteReader or CarregaDR failed, the reader may still be open, so it is passed
            ' to FechaDataReader before the error is recorded.
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESTADOSSingular")), exc0)
        End Try

        ' Only a connection obtained by this method is released; a caller's connection stays open
        ' for the rest of its transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        ' Throwing only after the release means the connection is returned even when the query
        ' fails.
        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Carrega = bAchou
    End Function

    ''' <summary>
    ''' Same as Carrega but matches NOME exactly. Without Trans it uses obj.CurrentDB, as
    ''' Carrega does. If several rows match, only the first one read is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEstado, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim bAchou As Boolean = False
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Cria uma transação
        If Trans Is Nothing Then
            Try
                ocn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try

        Else
            ocn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append(SQLSELECT)
                sSql.Append("WHERE  P.NOME = @NOME ")

                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()
                If dr.Read Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr after Close means FechaDataReader in the catch block receives
                ' Nothing rather than the closed reader.
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESTADOSSingular")), exc0)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        ' The function has no As clause, so this Boolean reaches callers boxed as an Object.
        CarregaAK1 = bAchou
    End Function
    ''' <summary>
    ''' Follows the same flow as CarregaAK1 but matches the UF column exactly. Without Trans it
    ''' connects through obj.CurrentDB. When several rows share the UF, only the first one read is
    ''' loaded into obj. Like CarregaAK1, it has no As clause and returns the Boolean as an Object.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOEstado, ByVal UF As String, Optional ByVal Trans As Object = Nothing)
        Dim bAchou As Boolean = False
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Cria uma transação
        If Trans Is Nothing Then
            Try
                ocn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try

        Else
            ocn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append(SQLSELECT)
                sSql.Append("WHERE  P.UF = @UF ")

                oCmd.Parameters.AddWithValue("@UF", UF)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()
                If dr.Read Then
                    bAchou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESTADOSSingular")), exc0)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        CarregaAK2 = bAchou
    End Function

    '-----------------------------------------------------------------------------------
    ' Carrega uma lista com Exceção, para preencher Listbox/Combobox
    '-----------------------------------------------------------------------------------
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEstado,
        ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0,
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' Fills oList with states for a list or combo box, applies Filtro through MontaFiltros and
        ' leaves out every code held in oExceptionList. Both lists are late-bound and only need an
        ' Items collection. UseDB chooses the database when no Trans is given.
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        ' MontaFiltros sets this to True once it writes WHERE, so the exception clause below knows
        ' whether to open with WHERE or AND.
        Dim bJaFoiWhere As Boolean = False

        ' Cria uma transação
        If Trans Is Nothing Then
            Try
                ocn = DBControl.GetDBConnection(UseDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            ocn = Trans.Connection
        End If

        Try
            If Filtro Is Nothing Then
                ' A missing filter is replaced by a new FiltroEstado so that Filtro.CodPais can be
                ' read below without a null reference.
                Filtro = New FiltroEstado
            End If

            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append("SELECT" & vbTab)
                ' Zero or a negative count means no limit; for example, nMaxReg = 20 makes the
                ' text start with SELECT, a tab and "TOP 20 ".
                If nMaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' With a country filter, MontaFiltros limits all rows to that one country, so the
                ' state name alone is shown. Without it, the PAISES join prefixes the country
                ' name; for example, country "A" and state "B" display as "A\B".
                If Filtro.CodPais.HasValue Then
                    sSql.Append("COD_ESTADO, NOME ")
                    sSql.Append("FROM" & vbTab & "ESTADOS AS P ")

                Else
                    sSql.Append("P.COD_ESTADO, PA.NOME + '\' + P.NOME ")
                    sSql.Append("FROM" & vbTab & "ESTADOS AS P ")
                    sSql.Append(" INNER JOIN PAISES PA    ON P.COD_PAIS = PA.COD_PAIS ")
                End If
                ' Filters come after FROM and any join, and before the exception clause and ORDER
                ' BY, so bJaFoiWhere is already correct when NOT IN is written.
                MontaFiltros(Filtro, sSql, oCmd, bJaFoiWhere)

                ' SE Existir alguma exceção, adiciona a clausula NOT IN 
                ' ao último filtro
                If Not oExceptionList Is Nothing Then
                    ' An empty exception list adds nothing, because NOT IN with an empty list is
                    ' not valid SQL.
                    If oExceptionList.Items.Count > 0 Then
                        ' Adicionar o AND ou o INICIO da clausula WHERE
                        If Not bJaFoiWhere Then
                            sSql.Append(" WHERE ")
                            bJaFoiWhere = True
                        Else
                            sSql.Append(" AND ")
                        End If

                        ' Loop para montar lista de lista de exceções
                        sSql.Append(" COD_ESTADO NOT IN ( ")
                        Dim sLista As New Text.StringBuilder
                        Dim nExcecao As Integer = 0
                        ' Each excluded value gets its own numbered parameter taken from the
                        ' item's Value. For example, three items give "COD_ESTADO NOT IN (
                        ' @EXCECAO0,@EXCECAO1,@EXCECAO2 )".
                        For Each it As SyleNia.ListItem In oExceptionList.Items
                            If sLista.Length > 0 Then
                                sLista.Append(",")
                            End If
                            sLista.Append("@EXCECAO" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, it.Value)
                            nExcecao += 1
                        Next
                        sSql.Append(sLista.ToString)
                        sSql.Append(" ) ")
                    End If
                End If

                ' Sorts by the second selected column, which is the display text in both branches
                ' above.
                sSql.Append("ORDER BY 2 ")
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()
                ' The list is cleared only after the query has run, so a failure while building or
                ' executing it leaves the old items in place.
                oList.Items.Clear()

                While dr.Read
                    ' Column 1, the display text, and column 0, the COD_ESTADO, are passed to the
                    ' ListItem constructor in that order.
                    oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESTADOSPlural")), exc0)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub
    ''' <summary>
    ''' Follows the same flow as CarregaListaAK1Excecao, but the display column is UF. With a
    ''' country filter it shows the plain UF; without one it shows the country name, "\" and the UF,
    ''' for example "A\B".
    ''' </summary>
    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroEstado,
    ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bJaFoiWhere As Boolean = False

        ' Cria uma transação
        If Trans Is Nothing Then
            Try
                ocn = DBControl.GetDBConnection(UseDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            ocn = Trans.Connection
        End If

        Try
            If Filtro Is Nothing Then
                Filtro = New FiltroEstado
            End If

            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                If Filtro.CodPais.HasValue Then
                    sSql.Append("COD_ESTADO, UF ")
                    sSql.Append("FROM" & vbTab & "ESTADOS AS P ")

                Else
                    sSql.Append("P.COD_ESTADO, PA.NOME + '\' + P.UF ")
                    sSql.Append("FROM" & vbTab & "ESTADOS AS P ")
                    sSql.Append(" INNER JOIN PAISES PA    ON P.COD_PAIS = PA.COD_PAIS ")
                End If
                MontaFiltros(Filtro, sSql, oCmd, bJaFoiWhere)

                ' SE Existir alguma exceção, adiciona a clausula NOT IN 
                ' ao último filtro
                If Not oExceptionList Is Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        ' Adicionar o AND ou o INICIO da clausula WHERE
                        If Not bJaFoiWhere Then
                            sSql.Append(" WHERE ")
                            bJaFoiWhere = True
                        Else
                            sSql.Append(" AND ")
                        End If

                        ' Loop para montar lista de lista de exceções
                        sSql.Append(" COD_ESTADO NOT IN ( ")
                        Dim sLista As New Text.StringBuilder
                        Dim nExcecao As Integer = 0
                        For Each it As SyleNia.ListItem In oExceptionList.Items
                            If sLista.Length > 0 Then
                                sLista.Append(",")
                            End If
                            sLista.Append("@EXCECAO" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, it.Value)
                            nExcecao += 1
                        Next
                        sSql.Append(sLista.ToString)
                        sSql.Append(" ) ")
                    End If
                End If

                sSql.Append("ORDER BY 2 ")
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()
                oList.Items.Clear()

                While dr.Read
                    ' Convert.ToString turns a NULL display value into an empty string instead of
                    ' handing DBNull to the item.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr(1)), dr(0)))
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESTADOSPlural")), exc0)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Fills oList with the UF of every row in ESTADOS, sorted, using the same string for both
    ''' constructor arguments of each item. It always connects to eDatabases.Producao and takes no
    ''' filter or transaction. Repeated values are kept, so a UF found on two rows appears twice.
    ''' </summary>
    Public Shared Sub CarregaListaUF(ByVal oList As Object)
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        Try
            ocn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch excdb As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
        End Try

        Try
            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append("SELECT" & vbTab)
                sSql.Append("UF ")
                sSql.Append("FROM" & vbTab & "ESTADOS AS P ")
                sSql.Append("ORDER BY 1 ")
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                dr = oCmd.ExecuteReader()
                oList.Items.Clear()

                While dr.Read
                    ' Convert.ToString maps a NULL UF to an empty string for both arguments.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr(0)), Convert.ToString(dr(0))))
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESTADOSPlural")), exc0)
        End Try

        ' No transaction can be passed in, so the connection is always released here.
        DBControl.ReleaseDBConnection(ocn)

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Returns every state matching Filtro as a separate BOEstado, in whatever order the server
    ''' returns them, since no ORDER BY is added. No match gives an empty array, not Nothing, and a
    ''' Nothing Filtro adds no conditions.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEstado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEstado()
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bFistWhere As Boolean = False
        Dim collArray As New ArrayList
        Dim obj As BOEstado

        If Trans Is Nothing Then
            Try
                ' Without Trans, the connection always comes from eDatabases.Producao, because
                ' there is no BOEstado to supply CurrentDB.
                ocn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            ocn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sSql = New System.Text.StringBuilder()
                sSql.Append(SQLSELECT)
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder, so it must run before
                    ' MontaFiltros adds the EmRegiaoExistente subqueries. At this point the column
                    ' list holds just one, so nMaxReg = 10 gives "SELECT TOP 10", a tab, then
                    ' "ATIVO ...".
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSql, oCmd, bFistWhere)
                oCmd.CommandText = sSql.ToString
                oCmd.Connection = ocn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                dr = oCmd.ExecuteReader()

                While dr.Read
                    obj = New BOEstado
                    CarregaDR(dr, obj)
                    ' Each row gets a new object, because CarregaDR overwrites all six fields of
                    ' the object it is given.
                    collArray.Add(obj)
                End While

                dr.Close()
                dr = Nothing
            End Using

        Catch exc0 As Exception
            FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabESTADOSPlural")), exc0)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
        ' The ArrayList is copied into a typed BOEstado array for the caller.
        CarregaArray = CType(collArray.ToArray(GetType(BOEstado)), BOEstado())
    End Function
#End Region

#Region "Rotinas Auxiliares"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEstado, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            ' Verifica se existe campo ativo na tabela (Não exibido em lista/combo)
            If Filtro.Ativo.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            ' CodEstado is an exact match and can be combined with the range bounds below, since
            ' every set condition is joined with AND.
            If Filtro.CodEstado.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_ESTADO = @CodEstado ")
                oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
            End If
            ' CodEstadoI and CodEstadoF are inclusive bounds, used alone or together; for example,
            ' 10 and 20 keep codes 10 through 20.
            If Filtro.CodEstadoI.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_ESTADO >= @CodEstadoI ")
                oCmd.Parameters.AddWithValue("@CodEstadoI", Filtro.CodEstadoI.Value)
            End If
            If Filtro.CodEstadoF.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_ESTADO <= @CodEstadoF ")
                oCmd.Parameters.AddWithValue("@CodEstadoF", Filtro.CodEstadoF.Value)
            End If
            ' Verifica se existe campo codpais na tabela 
            If Filtro.CodPais.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_PAIS = @CodPais ")
                oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
            End If
            ' CodPaisI and CodPaisF form an inclusive country range in the same way as the state
            ' bounds above.
            If Filtro.CodPaisI.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_PAIS >= @CodPaisI ")
                oCmd.Parameters.AddWithValue("@CodPaisI", Filtro.CodPaisI.Value)
            End If
            If Filtro.CodPaisF.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("" & vbTab & "P.COD_PAIS <= @CodPaisF ")
                oCmd.Parameters.AddWithValue("@CodPaisF", Filtro.CodPaisF.Value)
            End If
            ' Verifica se existe campo nome na tabela 
            If Filtro.Nome <> String.Empty Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Filtro.Nome is passed to LIKE unchanged, so any wildcards must come from the
                ' caller. An empty or Nothing value compares equal to String.Empty in Visual Basic
                ' and skips the condition.
                sb.Append("" & vbTab & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            ' Verifica se existe campo uf na tabela 
            If Filtro.Uf <> String.Empty Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Uf follows the same rules as Nome: LIKE with the caller's value as given,
                ' skipped when empty or Nothing.
                sb.Append("" & vbTab & "P.UF LIKE @Uf ")
                oCmd.Parameters.AddWithValue("@Uf", Filtro.Uf)
            End If
            ' EmRegiaoExistente
            If Filtro.EmRegiaoExistente.HasValue Then
                ' Verifica se é preciso escrever o Where ou o And
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' True keeps only states that have at least one CIDADES row with a BAIRROS row
                ' listed in REGIOES_LOCAIS; False keeps the states that have none.
                sb.Append("" & vbTab & "P.COD_ESTADO ")

                ' Verifica se o 'In' é pra cumprir ou pra NÃO cumprir ( If not )
                If Filtro.EmRegiaoExistente.Value Then
                    sb.Append("IN ")
                Else
                    sb.Append("NOT IN ")
                End If

                sb.Append(" (SELECT COD_ESTADO FROM CIDADES WHERE COD_CIDADE IN (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO IN ")

                ' The innermost select is correlated on BAIRROS.COD_BAIRRO, so it yields a row
                ' only for BAIRROS entries that appear in REGIOES_LOCAIS.
                sb.Append(" (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_BAIRRO=BAIRROS.COD_BAIRRO ")

                ' Verifica se passou Pess, para retornar somente a abrangencia do usuário 
                ' Informado.
                If Filtro.CodPessoa.HasValue Then
                    ' CodPessoa narrows only this subquery, to regions linked to that person in
                    ' PESSOAS_REGIOES. It has no effect when EmRegiaoExistente is unset.
                    sb.Append(" AND COD_REGIAO IN (SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa ) ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
                End If

                ' Closes the three subqueries opened above, in the order REGIOES_LOCAIS, BAIRROS,
                ' CIDADES.
                sb.Append(" )))")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the column list shared by the single-row and array loads; the names must match the
    ''' columns CarregaDR reads. The text ends after the alias P with no WHERE, so callers append
    ''' their own conditions.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbSQL As System.Text.StringBuilder

        ' Campos para o SELECT
        sbSQL = New System.Text.StringBuilder
        sbSQL.Append("SELECT" & vbTab & "ATIVO ")
        sbSQL.Append("" & vbTab & ",COD_ESTADO ")
        sbSQL.Append("" & vbTab & ",COD_PAIS ")
        sbSQL.Append("" & vbTab & ",NOME ")
        ' TSTAMP is cast to INT to fit _TStamp; Salva compares the row's stamp cast
        ' the same way.
        sbSQL.Append("" & vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sbSQL.Append("" & vbTab & ",UF ")
        sbSQL.Append("FROM" & vbTab & "ESTADOS P ")
        SqlSelect = sbSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj by column name, so the reader must carry every column
    ''' that SqlSelect lists. NULL in ATIVO, COD_ESTADO or COD_PAIS becomes Nothing, leaving fields
    ''' that are tested with HasValue elsewhere without a value. NULL in NOME or UF becomes
    ''' String.Empty.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEstado)
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR("ATIVO"), Boolean)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_ESTADO") IsNot DBNull.Value Then
            obj._CodEstado = CType(oDR("COD_ESTADO"), Integer)
        Else
            obj._CodEstado = Nothing
        End If
        If oDR("COD_PAIS") IsNot DBNull.Value Then
            obj._CodPais = CType(oDR("COD_PAIS"), Integer)
        Else
            obj._CodPais = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._TStamp = CType(oDR("TSTAMP"), Integer)
        Else
            obj._TStamp = Nothing
        End If
        If oDR("UF") IsNot DBNull.Value Then
            obj._Uf = CType(oDR("UF"), String)
        Else
            obj._Uf = String.Empty
        End If
    End Sub
#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts obj when _CodEstado has no value and updates it otherwise. It then writes the same
    ''' fields to the history table and reads back the stored TSTAMP, all in one transaction. Every
    ''' failure, including an update that matches no row, reaches the caller as an
    ''' ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEstado, Optional ByVal Trans As Object = Nothing)
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bExternalTrans, bFirstIns As Boolean
        Dim oEx As ApplicationException = Nothing

        ' Cria uma transação
        If Trans Is Nothing Then
            bExternalTrans = False

            Try
                ocn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            ' bExternalTrans is True when the caller passed a transaction. Then this method never
            ' commits, rolls back or releases the connection; all three stay with the caller,
            ' including after a failure.
            bExternalTrans = True
            ocn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' With its own transaction, the table write and the history write commit or roll
                ' back together.
                Trans = ocn.BeginTransaction()
            End If

            ' Utiliza um Using para descarregar a memória assim que 
            ' o processo é concluido.
            Using oCmd As New SqlCommand()
                ' Vincula o comando que está sendo executado a conexão aberta
                ' E também a transação que foi iniciada
                oCmd.Connection = ocn
                ' The command is enlisted in the transaction whether this method opened it or the
                ' caller passed it in.
                oCmd.Transaction = Trans

                ' Verifica se deve usar o Link-Server
                If DBControl.UtilizarLinkServer Then
                    ' With a linked server, the history write becomes a distributed statement.
                    ' XACT_ABORT ON makes any run-time error roll back the whole transaction,
                    ' which SQL Server requires for most data changes in distributed transactions.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sSql = New System.Text.StringBuilder()
                ' Primeira tabela 
                With oCmd
                    If Not obj._CodEstado.HasValue Then
                        bFirstIns = True
                        ' COD_ESTADO is not inserted; the server generates the key, which is read
                        ' back after the insert.
                        sSql.Append("INSERT INTO ESTADOS( ")
                        sSql.Append("" & vbTab & "ATIVO ")
                        sSql.Append("" & vbTab & ",COD_PAIS ")
                        sSql.Append("" & vbTab & ",NOME ")
                        sSql.Append("" & vbTab & ",UF ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append("" & vbTab & "@ATIVO ")
                        sSql.Append("" & vbTab & ",@COD_PAIS ")
                        sSql.Append("" & vbTab & ",@NOME ")
                        sSql.Append("" & vbTab & ",@UF ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE ESTADOS SET ")
                        sSql.Append("" & vbTab & "ATIVO = @ATIVO ")
                        sSql.Append("" & vbTab & ",COD_PAIS = @COD_PAIS ")
                        sSql.Append("" & vbTab & ",NOME = @NOME ")
                        sSql.Append("" & vbTab & ",UF = @UF ")
                        sSql.Append("WHERE" & vbTab & "COD_ESTADO = @COD_ESTADO ")
                        ' The loaded TSTAMP arrives as INT (see SqlSelect) and is compared with
                        ' the stored row version cast to INT. If the row was changed
                        ' or deleted since the load, no row matches.
                        sSql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")

                        ' Passando Timestamp para a clausula WHERE.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Passando parametros que compõe a String SQL
                    ParametrosSqlCommand(oCmd, obj)
                    ' ParametrosSqlCommand adds @COD_ESTADO only when the key has a value. So the
                    ' INSERT gets no key parameter, and the UPDATE gets the one its WHERE needs.
                    .CommandText = sSql.ToString

                    ' Executa a instrução SQL
                    If .ExecuteNonQuery() = 0 Then
                        ' Zero rows means the UPDATE found no row with that key and stamp. The
                        ' error is kept, and Exit Try jumps to Finally; the error is thrown at the
                        ' end of the method.
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabESTADOSSingular")))

                        ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' Inicia gravação da tabela histórica
                Dim sFrom As String

                ' Verifica se deve usar o Link-Server
                If DBControl.UtilizarLinkServer Then
                    ' The history table sits in the database named by DBControl.UserDW, reached
                    ' through the SAPH_Historico linked server when that is enabled.
                    sFrom = String.Format("SAPH_Historico.{0}.dbo.ESTADOS", DBControl.UserDW)
                Else
                    sFrom = String.Format("{0}.dbo.ESTADOS", DBControl.UserDW)
                End If
                sSql = New System.Text.StringBuilder()
                With oCmd
                    If bFirstIns Then
                        ' Parameters are cleared before each reuse of oCmd; otherwise
                        ' ParametrosSqlCommand would add a second parameter with every name.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY is read in the same session and transaction right after the
                        ' insert. The key is stored in obj before the history parameters are
                        ' bound, so @COD_ESTADO is included.
                        obj._CodEstado = CInt(.ExecuteScalar)

                        ' The history row gets the same COD_ESTADO as the main row, which is how
                        ' later updates and Remove find it.
                        sSql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_ESTADO, COD_PAIS, NOME, UF ", sFrom))
                        sSql.Append(") VALUES ( ")
                        sSql.Append("" & vbTab & "@ATIVO ")
                        sSql.Append("" & vbTab & ",@COD_ESTADO ")
                        sSql.Append("" & vbTab & ",@COD_PAIS ")
                        sSql.Append("" & vbTab & ",@NOME ")
                        sSql.Append("" & vbTab & ",@UF ")
                        sSql.Append(") ")
                    Else
                        .Parameters.Clear()
                        sSql.Append(String.Format("UPDATE {0} SET ", sFrom))
                        sSql.Append("" & vbTab & "ATIVO = @ATIVO ")
                        sSql.Append("" & vbTab & ",COD_PAIS = @COD_PAIS ")
                        sSql.Append("" & vbTab & ",NOME = @NOME ")
                        sSql.Append("" & vbTab & ",UF = @UF ")
                        sSql.Append("WHERE" & vbTab & "COD_ESTADO = @COD_ESTADO ")
                    End If

                    ' Passando parametros que compõe a String SQL
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sSql.ToString
                    ' For the UPDATE, zero rows means the history table has no row with this key.
                    ' The method's own transaction is rolled back and the same error is raised as
                    ' for a stamp mismatch.
                    If .ExecuteNonQuery() = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabESTADOSSingular")))

                        ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ESTADOS WHERE COD_ESTADO = @COD_ESTADO"
                oCmd.Parameters.AddWithValue("@COD_ESTADO", obj._CodEstado.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            ' The method commits only a transaction it opened itself; with an external one, the
            ' caller decides.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlExc As SqlException
            ' Duplicate-key errors name the violated constraint in their message. ESTADOS_AK1 is
            ' reported as a repeated NOME, and any other constraint as a repeated UF.
            If SqlExc.Number = SQL_CHAVE_DUPLICADA Or SqlExc.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If SqlExc.Message.Contains("ESTADOS_AK1") Then
                    oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabESTADOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEstadosColNOME"))), SqlExc)
                Else
                    oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabESTADOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEstadosColUF"))), SqlExc)
                End If
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESTADOSSingular")), SqlExc)
            End If

            ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' After some server errors, the transaction has already been rolled back and its
                ' Connection is Nothing. Calling Rollback then would throw and hide the original
                ' error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing from a Catch block still runs Finally, so the connection is released and a
            ' new key is cleared.
            Throw oEx
        Catch exc0 As Exception
            ' Any other failure, such as from ExecuteScalar or CInt, is wrapped with the generic
            ' save message.
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESTADOSSingular")), exc0)

            ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oEx
        Finally
            ' A failed insert may already have stored the @@IDENTITY key and stamp in obj.
            ' Clearing both keeps obj a new record, so a retry inserts again rather than updating
            ' a row that may not exist.
            If bFirstIns AndAlso oEx IsNot Nothing Then obj._CodEstado = Nothing : obj._Tstamp = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(ocn)
            End If
        End Try

        ' Reached only through Exit Try, because both catch blocks throw on their own.
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the ESTADOS row keyed by obj._CodEstado and the matching history row, in one
    ''' transaction. The delete goes by key alone, with no TSTAMP check, and obj's fields are left
    ''' as they were. _CodEstado must have a value; otherwise .Value throws and the error is wrapped
    ''' like any other.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEstado, Optional ByVal Trans As Object = Nothing)
        Dim ocn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim bExternalTrans As Boolean
        Dim oEx As ApplicationException = Nothing

        ' Cria uma transação
        If Trans Is Nothing Then
            bExternalTrans = False

            Try
                ocn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch excdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESTADOSSingular")), excdb)
            End Try
        Else
            bExternalTrans = True
            ocn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                Trans = ocn.BeginTransaction()
            End If

            ' Utiliza um Using para descarregar a memória assim que 
            ' o processo é concluido.
            Using oCmd As New SqlCommand()
                ' Vincula o comando que está sendo executado a conexão aberta
                ' E também a transação que foi iniciada
                oCmd.Connection = ocn
                oCmd.Transaction = Trans

                ' Verifica se deve usar o Link-Server
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                ' Deleta linha da tabela
                sSql = New System.Text.StringBuilder()
                sSql.Append("DELETE FROM ESTADOS ")
                sSql.Append("WHERE" & vbTab & "COD_ESTADO = @COD_ESTADO ")
                oCmd.Parameters.AddWithValue("@COD_ESTADO", obj._CodEstado.Value)
                oCmd.CommandText = sSql.ToString
                ' The main row is deleted first, so a failure here, such as a dependency error,
                ' happens before the history row is touched.
                oCmd.ExecuteNonQuery()

                ' Atualiza tabela historica
                sSql = New System.Text.StringBuilder
                If DBControl.UtilizarLinkServer Then
                    ' The Integer key is formatted into the text, and the placeholders are
                    ' swapped: {1} is the table and {0} the key. For example, key 12 gives "DELETE
                    ' FROM <db>.dbo.ESTADOS WHERE COD_ESTADO = 12".
                    sSql.Append(String.Format("DELETE FROM {1} WHERE COD_ESTADO = {0} ", obj._CodEstado.Value, String.Format("SAPH_Historico.{0}.dbo.ESTADOS", DBControl.UserDW)))
                Else
                    sSql.Append(String.Format("DELETE FROM {1} WHERE COD_ESTADO = {0} ", obj._CodEstado.Value, String.Format("{0}.dbo.ESTADOS", DBControl.UserDW)))
                End If
                oCmd.CommandText = sSql.ToString
                oCmd.ExecuteNonQuery()

            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SqlExc As SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a delete blocked by rows that still refer to this
            ' state, which gets its own message.
            If SqlExc.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabESTADOSSingular")), SqlExc)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESTADOSSingular")), SqlExc)
            End If

            ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch exc0 As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESTADOSSingular")), exc0)

            ' Caso esteja utilizando uma trasação pelo lado de fora, não desfaz
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Here the catch blocks only record the error; release and throw come after the Try, so
        ' both paths share them.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(ocn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub
#End Region

#Region "Rotinas Auxiliares"
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOEstado)
        With oCmd
            If obj._CodEstado.HasValue Then
                .Parameters.AddWithValue("@COD_ESTADO", obj._CodEstado.Value)
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._CodPais.HasValue Then
                .Parameters.AddWithValue("@COD_PAIS", obj._CodPais.Value)
            Else
                .Parameters.Add("@COD_PAIS", SqlDbType.Int)
                .Parameters("@COD_PAIS").Value = DBNull.Value
            End If
            ' Comparing with String.Empty also matches Nothing, so both an empty NOME and a
            ' missing one are written as NULL; CarregaDR turns that NULL back into String.Empty on
            ' load.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Uf <> String.Empty Then
                .Parameters.AddWithValue("@UF", obj._Uf)
            Else
                .Parameters.Add("@UF", SqlDbType.VarChar)
                .Parameters("@UF").Value = DBNull.Value
            End If
        End With
    End Sub
#End Region
End Class
