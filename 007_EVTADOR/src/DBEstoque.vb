' Reads and writes rows of the ESTOQUES table for BOEstoque objects. It can load one row by code
' or by name, build a display list, return an array or a DataTable, and insert, update or delete
' rows. Every public method uses the BOOpcoes it is given, or creates one with InicializaMAT when
' none is passed. It calls InicializaConnection first and FinalizaConnection before it returns.
' Any error is converted by an Opcoes.Exception* method and thrown only after that cleanup. The
' query methods share the column list from SqlSelect and the WHERE builder MontaFiltros. CarregaDR
' copies the current reader row into BOEstoque's private fields. Salva and Remove run inside a
' transaction and only commit or roll back when they did not inherit an external one.
Imports TeldeRex

Public Class DBEstoque

    Friend BOEstoque As Object

#Region "Table Methods"

#Region "Carrega"

    ''' <summary>
    ''' Returns True and fills obj when a row with this COD_ESTOQUE exists. Returns False and leaves
    ''' obj untouched when none does. A database failure is rethrown as the ApplicationException
    ''' built by Opcoes.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEstoque, _
                                   ByVal CodEstoque As Integer, _
                                   Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim SB As System.Text.StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bOK As Boolean = False

        ' Callers that pass no options get a fresh BOOpcoes, so the call runs on its own
        ' connection setup.
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        ' Must run before any Executa* call on Opcoes; the label read through ML.Valor is passed
        ' along with the gender value.
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)

        Try
            SB = New System.Text.StringBuilder()

            SB.Append(SqlSelect())
            ' SqlSelect ends with "FROM ESTOQUES P " including a trailing space, so the WHERE
            ' clause can be appended directly.
            SB.Append("WHERE  COD_ESTOQUE = @COD_ESTOQUE ")

            'ABRE COMMAND
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
                ' The code is passed as a parameter, not concatenated into the SQL text.
                oCmd.Parameters.AddWithValue("@COD_ESTOQUE", CodEstoque)

                'CRIA DATAREADER
                oDR = Opcoes.ExecutaDataReader(oCmd, SB.ToString)

                'VERIFICA A EXISTENCIA DE REGISTRO E CARREGA DADOS DO DATAREADER NA CLASSE
                If oDR.Read Then
                    ' Only the first row is read; any further rows are ignored.
                    bOK = True
                    ' CarregaDR overwrites every mapped field of obj, so values from an earlier
                    ' load do not survive.
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed before FinalizaConnection is called on the connection it
                ' uses.
                oDR.Close()
            End Using

        Catch excpt As Exception
            ' Closes a reader left open when the failure happened after ExecutaDataReader
            ' returned.
            DBControl.FechaDataReader(oDR)
            ' The exception is stored rather than thrown so that FinalizaConnection still runs
            ' before it propagates.
            oApplicationException = Opcoes.ExceptionInConsulta(excpt, eMetodoDaException.Consulta)
        End Try

        'FECHA CONEXAO
        Opcoes.FinalizaConnection(False)

        ' A stored exception wins over the result, so a failed lookup never returns False.
        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        Else
            Return bOK
        End If

    End Function

    ''' <summary>
    ''' Same flow as Carrega, but it matches NOME exactly. There is no ORDER BY, so if several rows
    ''' share the name, whichever row the server returns first is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEstoque, _
                                      ByVal Nome As String, _
                                      Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim SB As System.Text.StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bOK As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)

        Try

            'ABRE COMMAND
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                SB = New System.Text.StringBuilder()

                SB.Append(SqlSelect())
                SB.Append("WHERE  NOME = @NOME ")

                oCmd.Parameters.AddWithValue("@NOME", Nome)

                'CRIA DATAREADER
                oDR = Opcoes.ExecutaDataReader(oCmd, SB.ToString)

                'VERIFICA A EXISTENCIA DE REGISTRO E CARREGA DADOS DO DATAREADER NA CLASSE
                If oDR.Read Then
                    bOK = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the reference means the Catch block does not act on an already closed
                ' reader if disposing the command throws.
                oDR = Nothing
            End Using

        Catch excpt As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(excpt, eMetodoDaException.Consulta)
        End Try

        'FECHA CONEXAO
        Opcoes.FinalizaConnection(False)

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        Else
            Return bOK
        End If

    End Function

#End Region

#Region "CarregaLista"


    ''' <summary>
    ''' Fills oList with one item per stock location, with text = name and value = COD_ESTOQUE.
    ''' It leaves out every code listed in oExceptionList. Both lists are late bound: they must
    ''' expose Items, and the exception list must hold SyleNia.ListItem entries.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                             ByVal Filtro As FiltroEstoque, _
                                             ByVal oExceptionList As Object, _
                                             Optional ByVal Opcoes As BOOpcoes = Nothing, _
                                             Optional ByVal MaxReg As Integer = 0)

        ' Reads and names the same way as Carrega, but this query selects only the four columns
        ' the list needs.
        Dim SB As System.Text.StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)

        Try

            'ABRE COMMAND
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                SB = New System.Text.StringBuilder

                SB.Append("SELECT	")
                ' With MaxReg 0 or negative there is no TOP and every matching row is returned;
                ' with MaxReg 20 the SQL starts "SELECT TOP 20 COD_ESTOQUE, ...".
                If MaxReg > 0 Then SB.AppendFormat("TOP {0} ", MaxReg.ToString)
                SB.Append("COD_ESTOQUE, NOME, COD_EQUIPE, COD_BASE ")
                ' The alias P is required because MontaFiltros prefixes its columns with "P.".
                SB.Append("FROM	ESTOQUES AS P ")

                'MONTA FILTROS
                MontaFiltros(Filtro, SB, oCmd, bWhere)

                ' Nothing or an empty exception list adds no clause; Items and Count are resolved
                ' late bound.
                If oExceptionList IsNot Nothing Then
                    If oExceptionList.Items.Count() > 0 Then
                        ' bWhere comes back from MontaFiltros, so the exclusion joins any filter
                        ' conditions with AND instead of starting a second WHERE.
                        If Not bWhere Then
                            SB.Append(" WHERE ")
                            bWhere = True
                        Else
                            SB.Append(" AND ")
                        End If
                        SB.Append(" COD_ESTOQUE NOT IN ( ")
                        Dim SB2 As New System.Text.StringBuilder
                        Dim iExcecao As Integer = 0
                        For Each Item As SyleNia.ListItem In oExceptionList.Items
                            If SB2.Length > 0 Then SB2.Append(",")
                            ' Each excluded code gets its own parameter. Three items produce
                            ' "COD_ESTOQUE NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )", with the
                            ' item Values bound in the same order.
                            SB2.Append("@EXCECAO" & iExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@EXCECAO" & iExcecao.ToString, Item.Value)
                            iExcecao += 1
                        Next
                        SB.Append(SB2.ToString)
                        SB.Append(" ) ")
                    End If
                End If

                ' Ordinal 2 is the second selected column, NOME, so the list is sorted by name.
                SB.Append("ORDER BY 2 ")

                'CRIA DATAREADER
                oDR = Opcoes.ExecutaDataReader(oCmd, SB.ToString)

                Dim Valor As String = String.Empty
                ' The list is cleared only after the query has executed, so a query failure leaves
                ' the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read

                    ' Column ordinal 1 is NOME; it is used as the text when the row has neither a
                    ' team nor a base.
                    Valor = oDR.Item(1).ToString

                    ' The team takes precedence. When both COD_EQUIPE and COD_BASE are set, only
                    ' the team name is appended.
                    If oDR.Item("COD_EQUIPE") IsNot DBNull.Value Or oDR.Item("COD_BASE") IsNot DBNull.Value Then

                        If oDR.Item("COD_EQUIPE") IsNot DBNull.Value Then
                            Dim Equipe As New BOEquipe
                            ' Each row with a team or base causes a separate Carrega lookup while
                            ' the reader is still open. A team named Norte turns "Central" into
                            ' "Central (Norte)".
                            Equipe.Carrega(Integer.Parse(oDR.Item("COD_EQUIPE").ToString), Nothing)
                            Valor = String.Format("{0} ({1})", oDR.Item(1), Equipe.Nome)
                        Else
                            Dim Base As New BOBase
                            ' COD_BASE is parsed from its string form; the base name is appended
                            ' in the same "{0} ({1})" format.
                            Base.Carrega(Integer.Parse(oDR.Item("COD_BASE").ToString), Nothing)
                            Valor = String.Format("{0} ({1})", oDR.Item(1), Base.Nome)
                        End If

                    End If

                    ' The item value is COD_ESTOQUE as a string, which is the same form compared
                    ' against the exception list items on a later call.
                    oList.Items.Add(New SyleNia.ListItem(Valor, CStr(oDR.Item(0))))

                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch excpt As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(excpt, eMetodoDaException.Consulta)
        End Try

        'FECHA CONEXAO
        Opcoes.FinalizaConnection(False)

        ' As a Sub it has no result, so the only outcome of a failure is the rethrow after the
        ' connection is finalized.
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

#End Region

#Region "CarregaArray"

    ''' <summary>
    ''' Returns one BOEstoque per row matching Filtro, with MaxReg limiting the count when it is
    ''' positive. No match gives an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEstoque, _
                                        Optional ByVal Opcoes As BOOpcoes = Nothing, _
                                        Optional ByVal MaxReg As Integer = 0) As BOEstoque()

        Dim oApplicationException As ApplicationException = Nothing
        Dim SB As System.Text.StringBuilder
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim AL As New ArrayList

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)

        Try
            Dim item As BOEstoque

            'ABRE COMMAND
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                SB = New System.Text.StringBuilder()

                SB.Append(SqlSelect())

                ' This relies on SqlSelect containing "SELECT" only once. With MaxReg 10,
                ' "SELECT\tATIVO" becomes "SELECT TOP 10\tATIVO".
                If MaxReg > 0 Then SB.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, SB, oCmd, bWhere)

                'CRIA DATAREADER
                oDR = Opcoes.ExecutaDataReader(oCmd, SB.ToString)

                ' Each row gets a new BOEstoque, so the array elements never share state.
                Do While oDR.Read
                    item = New BOEstoque
                    CarregaDR(oDR, item)
                    AL.Add(item)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch excpt As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(excpt, eMetodoDaException.Consulta)
        End Try

        'FECHA CONEXAO
        Opcoes.FinalizaConnection(False)

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        Else
            ' ToArray with the element type gives a typed array, which is then returned as
            ' BOEstoque().
            Return AL.ToArray(GetType(BOEstoque))
        End If

    End Function

