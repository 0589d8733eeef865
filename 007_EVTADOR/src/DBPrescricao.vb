' Reads and writes rows of the PRESCRICOES table for BOPrescricao objects over ADO.NET. Every read
' builds its query from the column list in SqlSelect, adds WHERE clauses from a FiltroPrescricao
' through MontaFiltros, and copies each row into an object through CarregaDR. Salva inserts or
' updates a row, and Remove deletes one after saving a removal record. Each public method defaults
' Opcoes, opens the connection through it, records any exception through it, releases the
' connection and only then throws. That order lets the connection close before the error reaches
' the caller.
Imports EVTADOR.DBControl
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient

#If TARGET_VERS < "PHP" Then

''' <summary>
''' All methods are Shared and take their connection, transaction and error wrapping from the
''' BOOpcoes passed in. A caller can therefore chain several calls on one BOOpcoes, and so on one
''' connection and transaction.
''' </summary>
Public Class DBPrescricao

#Region "Carrega"

    Friend BOPrescricao As Object

    ''' <summary>
    ''' Fills obj from the row whose COD_PRESCRICAO equals CodPrescricao and returns True. If no row
    ''' matches it returns False and leaves obj as it was. obj must already exist, because CarregaDR
    ''' writes into its fields and does not create it.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPrescricao, ByVal CodPrescricao As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sSQL As StringBuilder
        Dim oExce As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLocalizou As Boolean = False

        ' With no Opcoes supplied, a default from BOOpcoes.InicializaMAT is used, so the call runs
        ' on its own connection.
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        Try
            sSQL = New StringBuilder()
            sSQL.Append(SqlSelect)
            ' SqlSelect ends with "FROM PRESCRICOES P " and its trailing space, so this WHERE can
            ' be appended directly.
            sSQL.Append("WHERE  COD_PRESCRICAO = @COD_PRESCRICAO ")

            Using oCmd As New SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", CodPrescricao)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)
                ' COD_PRESCRICAO is matched by equality, so at most the first row returned is
                ' read. Read returning False leaves bLocalizou False.
                If oDR.Read Then
                    bLocalizou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' Errors are caught here rather than thrown, so the open reader is closed first and
            ' the exception is converted by Opcoes into the ApplicationException thrown later.
            FechaDataReader(oDR)
            oExce = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        ' Runs on success and on failure alike, because the catch above only stores the exception.
        ' The connection is released before anything is thrown.
        Opcoes.FinalizaConnection(False)

        If oExce IsNot Nothing Then Throw oExce

        Return bLocalizou
    End Function

    ''' <summary>
    ''' Returns True when at least one row satisfies Filtro. A Nothing filter adds no WHERE, so the
    ''' result is True whenever the table has any row.
    ''' </summary>
    Public Shared Function Existe(ByVal Filtro As FiltroPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim SQL As StringBuilder
        Dim oExce As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExiste As Boolean = False
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlCommand
                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                ' Replace changes every "SELECT" in the text, but SqlSelect contains that word
                ' once, so the result is "SELECT TOP 1 COD_APRESENTACAO ...". Only one row is
                ' fetched, since only its presence matters.
                SQL.Replace("SELECT", "SELECT TOP 1")
                ' bWhere starts False, so the first active filter writes " WHERE " and every later
                ' one writes " AND ".
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
                If oDR.Read() Then
                    bExiste = True
                End If

                oDR.Close()
                ' The reader is set to Nothing after closing, so it is not handled again in the
                ' catch.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oExce = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oExce IsNot Nothing Then Throw oExce

        Return bExiste
    End Function

    ''' <summary>
    ''' Returns one new BOPrescricao per matching row, in the order the database returns them, since
    ''' no ORDER BY is added. With no match the result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOPrescricao()
        Dim SQL As StringBuilder
        Dim oExce As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim aRetorno As New ArrayList

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        Try
            Dim obj As BOPrescricao

            Using oCmd As New SqlCommand
                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                ' MaxReg of 0 or below means no limit. For example, MaxReg = 50 turns the query
                ' into "SELECT TOP 50 COD_APRESENTACAO ...".
                If MaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, SQL, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
                ' A new object is created for each row. Reusing one would leave every array entry
                ' pointing to the same instance, holding the last row.
                Do While oDR.Read()
                    obj = New BOPrescricao
                    CarregaDR(oDR, obj)
                    aRetorno.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oExce = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oExce IsNot Nothing Then Throw oExce

        ' The untyped ArrayList is converted to a typed BOPrescricao array through ToArray with
        ' the element type.
        Return CType(aRetorno.ToArray(GetType(BOPrescricao)), BOPrescricao())
    End Function

    ''' <summary>
    ''' Same query as CarregaArray, but the rows come back as a DataTable. Its columns are named as
    ''' in SqlSelect, including the TSTAMP alias holding the INT value.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim SQL As StringBuilder
        Dim oExce As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oTab As New DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlCommand
                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                If MaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, SQL, oCmd, bWhere)
                ' The data adapter fills the table itself, so there is no reader to close in the
                ' catch below. On an error, oTab keeps the empty table created above, but the
                ' stored exception is thrown before it is returned.
                oTab = Opcoes.ExecutaDataAdapter(oCmd, SQL.ToString)
            End Using
        Catch ex As Exception
            oExce = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oExce IsNot Nothing Then Throw oExce

        Return oTab
    End Function

    ''' <summary>
    ''' Appends one condition to sb and one matching parameter to oCmd for each filter field that is
    ''' set, in a fixed order. bWhere is ByRef so the caller can see whether a WHERE was written. A
    ''' caller that has already appended its own WHERE can pass True to get AND instead.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPrescricao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodApresentacao.HasValue Then
                ' Each block repeats this step. The first condition opens the WHERE and later ones
                ' join with AND, so all filters combine as a conjunction.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO = @CodApresentacao ")
                oCmd.Parameters.AddWithValue("@CodApresentacao", Filtro.CodApresentacao.Value)
            End If
            If Filtro.CodApresentacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO >= @CodApresentacaoI ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoI", Filtro.CodApresentacaoI.Value)
            End If
            If Filtro.CodApresentacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_APRESENTACAO <= @CodApresentacaoF ")
                oCmd.Parameters.AddWithValue("@CodApresentacaoF", Filtro.CodApresentacaoF.Value)
            End If
            ' Equality and range fields can be set together; they are simply ANDed. Setting CodMt
            ' with CodMtI or CodMtF only narrows the result further.
            If Filtro.CodMt.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT = @CodMt ")
                oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
            End If
            If Filtro.CodMtI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT >= @CodMtI ")
                oCmd.Parameters.AddWithValue("@CodMtI", Filtro.CodMtI.Value)
            End If
            If Filtro.CodMtF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT <= @CodMtF ")
                oCmd.Parameters.AddWithValue("@CodMtF", Filtro.CodMtF.Value)
            End If
            If Filtro.CodMtOrigem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT_ORIGEM = @CodMtOrigem ")
                oCmd.Parameters.AddWithValue("@CodMtOrigem", Filtro.CodMtOrigem.Value)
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
            If Filtro.CodPrescricao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO = @CodPrescricao ")
                oCmd.Parameters.AddWithValue("@CodPrescricao", Filtro.CodPrescricao.Value)
            End If
            If Filtro.CodPrescricaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO >= @CodPrescricaoI ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoI", Filtro.CodPrescricaoI.Value)
            End If
            If Filtro.CodPrescricaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO <= @CodPrescricaoF ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoF", Filtro.CodPrescricaoF.Value)
            End If
            If Filtro.CodPrescricaoProcedimento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO = @CodPrescricaoProcedimento ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimento", Filtro.CodPrescricaoProcedimento.Value)
            End If
            If Filtro.CodPrescricaoProcedimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO >= @CodPrescricaoProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoI", Filtro.CodPrescricaoProcedimentoI.Value)
            End If
            If Filtro.CodPrescricaoProcedimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO <= @CodPrescricaoProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoF", Filtro.CodPrescricaoProcedimentoF.Value)
            End If
            If Filtro.CodUm.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM = @CodUm ")
                oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
            End If
            If Filtro.CodUmI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM >= @CodUmI ")
                oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUmI.Value)
            End If
            If Filtro.CodUmF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM <= @CodUmF ")
                oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUmF.Value)
            End If
            If Filtro.CodUmPrescricao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM_PRESCRICAO = @CodUmPrescricao ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricao", Filtro.CodUmPrescricao.Value)
            End If
            If Filtro.CodUmPrescricaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM_PRESCRICAO >= @CodUmPrescricaoI ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricaoI", Filtro.CodUmPrescricaoI.Value)
            End If
            If Filtro.CodUmPrescricaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM_PRESCRICAO <= @CodUmPrescricaoF ")
                oCmd.Parameters.AddWithValue("@CodUmPrescricaoF", Filtro.CodUmPrescricaoF.Value)
            End If
            ' QUANTIDADE and QUANTIDADE_PRESCRITA use the same equality and range pattern as the
            ' codes, with the filter's value passed as is.
            If Filtro.Quantidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE = @Quantidade ")
                oCmd.Parameters.AddWithValue("@Quantidade", Filtro.Quantidade.Value)
            End If
            If Filtro.QuantidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE >= @QuantidadeI ")
                oCmd.Parameters.AddWithValue("@QuantidadeI", Filtro.QuantidadeI.Value)
            End If
            If Filtro.QuantidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE <= @QuantidadeF ")
                oCmd.Parameters.AddWithValue("@QuantidadeF", Filtro.QuantidadeF.Value)
            End If
            If Filtro.QuantidadePrescrita.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE_PRESCRITA = @QuantidadePrescrita ")
                oCmd.Parameters.AddWithValue("@QuantidadePrescrita", Filtro.QuantidadePrescrita.Value)
            End If
            If Filtro.QuantidadePrescritaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE_PRESCRITA >= @QuantidadePrescritaI ")
                oCmd.Parameters.AddWithValue("@QuantidadePrescritaI", Filtro.QuantidadePrescritaI.Value)
            End If
            If Filtro.QuantidadePrescritaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE_PRESCRITA <= @QuantidadePrescritaF ")
                oCmd.Parameters.AddWithValue("@QuantidadePrescritaF", Filtro.QuantidadePrescritaF.Value)
            End If
            ' This filter is strictly greater than, unlike the inclusive ranges. It compares the
            ' TSTAMP column cast to INT, which is the same form SqlSelect returns, so a TSTAMP
            ' value read earlier can be passed back to get only rows with a higher one.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" CAST(P.TSTAMP AS INT) > @Timestamp ")
                oCmd.Parameters.AddWithValue("@Timestamp", Filtro.Timestamp.Value)
            End If
            ' In Visual Basic, comparing Nothing with String.Empty gives equality, so a Uid of
            ' Nothing or "" adds no filter. The value goes into LIKE unchanged, so any % or _
            ' wildcards the caller includes take effect.
            If Filtro.Uid <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.UID LIKE @Uid ")
                oCmd.Parameters.AddWithValue("@Uid", Filtro.Uid)
            End If
            ' A list that is present always adds a condition, even when it is empty. A Nothing
            ' list adds nothing.
            If Filtro.ListaCodPrescricaoProcedimento IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.ListaCodPrescricaoProcedimento.Count > 0 Then
                    Dim sAux As New StringBuilder
                    ' The codes are written into the SQL text as integer literals, not parameters.
                    ' For the list {3, 7}, sAux becomes ",3,7", Substring(1) drops the leading
                    ' comma, and the clause is "P.COD_PRESCRICAO_PROCEDIMENTO IN ( 3,7 )".
                    For Each nCod As Integer In Filtro.ListaCodPrescricaoProcedimento
                        sAux.AppendFormat(",{0}", nCod.ToString)
                    Next
                    sb.AppendFormat("	P.COD_PRESCRICAO_PROCEDIMENTO IN ( {0} ) ", sAux.ToString.Substring(1))
                Else
                    ' An empty list must match no rows, and "IN ( )" is not valid SQL, so the
                    ' always-false 1=0 is used. A WHERE or AND was already written above, so the
                    ' clause stays well formed.
                    sb.Append("	1=0 ")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list, with the alias P that MontaFiltros uses. Column names here
    ''' must match the names CarregaDR reads. Text appended after it must start with WHERE, since
    ''' the string ends at the FROM clause.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder()

        sb.Append("SELECT	COD_APRESENTACAO ")
        sb.Append("	,COD_MT ")
        sb.Append("	,COD_MT_ORIGEM ")
        sb.Append("	,COD_MTP ")
        sb.Append("	,COD_PRESCRICAO ")
        sb.Append("	,COD_PRESCRICAO_PROCEDIMENTO ")
        sb.Append("	,COD_UM ")
        sb.Append("	,COD_UM_PRESCRICAO ")
        sb.Append("	,QUANTIDADE ")
        sb.Append("	,QUANTIDADE_PRESCRITA ")
        ' TSTAMP is returned as INT under its own name. This is the value stored in _Tstamp and
        ' later compared by the INT cast in Salva's UPDATE.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,UID ")
        sb.Append("FROM	PRESCRICOES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's backing fields. DBNull becomes Nothing, which for
    ''' the nullable fields means HasValue is False. A column missing from the reader would make the
    ''' lookup by name throw.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPrescricao)
        If oDR("COD_APRESENTACAO") IsNot DBNull.Value Then
            obj._CodApresentacao = oDR("COD_APRESENTACAO")
        Else
            obj._CodApresentacao = Nothing
        End If
        If oDR("COD_MT") IsNot DBNull.Value Then
            obj._CodMt = oDR("COD_MT")
        Else
            obj._CodMt = Nothing
        End If
        If oDR("COD_MT_ORIGEM") IsNot DBNull.Value Then
            obj._CodMtOrigem = oDR("COD_MT_ORIGEM")
        Else
            obj._CodMtOrigem = Nothing
        End If
        If oDR("COD_MTP") IsNot DBNull.Value Then
            obj._CodMtp = oDR("COD_MTP")
        Else
            obj._CodMtp = Nothing
        End If
        If oDR("COD_PRESCRICAO") IsNot DBNull.Value Then
            obj._CodPrescricao = oDR("COD_PRESCRICAO")
        Else
            obj._CodPrescricao = Nothing
        End If
        If oDR("COD_PRESCRICAO_PROCEDIMENTO") IsNot DBNull.Value Then
            obj._CodPrescricaoProcedimento = oDR("COD_PRESCRICAO_PROCEDIMENTO")
        Else
            obj._CodPrescricaoProcedimento = Nothing
        End If
        If oDR("COD_UM") IsNot DBNull.Value Then
            obj._CodUm = oDR("COD_UM")
        Else
            obj._CodUm = Nothing
        End If
        If oDR("COD_UM_PRESCRICAO") IsNot DBNull.Value Then
            obj._CodUmPrescricao = oDR("COD_UM_PRESCRICAO")
        Else
            obj._CodUmPrescricao = Nothing
        End If
        If oDR("QUANTIDADE") IsNot DBNull.Value Then
            obj._Quantidade = oDR("QUANTIDADE")
        Else
            obj._Quantidade = Nothing
        End If
        If oDR("QUANTIDADE_PRESCRITA") IsNot DBNull.Value Then
            obj._QuantidadePrescrita = oDR("QUANTIDADE_PRESCRITA")
        Else
            obj._QuantidadePrescrita = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            ' Holds the INT-cast TSTAMP from SqlSelect. Salva sends this value back to detect
            ' concurrent changes.
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("UID") IsNot DBNull.Value Then
            obj._Uid = oDR("UID")
        Else
            ' UID alone maps NULL to String.Empty. Salva treats an empty UID as NULL again, so a
            ' NULL survives a load and save.
            obj._Uid = String.Empty
        End If
    End Sub

#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts obj when _CodPrescricao has no value, otherwise updates that row. After success, obj
    ''' holds the database key and the current TSTAMP. obj is ByRef, but only its fields are
    ''' changed.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim oExce As ApplicationException = Nothing
        Dim sSQL As StringBuilder
        Dim bInsert As Boolean
        Dim bTransExterna As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        ' Read before IniciaTransacao, so it shows whether the caller already had a transaction
        ' open. When it is True, this method never commits or rolls back and leaves that to the
        ' caller.
        bTransExterna = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand
                sSQL = New StringBuilder

                With oCmd
                    ' A missing key is what marks a new record. For a loaded or saved object the
                    ' key is set, so the object is updated rather than inserted again.
                    If Not obj._CodPrescricao.HasValue Then
                        bInsert = True
                        ' COD_PRESCRICAO and TSTAMP are not in the column list. The new key is
                        ' fetched through @@IDENTITY after the insert, and TSTAMP is read back at
                        ' the end.
                        sSQL.Append("INSERT INTO PRESCRICOES( ")
                        sSQL.Append("	COD_APRESENTACAO ")
                        sSQL.Append("	,COD_MT ")
                        sSQL.Append("	,COD_MT_ORIGEM ")
                        sSQL.Append("	,COD_MTP ")
                        sSQL.Append("	,COD_PRESCRICAO_PROCEDIMENTO ")
                        sSQL.Append("	,COD_UM ")
                        sSQL.Append("	,COD_UM_PRESCRICAO ")
                        sSQL.Append("	,QUANTIDADE ")
                        sSQL.Append("	,QUANTIDADE_PRESCRITA ")
                        sSQL.Append("	,UID ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_APRESENTACAO ")
                        sSQL.Append("	,@COD_MT ")
                        sSQL.Append("	,@COD_MT_ORIGEM ")
                        sSQL.Append("	,@COD_MTP ")
                        sSQL.Append("	,@COD_PRESCRICAO_PROCEDIMENTO ")
                        sSQL.Append("	,@COD_UM ")
                        sSQL.Append("	,@COD_UM_PRESCRICAO ")
                        sSQL.Append("	,@QUANTIDADE ")
                        sSQL.Append("	,@QUANTIDADE_PRESCRITA ")
                        sSQL.Append("	,@UID ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE PRESCRICOES SET ")
                        sSQL.Append("	COD_APRESENTACAO = @COD_APRESENTACAO ")
                        sSQL.Append("	,COD_MT = @COD_MT ")
                        sSQL.Append("	,COD_MT_ORIGEM = @COD_MT_ORIGEM ")
                        sSQL.Append("	,COD_MTP = @COD_MTP ")
                        sSQL.Append("	,COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")
                        sSQL.Append("	,COD_UM = @COD_UM ")
                        sSQL.Append("	,COD_UM_PRESCRICAO = @COD_UM_PRESCRICAO ")
                        sSQL.Append("	,QUANTIDADE = @QUANTIDADE ")
                        sSQL.Append("	,QUANTIDADE_PRESCRITA = @QUANTIDADE_PRESCRITA ")
                        sSQL.Append("	,UID = @UID ")
                        sSQL.Append("WHERE	COD_PRESCRICAO = @COD_PRESCRICAO ")
                        .Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)
                        ' Optimistic concurrency: the UPDATE touches the row only if its TSTAMP
                        ' still equals the value read at load time. _Tstamp holds the INT form
                        ' produced by SqlSelect, so the column is cast to INT here to compare.
                        ' If another save changed the row since, no row matches.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Every absent nullable field is sent as a NULL with an explicit SqlDbType:
                    ' Int for codes and Decimal for the two quantities. The INSERT and UPDATE
                    ' texts reference all of these parameters, so each must be added in both
                    ' branches.
                    If obj._CodApresentacao.HasValue Then
                        .Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
                    Else
                        .Parameters.Add("@COD_APRESENTACAO", SqlDbType.Int)
                        .Parameters("@COD_APRESENTACAO").Value = DBNull.Value
                    End If
                    If obj._CodMt.HasValue Then
                        .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                    Else
                        .Parameters.Add("@COD_MT", SqlDbType.Int)
                        .Parameters("@COD_MT").Value = DBNull.Value
                    End If
                    If obj._CodMtOrigem.HasValue Then
                        .Parameters.AddWithValue("@COD_MT_ORIGEM", obj._CodMtOrigem.Value)
                    Else
                        .Parameters.Add("@COD_MT_ORIGEM", SqlDbType.Int)
                        .Parameters("@COD_MT_ORIGEM").Value = DBNull.Value
                    End If
                    If obj._CodMtp.HasValue Then
                        .Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
                    Else
                        .Parameters.Add("@COD_MTP", SqlDbType.Int)
                        .Parameters("@COD_MTP").Value = DBNull.Value
                    End If
                    If obj._CodPrescricaoProcedimento.HasValue Then
                        .Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
                    Else
                        .Parameters.Add("@COD_PRESCRICAO_PROCEDIMENTO", SqlDbType.Int)
                        .Parameters("@COD_PRESCRICAO_PROCEDIMENTO").Value = DBNull.Value
                    End If
                    If obj._CodUm.HasValue Then
                        .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
                    Else
                        .Parameters.Add("@COD_UM", SqlDbType.Int)
                        .Parameters("@COD_UM").Value = DBNull.Value
                    End If
                    If obj._CodUmPrescricao.HasValue Then
                        .Parameters.AddWithValue("@COD_UM_PRESCRICAO", obj._CodUmPrescricao.Value)
                    Else
                        .Parameters.Add("@COD_UM_PRESCRICAO", SqlDbType.Int)
                        .Parameters("@COD_UM_PRESCRICAO").Value = DBNull.Value
                    End If
                    If obj._Quantidade.HasValue Then
                        .Parameters.AddWithValue("@QUANTIDADE", obj._Quantidade.Value)
                    Else
                        .Parameters.Add("@QUANTIDADE", SqlDbType.Decimal)
                        .Parameters("@QUANTIDADE").Value = DBNull.Value
                    End If
                    If obj._QuantidadePrescrita.HasValue Then
                        .Parameters.AddWithValue("@QUANTIDADE_PRESCRITA", obj._QuantidadePrescrita.Value)
                    Else
                        .Parameters.Add("@QUANTIDADE_PRESCRITA", SqlDbType.Decimal)
                        .Parameters("@QUANTIDADE_PRESCRITA").Value = DBNull.Value
                    End If
                    ' Nothing or an empty UID is stored as NULL, typed VarChar.
                    If obj._Uid <> String.Empty Then
                        .Parameters.AddWithValue("@UID", obj._Uid)
                    Else
                        .Parameters.Add("@UID", SqlDbType.VarChar)
                        .Parameters("@UID").Value = DBNull.Value
                    End If
                    ' Zero affected rows means the UPDATE's key or TSTAMP did not match, or
                    ' nothing was inserted. The error is built with an empty message, the
                    ' transaction is rolled back if this method opened it, and Exit Try skips the
                    ' key and TSTAMP reads and the commit. Finally and the throw at the end then
                    ' run.
                    If Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString) = 0 Then
                        oExce = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bTransExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                ' ExecuteScalar is called directly on oCmd, with no connection set in this method.
                ' It uses whatever connection ExecutaNonQuery left on the command. @@IDENTITY
                ' returns the last identity value generated on that connection, which becomes the
                ' object's key.
                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPrescricao = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' Read for both inserts and updates, by the key that is now always set.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PRESCRICOES WHERE COD_PRESCRICAO = @COD_PRESCRICAO"
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using

            ' Commits only a transaction that this call started. The new key and TSTAMP are
            ' already in obj at this point.
            If Not bTransExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' Converts the exception, naming the form column tied to COD_PRESCRICAO, rolls back an
            ' own transaction and throws at once. Finally still runs before the exception leaves
            ' the method.
            oExce = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricoesColCOD_PRESCRICAO")
            If Not bTransExterna Then Opcoes.RollbackTransacao(True)
            Throw oExce
        Finally
            ' After a failed insert, any key read into obj is cleared, so retrying Salva inserts
            ' again instead of updating a row that was rolled back. bInsert stays False on
            ' failures before the branch choice, so an existing key is kept.
            If bInsert AndAlso oExce IsNot Nothing Then obj._CodPrescricao = Nothing
            Opcoes.FinalizaConnection(True)
        End Try

        ' Reached with an exception only by the Exit Try path, since the catch throws by itself.
        If oExce IsNot Nothing Then Throw oExce
    End Sub

    ''' <summary>
    ''' Deletes obj's row by key, first saving a BOPrescricaoRemocao record on the same Opcoes, and
    ''' so in the same transaction. obj must hold a key: a missing one makes .Value throw, and that
    ''' error is converted and thrown like any other.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim oExce As ApplicationException = Nothing
        Dim sSQL As StringBuilder
        Dim bTransExterna As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesSingular"), eGenero.Feminino)

        bTransExterna = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            ' Written before the DELETE in the same transaction. If the delete fails, rolling back
            ' an own transaction also removes this record.
            Dim oPrescricaoRemocao As New BOPrescricaoRemocao

            oPrescricaoRemocao.CodPrescricao = obj._CodPrescricao.Value
            oPrescricaoRemocao.Salva(Opcoes)

            Using oCmd As New SqlCommand
                sSQL = New StringBuilder
                sSQL.Append("DELETE FROM PRESCRICOES ")
                sSQL.Append("WHERE	COD_PRESCRICAO = @COD_PRESCRICAO ")
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)
                ' The affected-row count is not examined. A key with no row still commits, along
                ' with its removal record.
                Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString)
            End Using

            If Not bTransExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' Unlike Salva, the catch only stores the exception. The connection is released in
            ' Finally and the exception is thrown after it.
            oExce = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTransExterna Then Opcoes.RollbackTransacao(True)
        Finally
            ' obj's fields, including the key, are left as they were, so the object still carries
            ' the removed row's values.
            Opcoes.FinalizaConnection(True)
        End Try
        If oExce IsNot Nothing Then Throw oExce
    End Sub


#End Region

End Class

#End If
