' Reads and writes rows of the MATERIAIS_CONSUMO table, mapping them to and from BOMaterialConsumo
' objects. The read methods share one column list from SqlSelect and one column-to-field mapping
' in CarregaDR, and the filtered reads add their conditions through MontaFiltros. Every public
' method prepares the connection through a BOOpcoes instance, runs its statement, finalizes the
' connection and only then rethrows any exception it converted. Salva and Remove run inside a
' transaction that they commit or roll back themselves unless Opcoes reports an external one.
' Salva uses the TSTAMP column, read as INT, for optimistic concurrency.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBMaterialConsumo

  Friend BOMaterialConsumo As Object

  '  Carrega o objeto atraves da chave primaria 
  '  Parametros: Objeto que recebera a carga e Chave primaria
  '  Retorna: Se carregou ou nao 
  Public Shared Function Carrega(ByRef obj As BOMaterialConsumo, ByVal codMc As Integer, Optional ByVal opcoes As BOOpcoes = Nothing) As Boolean

    ' Declara as variaveis locais
    Dim oExcep As ApplicationException = Nothing
    Dim oSQL As StringBuilder
    Dim oDR As SqlDataReader = Nothing
    ' Result of the lookup. It is set only when the reader returns a row, so with no match obj is
    ' left untouched and False is returned.
    Dim bCarregou As Boolean = False

    ' Inicializa as opcoes de conexao
    If opcoes Is Nothing Then opcoes = BOOpcoes.InicializaMAT
    ' A missing opcoes is replaced by a default from InicializaMAT. The connection is prepared
    ' before the Try, so an error here reaches the caller directly: it skips the conversion done
    ' in the Catch, and FinalizaConnection is never called.
    opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoSingular"), eGenero.Masculino)

    Try

      oSQL = New StringBuilder
      oSQL.Append(SqlSelect())
      ' COD_MC is matched without the P alias that MontaFiltros uses. Both forms work because
      ' SqlSelect reads a single table aliased P. Only the first row returned is read.
      oSQL.Append("WHERE  COD_MC = @COD_MC ")
      Using oCmd As New SqlCommand
        oCmd.Parameters.AddWithValue("@COD_MC", codMc)
        oDR = opcoes.ExecutaDataReader(oCmd, oSQL.ToString)
        If oDR.Read Then
          bCarregou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using

    Catch ex As Exception
      ' Any failure closes the reader and converts the exception into an ApplicationException that
      ' is held, not thrown, so FinalizaConnection below still runs. The held exception is thrown
      ' only after that. Existe and both CarregaArray overloads follow the same order.
      DBControl.FechaDataReader(oDR)
      oExcep = opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    ' Finaliza a conexao com o banco de dados e verifica se houve alguma excessao
    opcoes.FinalizaConnection(False)
    If oExcep IsNot Nothing Then Throw oExcep

    Return bCarregou

  End Function

  '  Verifica se o objeto existe
  '  Retorna a existencia do objeto
  Public Shared Function Existe(Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

    ' Answers whether at least one row matches Filtro by running the shared SELECT limited to one
    ' row. With Filtro Nothing no WHERE is added, so the result is True whenever the table holds
    ' any row.
    Dim oSQL As StringBuilder
    Dim oExcec As ApplicationException = Nothing
    Dim oDr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim bExiste As Boolean = False

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumosSingular"), eGenero.Masculino)

    Try

      Using oCmd As New SqlCommand
        oSQL = New StringBuilder
        oSQL.Append(SqlSelect)
        ' Replace changes every "SELECT" in the builder. At this point the builder holds only the
        ' text from SqlSelect, whose single SELECT is its first word, so this yields "SELECT TOP
        ' 1" followed by the column list. The filters are appended afterwards, so Replace never
        ' touches them.
        oSQL.Replace("SELECT", "SELECT TOP 1")
        ' bWhere starts False because SqlSelect has no WHERE. The first active filter therefore
        ' writes " WHERE " and each later one " AND ".
        MontaFiltros(Filtro, oSQL, oCmd, bWhere)

        oDr = Opcoes.ExecutaDataReader(oCmd, oSQL.ToString)
        ' One row is enough to answer, and its columns are not read.
        If oDr.Read Then bExiste = True
        oDr.Close()
        oDr = Nothing
      End Using

    Catch e As Exception
      DBControl.FechaDataReader(oDr)
      oExcec = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
    End Try

    ' Encerra a conexao com o Banco e verifica se deu alguma excessao
    Opcoes.FinalizaConnection(False)
    If oExcec IsNot Nothing Then Throw oExcec

    Return bExiste

  End Function

  '   Carrega um array de objetos que satisfacam o filtro passado por parametro
  '   Parametros: Objeto com os Filtros a serem aplicados
  '   Retorna: Array de BOMaterialConsumo com os objetos carregados
  Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialConsumo()

    ' Declara variaveis locais
    Dim oSQL As StringBuilder
    ' Loads one BOMaterialConsumo per row matching Filtro. No ORDER BY is added, so rows come in
    ' the order the server returns them. When nothing matches, an empty array is returned rather
    ' than Nothing.
    Dim oExcec As ApplicationException = Nothing
    Dim oDr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim oChilds As New ArrayList

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumosSingular"), eGenero.Masculino)

    Try
      Dim oFat As BOMaterialConsumo
      Using oCmd As New SqlCommand
        oSQL = New StringBuilder
        oSQL.Append(SqlSelect())
        ' A MaxReg of 0 or less leaves the query unlimited. MaxReg = 50 turns the leading SELECT
        ' into "SELECT TOP 50", so at most 50 objects are built.
        If MaxReg > 0 Then oSQL.Replace("SELECT", [String].Format("SELECT TOP {0}", MaxReg.ToString))
        MontaFiltros(Filtro, oSQL, oCmd, bWhere)

        oDr = Opcoes.ExecutaDataReader(oCmd, oSQL.ToString)
        While oDr.Read
          oFat = New BOMaterialConsumo
          ' A new object is created per row, so the array holds distinct instances filled by the
          ' same mapping that Carrega uses.
          CarregaDR(oDr, oFat)
          oChilds.Add(oFat)
        End While
        oDr.Close()
        oDr = Nothing
      End Using

    Catch e As Exception
      DBControl.FechaDataReader(oDr)
      oExcec = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
    End Try

    ' Finaliza a conexao com o banco de dados e verifica se houve alguma excessao
    Opcoes.FinalizaConnection(False)
    If oExcec IsNot Nothing Then Throw oExcec

    ' Retorna a coleção de objeto
    Return DirectCast(oChilds.ToArray(GetType(BOMaterialConsumo)), BOMaterialConsumo())

  End Function

  '   Carrega um array de objetos das prescricoes passadas por parametro
  '   Parametros: Lista com os codigos das prescricoes
  '   Retorna: Array de BOMaterialConsumo com os objetos carregados
  Public Shared Function CarregaArray(lCodPrescricoes As List(Of Integer), Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialConsumo()

    ' Declara variaveis locais
    Dim oSQL As StringBuilder
    ' Loads the rows whose COD_PRESCRICAO is one of the given codes, with the same optional TOP
    ' limit as the filtered overload. No filter object is involved and no parameters are added to
    ' oCmd; the codes are written into the SQL text.
    Dim oExcec As ApplicationException = Nothing
    Dim oDr As SqlDataReader = Nothing
    Dim oChilds As New ArrayList

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumosSingular"), eGenero.Masculino)

    Try
      ' With an empty list no query runs and an empty array is returned; otherwise the statement
      ' would end in "IN ()", which SQL Server rejects. A Nothing list fails on Count inside the
      ' Try, so that error is converted and rethrown like any query error.
      If lCodPrescricoes.Count > 0 Then
        Dim oFat As BOMaterialConsumo
        Using oCmd As New SqlCommand
          oSQL = New StringBuilder
          oSQL.Append(SqlSelect())
          If MaxReg > 0 Then oSQL.Replace("SELECT", [String].Format("SELECT TOP {0}", MaxReg.ToString))
          ' String.Join writes the integers separated by commas: codes 12, 15 and 40 give "WHERE
          ' COD_PRESCRICAO IN (12,15,40) ". Duplicate codes do not produce duplicate rows, because
          ' IN matches each row once.
          oSQL.Append(String.Format("WHERE  COD_PRESCRICAO IN ({0}) ", String.Join(",", lCodPrescricoes)))

          oDr = Opcoes.ExecutaDataReader(oCmd, oSQL.ToString)
          While oDr.Read
            oFat = New BOMaterialConsumo
            CarregaDR(oDr, oFat)
            oChilds.Add(oFat)
          End While
          oDr.Close()
          oDr = Nothing
        End Using

      End If
    Catch e As Exception
      DBControl.FechaDataReader(oDr)
      oExcec = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
    End Try

    ' Finaliza a conexao com o banco de dados e verifica se houve alguma excessao
    Opcoes.FinalizaConnection(False)
    If oExcec IsNot Nothing Then Throw oExcec

    ' Retorna a coleção de objeto
    Return DirectCast(oChilds.ToArray(GetType(BOMaterialConsumo)), BOMaterialConsumo())

  End Function

  '  Cria um DataTable com objetos que satisfacam o filtro passado por parametro
  '   Parametros: Objeto com os Filtros a serem aplicados
  '   Retorna: DataTable com os registros carregados
  Public Shared Function CarregaDT(Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

    ' Declara as variaveis locais
    Dim oSQL As StringBuilder
    ' Returns the rows matching Filtro as a DataTable whose columns follow SqlSelect, with TSTAMP
    ' already cast to INT. It takes the same Filtro and MaxReg as CarregaArray but fills no
    ' business objects, and it has no reader to close on failure.
    Dim oExcec As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim dTable As New DataTable

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoSingular"), eGenero.Masculino)

    Try
      Using oCmd As New SqlCommand
        oSQL = New StringBuilder
        oSQL.Append(SqlSelect())
        If MaxReg > 0 Then oSQL.Replace("SELECT", [String].Format("SELECT TOP {0}", MaxReg.ToString))
        MontaFiltros(Filtro, oSQL, oCmd, bWhere)

        ' The ExecutaDataAdapter result replaces the empty table created above. On failure that
        ' empty table is never returned, because the held exception is thrown first.
        dTable = Opcoes.ExecutaDataAdapter(oCmd, oSQL.ToString)
      End Using
    Catch e As Exception
      oExcec = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
    End Try

    ' Finaliza a conexao com o banco de dados e verifica se houve alguma excessao
    Opcoes.FinalizaConnection(False)
    If oExcec IsNot Nothing Then Throw oExcec

    Return dTable

  End Function

  '   Monta os filtros comuns as funcoes usadas para buscar um determinado conjunto de objetos da base
  '   Parametros: Classe FiltroMaterialConsumo com as opcoes de filtro; String Builder da Consulta; SqlCommand; Flag de Where
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialConsumo, _
                                    ByRef sb As StringBuilder, _
                                    ByRef oCmd As SqlCommand, _
                                    ByRef bWhere As Boolean)
    ' Appends one condition for each filter value that is set, joins them with AND, and binds each
    ' value as a named parameter on oCmd. bWhere is ByRef so the caller and this routine agree on
    ' whether the WHERE keyword has already been written. A Nothing Filter, or one with no values
    ' set, appends nothing, and the query then returns every row.
    If Filtro IsNot Nothing Then

      If Filtro.CodMc IsNot Nothing Then
        ' Example: with CodMt = 5 and QuantidadeI = 2 set, the text gains " WHERE P.COD_MT =
        ' @CodMt AND P.QUANTIDADE >= @QuantidadeI" (tabs and extra spaces aside), with 5 and 2
        ' bound to the two parameters.
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_MC = @CodMc ")
        oCmd.Parameters.AddWithValue("@CodMc", Filtro.CodMc.Value)
      End If

      If Filtro.CodMt IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_MT = @CodMt ")
        oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
      End If

      If Filtro.CodUm IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_UM = @CodUm ")
        oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
      End If

      If Filtro.Quantidade IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.QUANTIDADE = @Quantidade ")
        oCmd.Parameters.AddWithValue("@Quantidade", Filtro.Quantidade.Value)
      End If

      If Filtro.QuantidadeI IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.QUANTIDADE >= @QuantidadeI ")
        oCmd.Parameters.AddWithValue("@QuantidadeI", Filtro.QuantidadeI.Value)
      End If

      If Filtro.QuantidadeF IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.QUANTIDADE <= @QuantidadeF ")
        oCmd.Parameters.AddWithValue("@QuantidadeF", Filtro.QuantidadeF.Value)
      End If

      If Filtro.CodUsuario IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_USUARIO = @CodUsuario ")
        oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
      End If

      If Filtro.CodEquipe.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_EQUIPE = @CodEquipe ")
        oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
      End If

      If Filtro.CodFabricante IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_FABRICANTE = @CodFabricante ")
        oCmd.Parameters.AddWithValue("@CodFabricante", Filtro.CodFabricante.Value)
      End If

      If Filtro.CodPrescricao IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_PRESCRICAO = @CodPrescricao ")
        oCmd.Parameters.AddWithValue("@CodPrescricao", Filtro.CodPrescricao.Value)
      End If

      If Filtro.CodPrescricaoProcedimento IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_PRESCRICAO_PROCEDIMENTO = @CodPrescricaoProcedimento ")
        oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimento", Filtro.CodPrescricaoProcedimento.Value)
      End If

      If Filtro.CodPaciente IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.COD_PACIENTE = @CodPaciente ")
        oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
      End If

      ' In Visual Basic a Nothing string compares equal to "", so an unset Lote is skipped just
      ' like an empty one.
      If Filtro.Lote <> "" Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        ' LIKE uses the value exactly as given. Without % or _ in it, this is an equality test,
        ' and any wildcard must come from the caller.
        sb.Append(vbTab & "P.LOTE LIKE @Lote ")
        oCmd.Parameters.AddWithValue("@Lote", Filtro.Lote)
      End If

      If Filtro.DataValidade IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATA_VALIDADE = @DataValidade ")
        oCmd.Parameters.AddWithValue("@DataValidade", Filtro.DataValidade.Value)
      End If

      If Filtro.DataValidadeI IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATA_VALIDADE >= @DataValidadeI ")
        oCmd.Parameters.AddWithValue("@DataValidadeI", Filtro.DataValidadeI.Value)
      End If

      If Filtro.DataValidadeF IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATA_VALIDADE <= @DataValidadef ")
        oCmd.Parameters.AddWithValue("@DataValidadef", Filtro.DataValidadeF.Value)
      End If

      If Filtro.DatahoraRegistro IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATAHORA_REGISTRO = @DatahoraRegistro ")
        oCmd.Parameters.AddWithValue("@DatahoraRegistro", Filtro.DatahoraRegistro.Value)
      End If

      If Filtro.DatahoraRegistroI IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATAHORA_REGISTRO >= @DatahoraRegistroI ")
        oCmd.Parameters.AddWithValue("@DatahoraRegistroI", Filtro.DatahoraRegistroI.Value)
      End If

      If Filtro.DatahoraRegistroF IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.DATAHORA_REGISTRO <= @DatahoraRegistroF ")
        oCmd.Parameters.AddWithValue("@DatahoraRegistroF", Filtro.DatahoraRegistroF.Value)
      End If

      If Filtro.NaoUtilizado IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append(vbTab & "P.NAO_UTILIZADO = @NaoUtilizado ")
        oCmd.Parameters.AddWithValue("@NaoUtilizado", Filtro.NaoUtilizado.Value)
      End If

      If Filtro.Timestamp IsNot Nothing Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        ' The value is written into the text rather than bound as a parameter. It is compared with
        ' TSTAMP in the same INT form that SqlSelect returns, so a Tstamp read earlier selects the
        ' rows whose current INT value is greater.
        sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
      End If

      If Filtro.Uid <> "" Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        ' Same rule as Lote: a Nothing or empty Uid skips the filter, and a set value goes to LIKE
        ' unchanged.
        sb.Append(vbTab & "P.UID LIKE @Uid ")
        oCmd.Parameters.AddWithValue("@Uid", Filtro.Uid)
      End If

    End If
  End Sub

  '   Monta o SELECT usado para carregar a base de um determinado objeto.
  '   Retorna: Select como string
  Protected Shared Function SqlSelect() As String
    ' Builds the shared column list and FROM clause, ending with the alias P and a trailing space
    ' so that callers can append a WHERE or filters directly. CarregaDR looks up each column by
    ' name, so every column it reads must appear here; a missing one makes the reader's name
    ' lookup throw.
    Dim oSQL As New StringBuilder
    oSQL.Append("SELECT" & vbTab & "COD_MC ")
    oSQL.Append(vbTab & ",COD_MT ")
    oSQL.Append(vbTab & ",COD_UM ")
    oSQL.Append(vbTab & ",QUANTIDADE ")
    oSQL.Append(vbTab & ",COD_USUARIO ")
    oSQL.Append(vbTab & ",COD_EQUIPE ")
    oSQL.Append(vbTab & ",COD_FABRICANTE ")
    oSQL.Append(vbTab & ",COD_PRESCRICAO ")
    oSQL.Append(vbTab & ",COD_PRESCRICAO_PROCEDIMENTO ")
    oSQL.Append(vbTab & ",COD_PACIENTE ")
    oSQL.Append(vbTab & ",LOTE ")
    oSQL.Append(vbTab & ",DATAHORA_REGISTRO ")
    oSQL.Append(vbTab & ",DATA_VALIDADE ")
    oSQL.Append(vbTab & ",NAO_UTILIZADO ")
    ' The rowversion is read as INT so CarregaDR can store it in the Integer? _Tstamp. Salva
    ' casts the column to INT for its WHERE, and MontaFiltros compares it in this same INT
    ' form.
    oSQL.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    oSQL.Append(vbTab & ",UID ")
    oSQL.Append("FROM" & vbTab & "MATERIAIS_CONSUMO P ")
    Return oSQL.ToString
  End Function

  '   Carrega os dados de um objeto a partir dos dados de um datareader
  '   Parametros: DataReader com os dados a serem carregados; Objeto MaterialConsumo a ter os dados carregados
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, _
                                 ByRef obj As BOMaterialConsumo)
    ' Copies the current row into the fields of obj. Each column is checked for DBNull: nullable
    ' fields then become Nothing and string fields become String.Empty. DirectCast needs the boxed
    ' value to be exactly the target type, so QUANTIDADE must arrive as Decimal and the COD_
    ' columns as Integer; any other column type raises InvalidCastException.
    If oDR("COD_MC") IsNot DBNull.Value Then obj._CodMc = DirectCast(oDR("COD_MC"), Integer?) Else obj._CodMc = Nothing
    If oDR("COD_MT") IsNot DBNull.Value Then obj._CodMt = DirectCast(oDR("COD_MT"), Integer?) Else obj._CodMt = Nothing
    If oDR("COD_UM") IsNot DBNull.Value Then obj._CodUm = DirectCast(oDR("COD_UM"), Integer?) Else obj._CodUm = Nothing
    If oDR("QUANTIDADE") IsNot DBNull.Value Then obj._Quantidade = DirectCast(oDR("QUANTIDADE"), Decimal?) Else obj._Quantidade = Nothing
    If oDR("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?) Else obj._CodUsuario = Nothing
    If oDR("COD_EQUIPE") IsNot DBNull.Value Then obj._CodEquipe = DirectCast(oDR("COD_EQUIPE"), Integer?) Else obj._CodEquipe = Nothing
    If oDR("COD_FABRICANTE") IsNot DBNull.Value Then obj._CodFabricante = DirectCast(oDR("COD_FABRICANTE"), Integer?) Else obj._CodFabricante = Nothing
    If oDR("COD_PRESCRICAO") IsNot DBNull.Value Then obj._CodPrescricao = DirectCast(oDR("COD_PRESCRICAO"), Integer?) Else obj._CodPrescricao = Nothing
    If oDR("COD_PRESCRICAO_PROCEDIMENTO") IsNot DBNull.Value Then obj._CodPrescricaoProcedimento = DirectCast(oDR("COD_PRESCRICAO_PROCEDIMENTO"), Integer?) Else obj._CodPrescricaoProcedimento = Nothing
    ' A NULL LOTE becomes String.Empty, and Salva writes an empty Lote back as NULL, so NULL and
    ' empty are interchangeable in a round trip. UID follows the same rule.
    If oDR("LOTE") IsNot DBNull.Value Then obj._Lote = CStr(oDR("LOTE")) Else obj._Lote = String.Empty
    If oDR("DATA_VALIDADE") IsNot DBNull.Value Then obj._DataValidade = DirectCast(oDR("DATA_VALIDADE"), DateTime?) Else obj._DataValidade = Nothing
    If oDR("DATAHORA_REGISTRO") IsNot DBNull.Value Then obj._DatahoraRegistro = DirectCast(oDR("DATAHORA_REGISTRO"), DateTime?) Else obj._DatahoraRegistro = Nothing
    If oDR("NAO_UTILIZADO") IsNot DBNull.Value Then obj._NaoUtilizado = DirectCast(oDR("NAO_UTILIZADO"), Boolean?) Else obj._NaoUtilizado = Nothing
    If oDR("COD_PACIENTE") IsNot DBNull.Value Then obj._CodPaciente = DirectCast(oDR("COD_PACIENTE"), Integer?) Else obj._CodPaciente = Nothing
    ' This cast works only because SqlSelect returns TSTAMP already cast to INT. The raw
    ' rowversion would arrive as a byte array and fail this cast.
    If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
    If oDR("UID") IsNot DBNull.Value Then obj._Uid = CStr(oDR("UID")) Else obj._Uid = String.Empty
  End Sub

  '   Salva o objeto no banco de dados. Faz um Insert caso o objeto seja novo ou um Update, caso contrario
  '   Parametros: Objeto a ser salvo; opcoes de conexao com o Banco
  Public Shared Sub Salva(ByRef obj As BOMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing)
    ' Inserts obj when _CodMc is Nothing and updates it otherwise. It then reads back the identity
    ' (on insert) and the TSTAMP, so obj matches the stored row. Both statements bind the same set
    ' of column parameters; only the UPDATE adds @COD_MC and @TSTAMP.
    Dim oSQL As StringBuilder
    Dim oExcec As ApplicationException = Nothing

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumosSingular"), eGenero.Masculino)
    ' bTExterna is captured here, before IniciaTransacao. When it is True, this method neither
    ' commits nor rolls back; those calls are made only when it is False.
    Dim bExTran As Boolean = Opcoes.bTExterna
    Dim bInsert As Boolean

    Try
      Opcoes.IniciaTransacao()

      Using oCmd As New SqlCommand
        oSQL = New StringBuilder
        With oCmd
          ' A Nothing key marks a new object. The INSERT omits COD_MC and TSTAMP, leaving both to
          ' the database, and both are read back after execution.
          If obj._CodMc Is Nothing Then
            ' INSERT de um novo objeto *************************************************************************
            bInsert = True
            ' Monta SQL Comum
            oSQL.Append("INSERT INTO MATERIAIS_CONSUMO( ")
            oSQL.Append(vbTab & "COD_MT ")
            oSQL.Append(vbTab & ",COD_UM ")
            oSQL.Append(vbTab & ",QUANTIDADE ")
            oSQL.Append(vbTab & ",COD_USUARIO ")
            oSQL.Append(vbTab & ",COD_EQUIPE ")
            oSQL.Append(vbTab & ",COD_FABRICANTE ")
            oSQL.Append(vbTab & ",COD_PRESCRICAO ")
            oSQL.Append(vbTab & ",COD_PRESCRICAO_PROCEDIMENTO ")
            oSQL.Append(vbTab & ",COD_PACIENTE ")
            oSQL.Append(vbTab & ",LOTE ")
            oSQL.Append(vbTab & ",DATA_VALIDADE ")
            oSQL.Append(vbTab & ",DATAHORA_REGISTRO ")
            oSQL.Append(vbTab & ",NAO_UTILIZADO ")
            oSQL.Append(vbTab & ",UID ")
            oSQL.Append(vbTab & ") VALUES ( ")
            oSQL.Append(vbTab & "@COD_MT ")
            oSQL.Append(vbTab & ",@COD_UM ")
            oSQL.Append(vbTab & ",@QUANTIDADE ")
            oSQL.Append(vbTab & ",@COD_USUARIO ")
            oSQL.Append(vbTab & ",@COD_EQUIPE ")
            oSQL.Append(vbTab & ",@COD_FABRICANTE ")
            oSQL.Append(vbTab & ",@COD_PRESCRICAO ")
            oSQL.Append(vbTab & ",@COD_PRESCRICAO_PROCEDIMENTO ")
            oSQL.Append(vbTab & ",@COD_PACIENTE ")
            oSQL.Append(vbTab & ",@LOTE ")
            oSQL.Append(vbTab & ",@DATA_VALIDADE ")
            oSQL.Append(vbTab & ",@DATAHORA_REGISTRO ")
            oSQL.Append(vbTab & ",@NAO_UTILIZADO ")
            oSQL.Append(vbTab & ",@UID ")
            oSQL.Append(" ) ")
          Else
            ' UPDATE de objeto existente ************************************************************************
            oSQL.Append("UPDATE MATERIAIS_CONSUMO SET ")
            oSQL.Append(vbTab & "COD_MT = @COD_MT ")
            oSQL.Append(vbTab & ",COD_UM = @COD_UM ")
            oSQL.Append(vbTab & ",QUANTIDADE = @QUANTIDADE ")
            oSQL.Append(vbTab & ",COD_USUARIO = @COD_USUARIO ")
            oSQL.Append(vbTab & ",COD_EQUIPE = @COD_EQUIPE")
            oSQL.Append(vbTab & ",COD_FABRICANTE = @COD_FABRICANTE")
            oSQL.Append(vbTab & ",COD_PRESCRICAO = @COD_PRESCRICAO")
            oSQL.Append(vbTab & ",COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO")
            oSQL.Append(vbTab & ",COD_PACIENTE = @COD_PACIENTE")
            oSQL.Append(vbTab & ",LOTE = @LOTE")
            oSQL.Append(vbTab & ",DATA_VALIDADE = @DATA_VALIDADE")
            oSQL.Append(vbTab & ",DATAHORA_REGISTRO = @DATAHORA_REGISTRO ")
            oSQL.Append(vbTab & ",NAO_UTILIZADO = @NAO_UTILIZADO ")
            oSQL.Append(vbTab & ",UID = @UID ")
            oSQL.Append(" WHERE COD_MC = @COD_MC ")
            .Parameters.AddWithValue("@COD_MC", obj._CodMc.Value)
            ' Optimistic concurrency: the update matches only while the row's TSTAMP still
            ' equals the value read at load time, compared in the INT form that SqlSelect
            ' produced. If another writer changed or deleted the row, no rows are affected, and
            ' the check below reports it.
            oSQL.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
          End If

          ' Adiciona os parametros
          If obj._CodMt IsNot Nothing Then
            .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
          Else
            .Parameters.Add("@COD_MT", SqlDbType.Int)
            .Parameters("@COD_MT").Value = DBNull.Value
          End If
          If obj._CodUm IsNot Nothing Then
            .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
          Else
            .Parameters.Add("@COD_UM", SqlDbType.Int)
            .Parameters("@COD_UM").Value = DBNull.Value
          End If
          If obj._Quantidade IsNot Nothing Then
            .Parameters.AddWithValue("@QUANTIDADE", obj._Quantidade.Value)
          Else
            .Parameters.Add("@QUANTIDADE", SqlDbType.Decimal)
            .Parameters("@QUANTIDADE").Value = DBNull.Value
          End If
          ' An empty Lote is stored as NULL, the counterpart of CarregaDR turning NULL into
          ' String.Empty. UID below follows the same rule.
          If obj._Lote <> String.Empty Then
            .Parameters.AddWithValue("@LOTE", obj._Lote)
          Else
            .Parameters.Add("@LOTE", SqlDbType.VarChar)
            .Parameters("@LOTE").Value = DBNull.Value
          End If
          If obj._DataValidade IsNot Nothing Then
            .Parameters.AddWithValue("@DATA_VALIDADE", obj._DataValidade.Value)
          Else
            .Parameters.Add("@DATA_VALIDADE", SqlDbType.DateTime)
            .Parameters("@DATA_VALIDADE").Value = DBNull.Value
          End If
          If obj._DatahoraRegistro IsNot Nothing Then
            .Parameters.AddWithValue("@DATAHORA_REGISTRO", obj._DatahoraRegistro.Value)
          Else
            .Parameters.Add("@DATAHORA_REGISTRO", SqlDbType.DateTime)
            .Parameters("@DATAHORA_REGISTRO").Value = DBNull.Value
          End If
          If obj._NaoUtilizado IsNot Nothing Then
            .Parameters.AddWithValue("@NAO_UTILIZADO", obj._NaoUtilizado.Value)
          Else
            .Parameters.Add("@NAO_UTILIZADO", SqlDbType.Bit)
            .Parameters("@NAO_UTILIZADO").Value = DBNull.Value
          End If
          If obj._CodUsuario IsNot Nothing Then
            .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
          Else
            .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
            .Parameters("@COD_USUARIO").Value = DBNull.Value
          End If
          If obj._CodEquipe IsNot Nothing Then
            .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
          Else
            .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
            .Parameters("@COD_EQUIPE").Value = DBNull.Value
          End If
          If obj._CodFabricante IsNot Nothing Then
            .Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)
          Else
            .Parameters.Add("@COD_FABRICANTE", SqlDbType.Int)
            .Parameters("@COD_FABRICANTE").Value = DBNull.Value
          End If
          If obj._CodPrescricao IsNot Nothing Then
            .Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)
          Else
            .Parameters.Add("@COD_PRESCRICAO", SqlDbType.Int)
            .Parameters("@COD_PRESCRICAO").Value = DBNull.Value
          End If
          If obj._CodPrescricaoProcedimento IsNot Nothing Then
            .Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
          Else
            .Parameters.Add("@COD_PRESCRICAO_PROCEDIMENTO", SqlDbType.Int)
            .Parameters("@COD_PRESCRICAO_PROCEDIMENTO").Value = DBNull.Value
          End If
          If obj._CodPaciente IsNot Nothing Then
            .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
          Else
            .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
            .Parameters("@COD_PACIENTE").Value = DBNull.Value
          End If
          If obj._Uid <> String.Empty Then
            .Parameters.AddWithValue("@UID", obj._Uid)
          Else
            .Parameters.Add("@UID", SqlDbType.VarChar)
            .Parameters("@UID").Value = DBNull.Value
          End If

          ' Executa o SQL
          If Opcoes.ExecutaNonQuery(oCmd, oSQL.ToString) = 0 Then
            oExcec = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
            If Not bExTran Then Opcoes.RollbackTransacao(True)
            Exit Try
          End If
        End With

        ' Carrega alguns dados apos a gravacao
        If bInsert Then
          ' For an insert, the same command is reused to fetch the new key. @@IDENTITY gives the
          ' last identity value produced in the session, and CInt converts the numeric value it
          ' returns. The key is stored on obj before the TSTAMP read-back, which needs it.
          oCmd.Parameters.Clear()
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodMc = CInt(oCmd.ExecuteScalar)
        End If

        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        oCmd.Parameters.Clear()
        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_CONSUMO WHERE COD_MC = @COD_MC"
        oCmd.Parameters.AddWithValue("@COD_MC", obj._CodMc.Value)
        obj._Tstamp = CInt(oCmd.ExecuteScalar())
      End Using
      If Not bExTran Then
        Opcoes.CommitTransacao(True)
      End If
    Catch ex As Exception
      ' Any other failure, including one from the read-backs, is converted, the method's own
      ' transaction is rolled back, and the exception is thrown at once. The Finally block still
      ' runs before control leaves the method.
      oExcec = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisConsumoColCODMT", "frmMateriaisConsumoColCODMT")
      If Not bExTran Then
        Opcoes.RollbackTransacao(True)
      End If
      Throw oExcec
    Finally
      ' If an insert failed after its key was read, the key is cleared. A later Salva then inserts
      ' again instead of updating a row that was rolled back or left to the caller's transaction.
      ' On the zero-row path no key was set, so clearing it changes nothing.
      If bInsert AndAlso oExcec IsNot Nothing Then obj._CodMc = Nothing
      Opcoes.FinalizaConnection(True)
    End Try

    ' Only the Exit Try path reaches this line with an exception, because the Catch rethrows on
    ' its own.
    If oExcec IsNot Nothing Then Throw oExcec

  End Sub

  '   Exclui do banco o objeto passado
  '   Parametros: Objeto a ser excluido
  Public Shared Sub Remove(ByRef obj As BOMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing)
    ' Saves a BOMaterialConsumoRemocao entry for the key of obj, then deletes its row by COD_MC.
    ' Both steps run between IniciaTransacao and the commit, and the commit is skipped when the
    ' transaction is external. obj itself is not changed, so its _CodMc still holds the deleted
    ' key afterwards.
    Dim oSQL As StringBuilder
    Dim oExcec As ApplicationException = Nothing

    ' Inicializa as opcoes de conexao
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisConsumoSingular"), eGenero.Masculino)
    Dim bExTran As Boolean = Opcoes.bTExterna

    Try
      ' Inicia a trasacao com o banco e cria o comando SQL
      Opcoes.IniciaTransacao()

      'Insere Remocao
      With New BOMaterialConsumoRemocao
        ' _CodMc.Value throws for an object that was never saved, and that error lands in the
        ' Catch like any other. The removal entry is saved first, with the same Opcoes, so if
        ' saving it fails the DELETE never runs.
        .CodMc = obj._CodMc.Value
        .Salva(Opcoes)
      End With

      ' Deleta
      Using oCmd As New SqlCommand
        ' Monta o SQL
        oSQL = New StringBuilder
        oSQL.Append("DELETE FROM MATERIAIS_CONSUMO ")
        ' The affected-row count is not checked, so removing a key that has no row completes
        ' without an error.
        oSQL.Append("WHERE" & vbTab & "COD_MC = @COD_MC ")

        ' Adiciona os parametros
        oCmd.Parameters.AddWithValue("@COD_MC", obj._CodMc.Value)

        ' Executa o SQL
        Opcoes.ExecutaNonQuery(oCmd, oSQL.ToString)
      End Using

      ' Finaliza a transacao com o Banco
      If Not bExTran Then
        Opcoes.CommitTransacao(True)
      End If
    Catch e As Exception
      ' Errors are converted and held, and the method's own transaction is rolled back. The
      ' exception is thrown only after Finally has called FinalizaConnection.
      oExcec = Opcoes.ExceptionInExclusao(e, eMetodoDaException.Exclusao)
      If Not bExTran Then
        Opcoes.RollbackTransacao(True)
      End If
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    If oExcec IsNot Nothing Then Throw oExcec

  End Sub

End Class
