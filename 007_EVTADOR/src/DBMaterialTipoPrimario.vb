' Reads and writes rows of the MATERIAIS_TIPOS_PRIMARIOS table for BOMaterialTipoPrimario objects
' through shared methods that take an optional BOOpcoes and get one from BOOpcoes.InicializaMAT
' when none is passed. Each public method calls InicializaConnection, builds its SQL in a
' StringBuilder, runs it through a BOOpcoes Executa helper and calls FinalizaConnection before any
' wrapped exception leaves. Most read paths share SqlSelect for the column list, MontaFiltros for
' optional conditions and CarregaDR to copy a reader row into the object's underscore fields.
' Salva and Remove run in a transaction, which they commit or roll back themselves only when
' Opcoes did not already report an outer one through bTExterna.
Imports System.Text
Imports TeldeRex

Public Class DBMaterialTipoPrimario

    Friend BOMaterialTipoPrimario As Object

    ''' <summary>
    ''' Loads the row whose COD_MTP equals CodMtp into the caller's obj and returns True. When no
    ''' row matches it returns False and leaves obj unchanged. A failure is wrapped by
    ''' ExceptionInConsulta and held in oEx, so it is thrown only after FinalizaConnection(False)
    ''' has run.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialTipoPrimario, ByVal CodMtp As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bRet As Boolean = False

        ' Passing a BOOpcoes lets several calls share it; without one a new instance comes from
        ' BOOpcoes.InicializaMAT.
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        ' Gives BOOpcoes the localized singular table name and its grammatical gender before any
        ' command runs; every public method here makes this same call first.
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            sb = New System.Text.StringBuilder()
            sb.Append(SqlSelect())
            ' SqlSelect ends with its FROM clause and a trailing space, so the WHERE can be
            ' appended directly; the key goes in as a parameter, not as SQL text.
            sb.Append("WHERE COD_MTP = @COD_MTP ")

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_MTP", CodMtp)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

                ' Only the first row is read; any further rows with the same key would be ignored.
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may still be open if Read or CarregaDR threw, so it goes to
            ' DBControl.FechaDataReader. The exception is kept in oEx instead of thrown so that
            ' FinalizaConnection below still runs.
            DBControl.FechaDataReader(oDR)
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
        Return bRet
    End Function

    ''' <summary>
    ''' Follows the same flow as Carrega but finds the row by NOME with exact equality, unlike
    ''' MontaFiltros, which matches Nome with LIKE. It returns True and fills obj from the first
    ''' matching row, or returns False.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialTipoPrimario, ByVal Nome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bRet As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")

                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
        Return bRet
    End Function

    ''' <summary>
    ''' Fills oList.Items with one ListItem per row, with NOME as text and COD_MTP as value, sorted
    ''' by NOME. It leaves out every COD_MTP that appears in oExceptionList.Items. Both lists are
    ''' typed Object and used late-bound, so each must expose an Items collection supporting Clear,
    ''' Add and Count, and the exception list's items are read as SyleNia.ListItem.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialTipoPrimario, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                ' Builds its own two-column SELECT so that TOP can go straight after SELECT.
                sb.Append("SELECT	")

                ' A MaxReg of 0 or less adds no TOP and returns all matching rows.
                If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString())

                sb.Append("COD_MTP, NOME ")
                ' The alias P is needed because MontaFiltros writes every condition against P.
                sb.Append("FROM	MATERIAIS_TIPOS_PRIMARIOS AS P ")

                ' bWhere is the WHERE flag here, so the exclusion clause below knows whether
                ' MontaFiltros already opened a WHERE.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' The exclusion is added only when the list has items; a Nothing or empty
                ' exception list leaves the query as MontaFiltros built it.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_MTP NOT IN ( ")
                    Dim oListIN As New System.Text.StringBuilder()
                    ' Each Value is parsed as Long and written back as plain number text, so "007"
                    ' becomes 7. A value that does not parse throws, which the Catch below wraps
                    ' through ExceptionInConsulta. Example: values "3" and "12" produce COD_MTP
                    ' NOT IN ( 3,12 ).
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If oListIN.Length > 0 Then oListIN.Append(",")
                        oListIN.Append(Long.Parse(oItem.Value).ToString())
                    Next
                    sb.Append(oListIN.ToString())
                    sb.Append(" ) ")

                End If

                ' ORDER BY 2 sorts on the second selected column, NOME, which is also the item
                ' text.
                sb.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

                ' The list is cleared only after ExecutaDataReader returned, so a query that fails
                ' leaves the previous items in place.
                oList.Items.Clear()
                While oDR.Read()
                    ' oDR(1) is NOME and oDR(0) is COD_MTP, so each item shows the name and
                    ' carries the key as text. A NULL NOME makes CStr throw, which ends the load
                    ' through the Catch.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
    End Sub

    ''' <summary>
    ''' Returns one new BOMaterialTipoPrimario for each row that matches Filtro, in whatever order
    ''' the server returns, since no ORDER BY is added. When nothing matches, the result is a
    ''' zero-length array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoPrimario, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoPrimario()
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim aObj As New System.Collections.ArrayList()

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                sb.Append(SqlSelect())

                ' Replace changes every occurrence of SELECT, and SqlSelect contains the word only
                ' at its start. It runs before MontaFiltros, so filter text is untouched; MaxReg
                ' 50 yields SELECT TOP 50 followed by the column list.
                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString()))

                ' bWhere starts False because SqlSelect has no WHERE, so the first active filter
                ' opens one.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

                While oDR.Read()
                    Dim o As New BOMaterialTipoPrimario()
                    CarregaDR(oDR, o)
                    aObj.Add(o)
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
        ' ToArray with the element type turns the untyped ArrayList into a typed
        ' BOMaterialTipoPrimario array.
        Return CType(aObj.ToArray(GetType(BOMaterialTipoPrimario)), BOMaterialTipoPrimario())
    End Function

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray but returns the DataTable from
    ''' ExecutaDataAdapter instead of objects. No reader is opened, so the Catch only wraps the
    ''' exception, and dt is not returned when oEx is set.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoPrimario, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New System.Data.DataTable()

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                sb.Append(SqlSelect())

                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString()))

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString())
            End Using
        Catch ex As Exception
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
        Return dt
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipoPrimario, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub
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
        If Filtro.CodMtp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_MTP = @CodMtp ")
            oCmd.Parameters.AddWithValue("@CodMtp", Filtro.CodMtp.Value)
        End If
        If Filtro.CodMtpI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            ' CodMtpI and CodMtpF are the inclusive lower and upper bounds of a range and work
            ' alone or together. Example: 10 and 20 keep keys 10 through 20. CodPadrao and Tipo
            ' follow the same I/F pattern.
            sb.Append("	P.COD_MTP >= @CodMtpI ")
            oCmd.Parameters.AddWithValue("@CodMtpI", Filtro.CodMtpI.Value)
        End If
        If Filtro.CodMtpF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_MTP <= @CodMtpF ")
            oCmd.Parameters.AddWithValue("@CodMtpF", Filtro.CodMtpF.Value)
        End If
        If Filtro.CodMtpDiferente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            ' CodMtpDiferente excludes one key, for example the row being edited when checking
            ' other rows.
            sb.Append("	P.COD_MTP <> @CodMtpDiferente ")
            oCmd.Parameters.AddWithValue("@CodMtpDiferente", Filtro.CodMtpDiferente.Value)
        End If
        If Filtro.CodPadrao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PADRAO = @CodPadrao ")
            oCmd.Parameters.AddWithValue("@CodPadrao", Filtro.CodPadrao.Value)
        End If
        If Filtro.CodPadraoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PADRAO >= @CodPadraoI ")
            oCmd.Parameters.AddWithValue("@CodPadraoI", Filtro.CodPadraoI.Value)
        End If
        If Filtro.CodPadraoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PADRAO <= @CodPadraoF ")
            oCmd.Parameters.AddWithValue("@CodPadraoF", Filtro.CodPadraoF.Value)
        End If
        ' In VB a Nothing string compares equal to String.Empty, so Nothing also skips this
        ' condition. Dcb, Descricao and Nome are passed to LIKE unchanged, so any % or _ wildcards
        ' must already be in the value; without them the whole value must match.
        If Filtro.Dcb <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.DCB LIKE @Dcb ")
            oCmd.Parameters.AddWithValue("@Dcb", Filtro.Dcb)
        End If
        If Filtro.Descricao <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.DESCRICAO LIKE @Descricao ")
            oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
        End If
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
        ' Only True adds IS NULL; False or no value adds nothing, so False does not mean IS NOT
        ' NULL.
        If Filtro.CodPadraoIsNull.HasValue AndAlso Filtro.CodPadraoIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PADRAO IS NULL ")
        End If
        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            ' Keeps rows whose TSTAMP, cast to INT as in SqlSelect, is above Filtro.Timestamp.
            ' Example: 1000 keeps rows whose cast stamp is 1001 or higher.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared column list and the FROM clause with alias P and a trailing space, but no
    ''' WHERE, so callers or MontaFiltros can append conditions. CarregaDR reads these exact column
    ''' names.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder()

        sb.Append("SELECT	ATIVO ")
        sb.Append("	,COD_MTP ")
        sb.Append("	,COD_PADRAO ")
        sb.Append("	,DCB ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,NOME ")
        sb.Append("	,TIPO ")
        ' TSTAMP is returned as an INT so that CarregaDR can read it as Integer?. Salva casts
        ' the column to INT the same way for the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	MATERIAIS_TIPOS_PRIMARIOS P ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields. NULL numeric and bit columns become
    ''' Nothing, and NULL text columns become String.Empty, the same form Salva turns back into
    ''' NULL. DirectCast to Integer? or Boolean? needs the column to arrive as exactly int or bit,
    ''' so a change of column type in the SELECT breaks these lines.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialTipoPrimario)
        If oDR("ATIVO") IsNot System.DBNull.Value Then
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_MTP") IsNot System.DBNull.Value Then
            obj._CodMtp = DirectCast(oDR("COD_MTP"), Integer?)
        Else
            obj._CodMtp = Nothing
        End If
        If oDR("COD_PADRAO") IsNot System.DBNull.Value Then
            obj._CodPadrao = DirectCast(oDR("COD_PADRAO"), Integer?)
        Else
            obj._CodPadrao = Nothing
        End If
        If oDR("DCB") IsNot System.DBNull.Value Then
            obj._Dcb = CStr(oDR("DCB"))
        Else
            obj._Dcb = String.Empty
        End If
        If oDR("DESCRICAO") IsNot System.DBNull.Value Then
            obj._Descricao = CStr(oDR("DESCRICAO"))
        Else
            obj._Descricao = String.Empty
        End If
        If oDR("NOME") IsNot System.DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TIPO") IsNot System.DBNull.Value Then
            obj._Tipo = DirectCast(oDR("TIPO"), Integer?)
        Else
            obj._Tipo = Nothing
        End If
        If oDR("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj when _CodMtp has no value and otherwise updates the row with that key, then
    ''' reads back _CodMtp after an insert and _Tstamp in both cases. When the write affects no row,
    ''' for example because the key is gone or the stamp changed, oEx is set from
    ''' ExceptionInExecuteNonQuery, a transaction Salva owns is rolled back, and the read-backs are
    ''' skipped. A SqlException is wrapped by ExceptionInSalva and rethrown.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialTipoPrimario, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim bTransacaoExterna As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        ' Read before IniciaTransacao; when True the caller owns the transaction, so Salva neither
        ' commits nor rolls back.
        bTransacaoExterna = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                With oCmd
                    ' A missing key is the only signal for insert; COD_MTP is left out of the
                    ' column list because the database generates it, and it is fetched afterwards
                    ' with @@IDENTITY.
                    If Not obj._CodMtp.HasValue Then
                        bInsert = True
                        sb.Append("INSERT INTO MATERIAIS_TIPOS_PRIMARIOS( ")
                        sb.Append("	ATIVO ")
                        sb.Append("	,COD_PADRAO ")
                        sb.Append("	,DCB ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append("	,NOME ")
                        sb.Append("	,TIPO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ATIVO ")
                        sb.Append("	,@COD_PADRAO ")
                        sb.Append("	,@DCB ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append("	,@NOME ")
                        sb.Append("	,@TIPO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE MATERIAIS_TIPOS_PRIMARIOS SET ")
                        sb.Append("	ATIVO = @ATIVO ")
                        sb.Append("	,COD_PADRAO = @COD_PADRAO ")
                        sb.Append("	,DCB = @DCB ")
                        sb.Append("	,DESCRICAO = @DESCRICAO ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("	,TIPO = @TIPO ")
                        sb.Append("WHERE	COD_MTP = @COD_MTP ")
                        ' The key parameter is added only on the update branch, since the INSERT
                        ' text has no @COD_MTP.
                        .Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)

                        ' The timestamp check makes the update fail when the row changed after
                        ' it was read: TSTAMP travels as an INT (see SqlSelect) and the
                        ' stored rowversion is cast to INT the same way to compare.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' When a value is absent, its parameter is added with an explicit SqlDbType
                    ' and DBNull, so the column is written as NULL. Empty strings for DCB,
                    ' DESCRICAO and NOME are also stored as NULL, and CarregaDR turns them back
                    ' into String.Empty.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = System.DBNull.Value
                    End If
                    If obj._CodPadrao.HasValue Then
                        .Parameters.AddWithValue("@COD_PADRAO", obj._CodPadrao.Value)
                    Else
                        .Parameters.Add("@COD_PADRAO", SqlDbType.Int)
                        .Parameters("@COD_PADRAO").Value = System.DBNull.Value
                    End If
                    If obj._Dcb <> String.Empty Then
                        .Parameters.AddWithValue("@DCB", obj._Dcb)
                    Else
                        .Parameters.Add("@DCB", SqlDbType.VarChar)
                        .Parameters("@DCB").Value = System.DBNull.Value
                    End If
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = System.DBNull.Value
                    End If
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = System.DBNull.Value
                    End If
                    If obj._Tipo.HasValue Then
                        .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)
                    Else
                        .Parameters.Add("@TIPO", SqlDbType.Int)
                        .Parameters("@TIPO").Value = System.DBNull.Value
                    End If

                    ' Zero affected rows means the UPDATE found no row with both the key and the
                    ' stamp. Exit Try jumps to Finally, skipping the identity and stamp reads, and
                    ' oEx is thrown after it.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString()) = 0 Then
                        oEx = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If

                    ' ExecuteScalar is called on oCmd directly, relying on the connection and
                    ' transaction that ExecutaNonQuery left on it; the parameters are cleared
                    ' first because the new statement takes none.
                    If bInsert Then
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodMtp = CInt(.ExecuteScalar())
                    End If
                End With
                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value.
                    oCmd.Parameters.Clear()
                    ' Runs after both insert and update, inside the same transaction and before
                    ' the commit below.
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_TIPOS_PRIMARIOS WHERE COD_MTP = @COD_MTP"
                    oCmd.Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' The commit comes only after the stamp read-back, so a SqlException there still rolls
            ' back the write when Salva owns the transaction.
            If Not bTransacaoExterna Then Opcoes.CommitTransacao(True)
        Catch ex As SqlClient.SqlException
            ' The wrapped exception is thrown from inside the Catch; Finally still runs, resetting
            ' the key and calling FinalizaConnection.
            oEx = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisTiposPrimariosColNome")
            If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
            Throw oEx
        Finally
            ' bInsert is True only on the insert branch, so an existing key is never cleared.
            ' After a failed insert, the object goes back to having no key and is treated as new
            ' on the next Salva.
            If bInsert AndAlso oEx IsNot Nothing Then obj._CodMtp = Nothing
            Opcoes.FinalizaConnection(True)
        End Try

        If oEx IsNot Nothing Then Throw oEx
    End Sub

    ''' <summary>
    ''' Deletes obj's row by COD_MTP after first saving a BOMaterialTipoPrimarioRemocao record for
    ''' the same key with the same Opcoes. Both writes therefore fall in one transaction, committed
    ''' or rolled back together when Remove owns it. A missing _CodMtp makes .Value throw, and that
    ''' is wrapped by ExceptionInExclusao like any other failure.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialTipoPrimario, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bTransacaoExterna As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        bTransacaoExterna = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            ' The removal record is written before the DELETE, so if its Salva fails the row is
            ' not deleted.
            Dim oRem As New BOMaterialTipoPrimarioRemocao()
            With oRem
                .CodMtp = obj._CodMtp.Value
                .Salva(Opcoes)
            End With

            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                sb.Append("DELETE FROM MATERIAIS_TIPOS_PRIMARIOS ")
                sb.Append("WHERE	COD_MTP = @COD_MTP ")

                oCmd.Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)

                ' The affected-row count is not read, so deleting a key that has no row completes
                ' without an exception.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString())
            End Using

            If Not bTransacaoExterna Then Opcoes.CommitTransacao(True)
        Catch ex As Exception
            ' Every exception type is caught here, wrapped, and thrown only after
            ' FinalizaConnection in Finally.
            oEx = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If oEx IsNot Nothing Then Throw oEx
    End Sub

    ''' <summary>
    ''' Fills oList with the COD_MTP/NOME pairs of rows whose COD_PADRAO equals CodPadrao, sorted by
    ''' NOME, using the same ListItem layout as CarregaListaAK1Excecao. MaxReg limits the count with
    ''' TOP the same way.
    ''' </summary>
    Public Shared Sub CarregaFilhos(ByVal oList As Object, ByVal CodPadrao As Integer?, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oEx As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMaterialTipoPrimarioSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sb = New System.Text.StringBuilder()
                sb.Append("SELECT	")

                If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString())

                sb.Append("P.COD_MTP, P.NOME ")
                sb.Append("FROM	MATERIAIS_TIPOS_PRIMARIOS P ")
                ' Only this equality on COD_PADRAO is applied; MontaFiltros is not used, so no
                ' Ativo or other condition is added.
                sb.Append("WHERE COD_PADRAO = @CodPadrao ")
                oCmd.Parameters.AddWithValue("@CodPadrao", CodPadrao)
                sb.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())

                ' As in CarregaListaAK1Excecao, the list is cleared only after the query ran, and
                ' each item takes NOME as text and COD_MTP as value.
                oList.Items.Clear()
                While oDR.Read()
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If oEx IsNot Nothing Then Throw oEx
    End Sub

End Class
