' Reads and writes rows of the FABRICANTES_REMOCOES table as BOFabricanteRemocao objects through
' shared methods. Reads start from the SqlSelect text, narrow it by key or through MontaFiltros,
' and map rows with CarregaDR into one object, an array or a DataTable. Writes insert a row
' stamped with the server clock, or delete by key or by filter. They commit or roll back here only
' when Opcoes.bTExterna was False at the start. Every public method prepares its connection
' through BOOpcoes and calls FinalizaConnection before rethrowing any captured error, so that call
' runs on both success and failure.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBFabricanteRemocao
    Friend BOFabricanteRemocao As Object

    ''' <summary>
    ''' Fills the caller's existing obj from the row whose COD_FABRICANTE matches and returns True.
    ''' When no row matches it returns False and leaves obj untouched.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFabricanteRemocao, _
   ByVal CodFabricante As Int32, _
  Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim MyError As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim Achei As Boolean = False

        ' A missing Opcoes is replaced with a default one, so callers may omit it; the same
        ' pattern opens every public method below.
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)

        Try

            Dim SQL As New StringBuilder
            SQL.Append(SqlSelect)
            ' SqlSelect ends with "P " plus a space, so this clause joins it cleanly.
            SQL.Append("WHERE  COD_FABRICANTE = @COD_FABRICANTE ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", CodFabricante)
                DR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
                ' Only the first row is read, so if several rows share the code the rest are
                ' ignored.
                If DR.Read Then
                    Achei = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using
        Catch ex As Exception
            ' On failure the reader may still be open, so it is closed here. The error is kept
            ' rather than thrown, so FinalizaConnection still runs before it is rethrown.
            DBControl.FechaDataReader(DR)
            MyError = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If MyError IsNot Nothing Then
            Throw MyError
        End If

        Return Achei
    End Function
    ''' <summary>
    ''' Returns every row matching Filtro as a typed array, empty when nothing matches. A MaxReg of
    ''' zero or less means no row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, _
          Optional ByVal MaxReg As Int32 = 0) As BOFabricanteRemocao()

        Dim MyError As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)

        Try
            Dim SQL As StringBuilder

            Using oCmd As New SqlClient.SqlCommand
                SQL = New StringBuilder
                SQL.Append(SqlSelect) ' Carrega um DataReader com os registros do BD

                If MaxReg > 0 Then
                    ' Done before MontaFiltros, while the text holds only the single SELECT
                    ' keyword from SqlSelect. For example, MaxReg = 50 turns it into "SELECT TOP
                    ' 50 COD_FABRICANTE ...".
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                MontaFiltros(Filtro, SQL, oCmd, bWhere)
                DR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
                Dim obj As BOFabricanteRemocao
                ' A new object is created for each row, so the array entries are independent of
                ' each other.
                While DR.Read
                    obj = New BOFabricanteRemocao
                    CarregaDR(DR, obj)
                    arr.Add(obj)
                End While
                DR.Close() : DR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            MyError = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If MyError IsNot Nothing Then
            Throw MyError
        End If
        Return arr.ToArray(GetType(BOFabricanteRemocao))
    End Function
    ''' <summary>
    ''' Same query as CarregaArray, but the rows come back through a data adapter as a DataTable. On
    ''' error the exception is thrown, so the empty table made above is never returned.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, _
                  Optional ByVal MaxReg As Int32 = 0) As DataTable
        Dim MyError As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)

        Try

            Using oCmd As New SqlClient.SqlCommand
                Dim SQL As StringBuilder
                SQL = New StringBuilder
                SQL.Append(SqlSelect)
                If MaxReg > 0 Then
                    SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, SQL, oCmd, bWhere)
                dt = Opcoes.ExecutaDataAdapter(oCmd, SQL.ToString)
            End Using
        Catch ex As Exception
            MyError = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If MyError IsNot Nothing Then
            Throw MyError
        End If
        Return dt
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFabricanteRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodFabricante IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Columns are qualified with alias P, which both SqlSelect and the DELETE in
                ' RemoveAll declare. Values go in as parameters with distinct names, so all six
                ' conditions can be combined in one command.
                sb.Append("	P.COD_FABRICANTE = @CodFabricante ")
                oCmd.Parameters.AddWithValue("@CodFabricante", Filtro.CodFabricante.Value)
            End If
            If Filtro.CodFabricanteI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FABRICANTE >= @CodFabricanteI ")
                oCmd.Parameters.AddWithValue("@CodFabricanteI", Filtro.CodFabricanteI.Value)
            End If
            If Filtro.CodFabricanteF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FABRICANTE <= @CodFabricanteF ")
                oCmd.Parameters.AddWithValue("@CodFabricanteF", Filtro.CodFabricanteF.Value)
            End If
            If Filtro.Datahora IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If
            If Filtro.DatahoraI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If
        End If
    End Sub
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_FABRICANTE ")
        sb.Append("	,DATAHORA ")
        ' TSTAMP is cast to INT in the query, so CarregaDR reads it as an integer.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	FABRICANTES_REMOCOES P ")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Copies the three selected columns into obj's fields and maps DBNull to Nothing. The reader
    ''' must already be positioned on a row.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOFabricanteRemocao)
        If oDR("COD_FABRICANTE") IsNot DBNull.Value Then
            obj._CodFabricante = oDR("COD_FABRICANTE")
        Else
            obj._CodFabricante = Nothing
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = oDR("DATAHORA")
        Else
            obj._Datahora = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Inserts a row for obj's COD_FABRICANTE. DATAHORA comes from GETDATE() on the server, so
    ''' obj's own _Datahora is neither sent nor updated.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim MyError As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)
        Dim bTExterna As Boolean = Opcoes.bTExterna ' Pega antes, porque no final ele é reinicializado sempre com false

        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                Dim SQL As New StringBuilder
                SQL.Append("INSERT INTO FABRICANTES_REMOCOES( ")
                SQL.Append("	COD_FABRICANTE ")
                SQL.Append("	,DATAHORA ")
                SQL.Append(") VALUES ( ")
                SQL.Append("	@COD_FABRICANTE ")
                SQL.Append("	,GETDATE() ")
                SQL.Append(") ")
                ' If _CodFabricante holds no value, .Value throws here, and the Catch path handles
                ' it.
                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)

                ' Zero affected rows counts as a failure. The error is recorded, the transaction
                ' is rolled back if this method owns it, and Exit Try skips the commit; Finally
                ' still runs, and the error is thrown at the end.
                If Opcoes.ExecutaNonQuery(oCmd, SQL.ToString) = 0 Then
                    MyError = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                    If Not bTExterna Then Opcoes.RollbackTransacao(True)
                    Exit Try
                End If
            End Using
            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            MyError = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmFabricantesRemocoesColCOD_FABRICANTE")
            If Not bTExterna Then
                Opcoes.RollbackTransacao(True)
            End If
            ' Thrown straight from the Catch. The Finally block still calls FinalizaConnection
            ' before the exception leaves the method.
            Throw MyError
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If MyError IsNot Nothing Then
            Throw MyError
        End If
    End Sub
    ''' <summary>
    ''' Deletes by COD_FABRICANTE. Unlike Salva, the affected row count is not checked, so deleting
    ''' a code that does not exist ends without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim MyError As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)
        Dim bTExterna As Boolean = Opcoes.bTExterna ' Pega antes, porque no final ele é reinicializado sempre com false

        Try

            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                Dim SQL As New StringBuilder

                SQL.Append("DELETE FROM FABRICANTES_REMOCOES ")
                SQL.Append("WHERE	COD_FABRICANTE = @COD_FABRICANTE ")

                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)

                Opcoes.ExecutaNonQuery(oCmd, SQL.ToString)
            End Using

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            MyError = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTExterna Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If MyError IsNot Nothing Then
            Throw MyError
        End If
    End Sub
    ''' <summary>
    ''' Deletes every row matching Filtro. With a Nothing Filtro, or one with no values set, the
    ''' DELETE has no WHERE clause and affects every row in the table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim MyError As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesRemocoesSingular"), eGenero.Masculino)
        Dim bTExterna As Boolean = Opcoes.bTExterna ' Pega antes, porque no final ele é reinicializado sempre com false

        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                Dim SQL As New StringBuilder
                SQL.Append("DELETE P FROM FABRICANTES_REMOCOES P ")
                ' False starts MontaFiltros with no WHERE written yet. Its table alias P matches
                ' the one declared in the DELETE text.
                MontaFiltros(Filtro, SQL, oCmd, False)
                Opcoes.ExecutaNonQuery(oCmd, SQL.ToString)
            End Using
            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            MyError = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTExterna Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If MyError IsNot Nothing Then
            Throw MyError
        End If
    End Sub
End Class