#End Region

#Region "CarregaDT"

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray but returns the raw rows, with TSTAMP already
    ''' cast to int, as a DataTable.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroEstoque, _
                                      Optional ByVal Opcoes As BOOpcoes = Nothing, _
                                      Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim oApplicationException As ApplicationException = Nothing
        Dim SB As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim DT As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)

        Try
            'ABRE COMMAND
            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand

                SB = New System.Text.StringBuilder()

                SB.Append(SqlSelect())

                If MaxReg > 0 Then SB.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, SB, oCmd, bWhere)

                ' The result of ExecutaDataAdapter replaces the empty table created at
                ' declaration.
                DT = Opcoes.ExecutaDataAdapter(oCmd, SB.ToString)

            End Using

        Catch excpt As Exception
            ' No reader is involved here, so there is nothing to close before converting the
            ' error.
            oApplicationException = Opcoes.ExceptionInConsulta(excpt, eMetodoDaException.Consulta)
        End Try

        'FECHA CONEXAO
        Opcoes.FinalizaConnection(False)

        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        Else
            Return DT
        End If

    End Function

#End Region

#Region "MontaFiltros"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEstoque, _
                                      ByRef sb As System.Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            ' The exact value and the I/F bounds are independent, so setting both CodBaseI and
            ' CodBaseF gives an inclusive range, and all of them can be combined.
            If Filtro.CodBase.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE = @CodBase ")
                oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodBase.Value)
            End If

            If Filtro.CodBaseI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE >= @CodBaseI ")
                oCmd.Parameters.AddWithValue("@CodBaseI", Filtro.CodBaseI.Value)
            End If

            If Filtro.CodBaseF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE <= @CodBaseF ")
                oCmd.Parameters.AddWithValue("@CodBaseF", Filtro.CodBaseF.Value)
            End If


            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            If Filtro.CodEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
                oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
            End If

            If Filtro.CodEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
                oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
            End If


            If Filtro.CodEstoque.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTOQUE = @CodEstoque ")
                oCmd.Parameters.AddWithValue("@CodEstoque", Filtro.CodEstoque.Value)
            End If

            If Filtro.CodEstoqueI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTOQUE >= @CodEstoqueI ")
                oCmd.Parameters.AddWithValue("@CodEstoqueI", Filtro.CodEstoqueI.Value)
            End If

            If Filtro.CodEstoqueF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ESTOQUE <= @CodEstoqueF ")
                oCmd.Parameters.AddWithValue("@CodEstoqueF", Filtro.CodEstoqueF.Value)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so both skip this filter.
            ' LIKE uses the value as given, so any % or _ wildcards must already be in
            ' Filtro.Nome.
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.Tipo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO = @Tipo ")
                oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
            End If

            If Filtro.TipoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO >= @TipoI ")
                oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
            End If

            If Filtro.TipoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO <= @TipoF ")
                oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The stamp value is written into the SQL text instead of being bound as a
                ' parameter. The condition keeps only rows whose integer stamp is greater than the
                ' given one.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

#End Region

#Region "SqlSelect"

    ''' <summary>
    ''' Used as the base of Carrega, CarregaAK1, CarregaArray and CarregaDT. CarregaDR reads the
    ''' columns by name, and the TOP insertion in CarregaArray and CarregaDT depends on the text
    ''' starting with a single "SELECT".
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sCmd As New System.Text.StringBuilder

        sCmd.Append("SELECT	ATIVO ")
        sCmd.Append("	,COD_BASE ")
        sCmd.Append("	,COD_EQUIPE ")
        sCmd.Append("	,COD_ESTOQUE ")
        sCmd.Append("	,NOME ")
        sCmd.Append("	,TIPO ")
        ' The cast gives the stamp as an int, which is the form stored in _Tstamp and compared
        ' with @TSTAMP in Salva's UPDATE.
        sCmd.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sCmd.Append("FROM	ESTOQUES P ")

        SqlSelect = sCmd.ToString

    End Function

#End Region

#Region "CarregaDR"

    ''' <summary>
    ''' Maps the reader's current row into obj. A DBNull column becomes Nothing, except NOME, which
    ''' becomes String.Empty. The reader must already be positioned on a row by Read.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEstoque)

        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR.Item("ATIVO")
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("COD_BASE") IsNot DBNull.Value Then
            obj._CodBase = oDR.Item("COD_BASE")
        Else
            obj._CodBase = Nothing
        End If

        If oDR.Item("COD_EQUIPE") IsNot DBNull.Value Then
            obj._CodEquipe = oDR.Item("COD_EQUIPE")
        Else
            obj._CodEquipe = Nothing
        End If

        If oDR.Item("COD_ESTOQUE") IsNot DBNull.Value Then
            obj._CodEstoque = oDR.Item("COD_ESTOQUE")
        Else
            obj._CodEstoque = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else
            ' Salva writes an empty name back as NULL, so a NULL NOME and an empty NOME both end
            ' up stored as NULL.
            obj._Nome = String.Empty
        End If

        If oDR.Item("TIPO") IsNot DBNull.Value Then
            obj._Tipo = oDR.Item("TIPO")
        Else
            obj._Tipo = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts when obj has no COD_ESTOQUE and updates otherwise. After success obj holds the new
    ''' code (on insert) and the stored TSTAMP. A failed insert leaves obj with neither, so a retry
    ''' inserts again.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim bInclusao As Boolean
        Dim SB As System.Text.StringBuilder
        Dim oApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)
        ' Read before IniciaTransacao; it decides whether this method owns the commit or rollback
        ' or leaves it to the outer caller.
        Dim bExterno As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
                With oCmd

                    SB = New System.Text.StringBuilder

                    ' The code is the deciding value. A new BOEstoque with no code takes the
                    ' INSERT path, and the identity column supplies COD_ESTOQUE.
                    If Not obj._CodEstoque.HasValue Then
                        bInclusao = True
                        SB.Append("INSERT INTO ESTOQUES( ")
                        SB.Append("	ATIVO ")
                        SB.Append("	,COD_BASE ")
                        SB.Append("	,COD_EQUIPE ")
                        SB.Append("	,NOME ")
                        SB.Append("	,TIPO ")
                        SB.Append(") VALUES ( ")
                        SB.Append("	@ATIVO ")
                        SB.Append("	,@COD_BASE ")
                        SB.Append("	,@COD_EQUIPE ")
                        SB.Append("	,@NOME ")
                        SB.Append("	,@TIPO ")
                        SB.Append(") ")
                    Else
                        SB.Append("UPDATE ESTOQUES SET ")
                        SB.Append("	ATIVO = @ATIVO ")
                        SB.Append("	,COD_BASE = @COD_BASE ")
                        SB.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                        SB.Append("	,NOME = @NOME ")
                        SB.Append("	,TIPO = @TIPO ")
                        SB.Append("WHERE	COD_ESTOQUE = @COD_ESTOQUE ")
                        .Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)
                        ' The update only applies if the row's stamp still matches the one
                        ' read with obj. The server changes the stamp on every update, so it is
                        ' read back after the save.
                        SB.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If


                    ' A missing value is sent as a DBNull parameter with an explicit SqlDbType
                    ' rather than through AddWithValue.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If

                    If obj._CodBase.HasValue Then
                        .Parameters.AddWithValue("@COD_BASE", obj._CodBase.Value)
                    Else
                        .Parameters.Add("@COD_BASE", SqlDbType.Int)
                        .Parameters("@COD_BASE").Value = DBNull.Value
                    End If

                    If obj._CodEquipe.HasValue Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If

                    ' An empty name is stored as NULL, matching how CarregaDR turns NULL back into
                    ' String.Empty.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    If obj._Tipo.HasValue Then
                        .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
                    Else
                        .Parameters.Add("@TIPO", SqlDbType.Int)
                        .Parameters("@TIPO").Value = DBNull.Value
                    End If

                    ' Zero affected rows on an update means no row has both this code and this
                    ' stamp. The error is built, this method's own transaction is rolled back, and
                    ' Exit Try skips both the stamp read-back and the commit.
                    If Opcoes.ExecutaNonQuery(oCmd, SB.ToString) = 0 Then
                        ' Stored rather than thrown, so the Finally block can still reset obj and
                        ' close the connection; the throw happens after End Try.
                        oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bExterno Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    Else
                        If bInclusao Then
                            ' The same command is reused, so the identity query runs on the
                            ' connection and transaction Opcoes attached for the INSERT.
                            oCmd.Parameters.Clear()
                            oCmd.CommandText = "SELECT @@IDENTITY"
                            ' @@IDENTITY returns the last identity value generated in the session,
                            ' which here becomes obj's new code.
                            obj._CodEstoque = CInt(oCmd.ExecuteScalar())
                        End If
                    End If

                End With
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' Runs after both insert and update, so obj always ends with the stamp the server
                ' now holds.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ESTOQUES WHERE COD_ESTOQUE = @COD_ESTOQUE"
                oCmd.Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' With an external transaction, the commit is left to the caller that opened it.
            If Not bExterno Then
                Opcoes.CommitTransacao(True)
            End If

        Catch excpt As Exception
            ' Opcoes converts the error using the "frmEstoquesColNome" label, and it is rethrown
            ' at once; the Finally block still runs before it leaves the method.
            oApplicationException = Opcoes.ExceptionInSalva(excpt, eMetodoDaException.Manutencao, "frmEstoquesColNome")
            If Not bExterno Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw oApplicationException
        Finally
            ' In a single-line If, the statement after ":" also belongs to the Then. Both the code
            ' and the stamp are cleared, but only when an insert failed.
            If bInclusao AndAlso oApplicationException IsNot Nothing Then obj._CodEstoque = Nothing : obj._Tstamp = Nothing
            'FECHA CONEXAO
            Opcoes.FinalizaConnection(True)
        End Try

        ' Reached only through the Exit Try path, because the Catch block throws on its own.
        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If

    End Sub

#End Region

#Region "Remove"

    ''' <summary>
    ''' obj must have a COD_ESTOQUE. If it has none, .Value throws, and that error goes through
    ''' ExceptionInExclusao like any other failure.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEstoque, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim SB As System.Text.StringBuilder
        Dim oApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabEstoquesSingular"), eGenero.Masculino)
        Dim bExterno As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            '//EXCLUI REGISTRO PAI
            Dim regExcluir As New BOEstoqueRemocao
            ' The BOEstoqueRemocao record is saved with the same Opcoes before the DELETE, so it
            ' joins the same transaction and is rolled back with it.
            regExcluir.CodEstoque = obj._CodEstoque.Value
            regExcluir.Salva(Opcoes)

            Using oCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
                With oCmd
                    SB = New System.Text.StringBuilder
                    SB.Append("DELETE FROM ESTOQUES ")
                    SB.Append("WHERE	COD_ESTOQUE = @COD_ESTOQUE ")
                    .Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)
                    ' The affected row count is ignored, so deleting a code that no longer exists
                    ' completes without error, unlike Salva.
                    Opcoes.ExecutaNonQuery(oCmd, SB.ToString)
                End With
            End Using
            If Not bExterno Then
                Opcoes.CommitTransacao(True)
            End If
        Catch excpt As Exception
            ' The exception is stored and thrown only after the Finally block has finalized the
            ' connection.
            oApplicationException = Opcoes.ExceptionInExclusao(excpt, eMetodoDaException.Exclusao, "frmEstoquesColNome")
            If Not bExterno Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            'FECHA CONEXAO
            Opcoes.FinalizaConnection(True)
        End Try

        ' The caller sees the converted exception after the rollback; an external transaction is
        ' left for its owner to roll back.
        If oApplicationException IsNot Nothing Then
            Throw oApplicationException
        End If

    End Sub

#End Region
#End Region

End Class
