' Reads and writes FATURAMENTO rows for BOFaturamento objects through shared methods, with a
' BOOpcoes instance that opens the connection, runs each command, manages the transaction and
' turns any failure into an ApplicationException. Every query follows one path: SqlSelect supplies
' the column list, MontaFiltros appends a parameterized WHERE built from a FiltroFaturamento, and
' CarregaDR copies each row into the object's fields, turning NULL into Nothing or String.Empty.
' Salva inserts or updates through ParametrosSqlCommand, which writes those empty values back as
' NULL, and guards each update with the integer TSTAMP. For a non-SaveAs save, Salva first records
' any change to the budgeted and paid values as a system observation. The query methods finalize
' their connection before rethrowing, while Salva and Remove leave commit and finalization to the
' caller when Opcoes.bTExterna was true on entry.
Imports System.Text
Imports System.Data.SqlClient


Imports TeldeRex
Imports SyleNia

''' <summary>
''' All methods are Shared and receive the BOFaturamento and BOOpcoes they work on as arguments.
''' </summary>
Public Class DBFaturamento

  Friend BOFaturamento As Object

#Region "Carrega"

  ''' <summary>
  ''' Loads the row whose COD_FATURAMENTO equals CodFaturamento into obj and returns True; with no
  ''' such row obj is left untouched and the result is False. Any error is converted by
  ''' Opcoes.ExceptionInConsulta and thrown only after FinalizaConnection(False) has run, so the
  ''' connection opened at the start is finalized on both paths.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOFaturamento, ByVal CodFaturamento As Integer, ByVal Opcoes As BOOpcoes) As Boolean

    Dim oDR As SqlDataReader = Nothing : Dim Achou As Boolean = False
    Dim eLocalException As ApplicationException = Nothing
    Dim sbSQL As StringBuilder

    ' InicializaConnection is called before the Try, so an error there reaches the caller
    ' unconverted and FinalizaConnection is not run.
    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)
    Try

      sbSQL = New StringBuilder
      ' SqlSelect ends with a space after the alias P, so the WHERE text appended next joins it
      ' directly.
      sbSQL.Append(SqlSelect)
      sbSQL.Append("WHERE COD_FATURAMENTO = @CodFaturamento ")

      Using oCmd As New SqlCommand

        oCmd.Parameters.AddWithValue("@CodFaturamento", CodFaturamento)

        oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
        If oDR.Read Then
          Achou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()

      End Using

    Catch ex As Exception

      ' The reader may still be open if the failure came while reading, so it is closed before the
      ' error is converted; oDR is still Nothing when ExecutaDataReader itself failed.
      FechaDataReader(oDR)
      eLocalException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

    End Try
    ' Runs on success and failure alike because the Catch does not rethrow; the stored exception
    ' is thrown just below.
    Opcoes.FinalizaConnection(False)

    If Not eLocalException Is Nothing Then Throw eLocalException

    Return Achou

  End Function

  ''' <summary>
  ''' Works like Carrega but selects by COD_CHAMADO. If several rows share the chamado, only the
  ''' first one the reader returns is loaded into obj.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOFaturamento, ByVal CodChamado As Integer, ByVal Opcoes As BOOpcoes) As Boolean

    Dim oDR As SqlDataReader = Nothing : Dim Achou As Boolean = False
    Dim eLocalException As ApplicationException = Nothing
    Dim sbSQL As StringBuilder

    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)
    Try

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder
        sbSQL.Append(SqlSelect)
        sbSQL.Append("WHERE COD_CHAMADO = @CodChamado ")

        oCmd.Parameters.AddWithValue("@CodChamado", CodChamado)

        oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
        If oDR.Read Then
          Achou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        oDR = Nothing

      End Using

    Catch ex As Exception

      FechaDataReader(oDR)
      eLocalException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

    End Try
    Opcoes.FinalizaConnection(False)

    If Not eLocalException Is Nothing Then
      Throw eLocalException
    End If

    Return Achou

  End Function
  
  ''' <summary>
  ''' Fills oList with one ListItem per matching row, with NR_NOTA_FISCAL as text and
  ''' COD_FATURAMENTO as value, leaving out every COD_FATURAMENTO given as an item value in
  ''' oExceptionList. Both lists are typed Object and used late-bound, so each must expose an Items
  ''' collection with Count, Clear and Add, and the exception items must be ListItem. A MaxReg of
  ''' zero or less returns all matches.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFaturamento, ByVal oExceptionList As Object, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
    Dim sbSQL As StringBuilder
    Dim oDR As SqlDataReader = Nothing : Dim bWhere As Boolean = False
    Dim eLocalException As ApplicationException = Nothing


    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)
    Try

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder
        sbSQL.Append("SELECT	")
        ' With MaxReg 50 the query starts "SELECT TOP 50 COD_FATURAMENTO, NR_NOTA_FISCAL";
        ' together with the ORDER BY below, the first 50 rows by NR_NOTA_FISCAL are kept.
        If MaxReg > 0 Then
          sbSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
        End If
        sbSQL.Append("COD_FATURAMENTO, NR_NOTA_FISCAL ")
        ' The alias P must stay, because MontaFiltros qualifies every column with P.
        sbSQL.Append("FROM	FATURAMENTO AS P ")

        ' MontaFiltros sets bWhere when it writes WHERE, and that decides below whether the
        ' exclusion starts with WHERE or AND.
        MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

        ' A Nothing or empty exception list adds no condition at all.
        If Not oExceptionList Is Nothing Then
          If oExceptionList.Items.Count > 0 Then
            If Not bWhere Then
              sbSQL.Append(" WHERE ")
              bWhere = True
            Else
              sbSQL.Append(" AND ")
            End If
            ' Each excluded value gets its own parameter, numbered from zero: three items produce
            ' "COD_FATURAMENTO NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", with the item values
            ' bound to them in order.
            sbSQL.Append(" COD_FATURAMENTO NOT IN ( ")
            Dim sbList As New StringBuilder
            Dim iExcecao As Integer = 0
            For Each oItem As ListItem In oExceptionList.Items
              If sbList.Length > 0 Then sbList.Append(",")
              Dim sParam As String = "@Excecao" & iExcecao.ToString
              sbList.Append(sParam)
              oCmd.Parameters.AddWithValue(sParam, oItem.Value)
              iExcecao += 1
            Next
            sbSQL.Append(sbList.ToString)
            sbSQL.Append(" ) ")
          End If
        End If

        ' Ordinal 2 is NR_NOTA_FISCAL, the second selected column, so the list is sorted by note
        ' number.
        sbSQL.Append("ORDER BY 2 ")
        oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
        ' The list is cleared only after the query has run, so a query that fails to execute
        ' leaves the previous items in place.
        oList.Items.Clear()
        Do While oDR.Read
          ' Convert.ToString turns a NULL note number into empty text; column 0, COD_FATURAMENTO,
          ' becomes the item value.
          oList.Items.Add(New ListItem(Convert.ToString(oDR.Item(1)), oDR.Item(0)))
        Loop
        oDR.Close()
        oDR = Nothing

      End Using

    Catch ex As Exception

      FechaDataReader(oDR)
      eLocalException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

    End Try
    Opcoes.FinalizaConnection(False)

    If Not eLocalException Is Nothing Then
      Throw eLocalException
    End If

  End Sub

  ''' <summary>
  ''' Returns every row matching Filtro as a DataTable filled by Opcoes.ExecutaDataAdapter, with the
  ''' columns in SqlSelect order. A Nothing filter returns the whole table. No reader is opened
  ''' here, so the Catch has nothing to close before converting the error.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroFaturamento, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As DataTable

    Dim sbSQL As StringBuilder : Dim bWhere As Boolean = False
    Dim eLocalException As ApplicationException = Nothing
    Dim oDT As New DataTable

    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)
    Try

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder
        sbSQL.Append(SqlSelect)

        MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

        oDT = Opcoes.ExecutaDataAdapter(oCmd, sbSQL.ToString)

      End Using

    Catch ex As Exception

      eLocalException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

    End Try
    Opcoes.FinalizaConnection(False)

    If Not eLocalException Is Nothing Then Throw eLocalException

    Return oDT

  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFaturamento, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Not Filtro Is Nothing Then

      If Filtro.CodChamado.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CHAMADO = @CodChamado ")
        oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
      End If

      If Filtro.CodFaturamento.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_FATURAMENTO = @CodFaturamento ")
        oCmd.Parameters.AddWithValue("@CodFaturamento", Filtro.CodFaturamento.Value)
      End If

      ' CodFaturamentoI and CodFaturamentoF are inclusive bounds; either can be set alone, and
      ' when CodFaturamento is also set all three conditions are joined with AND.
      If Filtro.CodFaturamentoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_FATURAMENTO >= @CodFaturamentoI ")
        oCmd.Parameters.AddWithValue("@CodFaturamentoI", Filtro.CodFaturamentoI.Value)
      End If

      If Filtro.CodFaturamentoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_FATURAMENTO <= @CodFaturamentoF ")
        oCmd.Parameters.AddWithValue("@CodFaturamentoF", Filtro.CodFaturamentoF.Value)
      End If

      ' In VB a Nothing string compares equal to String.Empty, so both skip this filter. The text
      ' goes to LIKE as given: the caller must add wildcards such as % for a partial match, and
      ' text without wildcards must match the whole note number.
      If Filtro.NumeroNotaFiscal <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NR_NOTA_FISCAL LIKE @NumeroNotaFiscal ")
        oCmd.Parameters.AddWithValue("@NumeroNotaFiscal", Filtro.NumeroNotaFiscal)
      End If

    End If
  End Sub

  ''' <summary>
  ''' Builds the shared SELECT over alias P with no WHERE, ending in a space so callers can append
  ''' filter text. CarregaDR reads these columns by name, so every column it reads must stay in this
  ''' list.
  ''' </summary>
  Protected Shared Function SqlSelect() As String

    Dim sbSQL As New StringBuilder

    sbSQL.Append("SELECT ")
    sbSQL.Append("	P.COD_FATURAMENTO ")
    sbSQL.Append("	,P.COD_ORCAMENTO ")
    sbSQL.Append("	,P.COD_FP ")
    sbSQL.Append("	,P.COD_CHAMADO ")
    sbSQL.Append("	,P.VALOR_ORCADO ")
    sbSQL.Append("	,P.VALOR_PAGO_ATO ")
    sbSQL.Append("	,P.NR_NOTA_FISCAL ")
    sbSQL.Append("	,P.NR_RECIBO ")
    sbSQL.Append("	,P.NR_SOLICITACAO ")
    sbSQL.Append("	,P.NOME_RESP_PGTO ")
    sbSQL.Append("	,P.CPF_RESP ")
    sbSQL.Append("	,P.CNPJ_RESP ")
    sbSQL.Append("	,P.IE_RESP ")
    sbSQL.Append("	,P.END_RESP ")
    sbSQL.Append("	,P.CIDADE_RESP ")
    sbSQL.Append("	,P.UF_RESP ")
    sbSQL.Append("	,P.CONTATO_RESP ")
    sbSQL.Append("	,P.DATA_ULT_ALT ")
    sbSQL.Append("	,P.COD_USUARIO ")
    sbSQL.Append("	,P.EMAIL_RESP ")
    sbSQL.Append("	,P.TELEFONE_RESP ")
    ' TSTAMP is read as INT so it fits _Tstamp. Salva compares it with the stored
    ' value cast the same way.
    sbSQL.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
    sbSQL.Append("FROM	FATURAMENTO P ")

    Return sbSQL.ToString

  End Function

  ''' <summary>
  ''' Copies the current row into obj's fields by column name, so the reader must already be
  ''' positioned by Read. A NULL becomes Nothing for the number and date fields and String.Empty for
  ''' the text fields, which ParametrosSqlCommand turns back into NULL on save. Several fields
  ''' differ in name from their columns: COD_ORCAMENTO goes to _CodTipoOrcamento, COD_FP to
  ''' _CodFormaPagamento and VALOR_PAGO_ATO to _ValorAto.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOFaturamento)

    If oDR.Item("COD_FATURAMENTO") IsNot DBNull.Value Then obj._CodFaturamento = oDR.Item("COD_FATURAMENTO") Else obj._CodFaturamento = Nothing
    If oDR.Item("COD_ORCAMENTO") IsNot DBNull.Value Then obj._CodTipoOrcamento = oDR.Item("COD_ORCAMENTO") Else obj._CodTipoOrcamento = Nothing
    If oDR.Item("COD_FP") IsNot DBNull.Value Then obj._CodFormaPagamento = oDR.Item("COD_FP") Else obj._CodFormaPagamento = Nothing
    If oDR.Item("COD_CHAMADO") IsNot DBNull.Value Then obj._CodChamado = oDR.Item("COD_CHAMADO") Else obj._CodChamado = Nothing
    If oDR.Item("VALOR_ORCADO") IsNot DBNull.Value Then obj._ValorOrcado = oDR.Item("VALOR_ORCADO") Else obj._ValorOrcado = Nothing
    If oDR.Item("VALOR_PAGO_ATO") IsNot DBNull.Value Then obj._ValorAto = oDR.Item("VALOR_PAGO_ATO") Else obj._ValorAto = Nothing
    If oDR.Item("NR_NOTA_FISCAL") IsNot DBNull.Value Then obj._NumeroNotaFiscal = oDR.Item("NR_NOTA_FISCAL") Else obj._NumeroNotaFiscal = String.Empty
    If oDR.Item("NR_RECIBO") IsNot DBNull.Value Then obj._NumeroRecibo = oDR.Item("NR_RECIBO") Else obj._NumeroRecibo = String.Empty
    If oDR.Item("NR_SOLICITACAO") IsNot DBNull.Value Then obj._NumeroSolicitacao = oDR.Item("NR_SOLICITACAO") Else obj._NumeroSolicitacao = String.Empty
    If oDR.Item("NOME_RESP_PGTO") IsNot DBNull.Value Then obj._NomeRespPgto = oDR.Item("NOME_RESP_PGTO") Else obj._NomeRespPgto = String.Empty
    If oDR.Item("CPF_RESP") IsNot DBNull.Value Then obj._CPFResp = oDR.Item("CPF_RESP") Else obj._CPFResp = String.Empty
    If oDR.Item("CNPJ_RESP") IsNot DBNull.Value Then obj._CNPJResp = oDR.Item("CNPJ_RESP") Else obj._CNPJResp = String.Empty
    If oDR.Item("IE_RESP") IsNot DBNull.Value Then obj._IEResp = oDR.Item("IE_RESP") Else obj._IEResp = String.Empty
    If oDR.Item("END_RESP") IsNot DBNull.Value Then obj._EndResp = oDR.Item("END_RESP") Else obj._EndResp = String.Empty
    If oDR.Item("CIDADE_RESP") IsNot DBNull.Value Then obj._CidadeResp = oDR.Item("CIDADE_RESP") Else obj._CidadeResp = String.Empty
    If oDR.Item("UF_RESP") IsNot DBNull.Value Then obj._UFResp = oDR.Item("UF_RESP") Else obj._UFResp = String.Empty
    If oDR.Item("CONTATO_RESP") IsNot DBNull.Value Then obj._ContatoResp = oDR.Item("CONTATO_RESP") Else obj._ContatoResp = String.Empty
    If oDR.Item("DATA_ULT_ALT") IsNot DBNull.Value Then obj._DataUltAlt = oDR.Item("DATA_ULT_ALT") Else obj._DataUltAlt = Nothing
    If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then obj._CodUsuario = oDR.Item("COD_USUARIO") Else obj._CodUsuario = Nothing
    ' This stamp, already cast to INT by SqlSelect, is the value Salva sends back in its UPDATE
    ' check.
    If oDR.Item("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR.Item("TSTAMP") Else obj._Tstamp = Nothing
    If oDR.Item("EMAIL_RESP") IsNot DBNull.Value Then obj._EmailResp = oDR.Item("EMAIL_RESP") Else obj._EmailResp = String.Empty
    If oDR.Item("TELEFONE_RESP") IsNot DBNull.Value Then obj._TelefoneResp = oDR.Item("TELEFONE_RESP") Else obj._TelefoneResp = String.Empty

  End Sub

#End Region

#Region "Salva"

  ''' <summary>
  ''' Writes obj to FATURAMENTO inside a transaction. It inserts when obj has no key or is a SaveAs
  ''' copy; otherwise it updates the row only while the row's TSTAMP still equals obj._Tstamp. A
  ''' non-SaveAs save first compares the budgeted and paid values with the stored row of the same
  ''' chamado and records any change as a system observation. Every failure, including a write that
  ''' touched no row, leaves as an ApplicationException, and a failed plain insert has its key and
  ''' stamp cleared again.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOFaturamento, ByVal Opcoes As BOOpcoes)

    Dim sbSQL As StringBuilder
    Dim eLocalException As ApplicationException = Nothing
    Dim bNew As Boolean

    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)

    ' Read before IniciaTransacao. When Opcoes already had an outer transaction, this method does
    ' not commit, does not roll back after a missed update and does not finalize the connection,
    ' leaving all three to the caller.
    Dim bTransExt As Boolean = Opcoes.bTExterna

    Try

      Opcoes.IniciaTransacao()

      Dim _oFaturamento As New BOFaturamento
      Dim _text As String = String.Empty

      ' obj.CodChamado must have a value here, and obj.CodUsuario too when a change is logged;
      ' .Value on an empty one throws, and the save fails through the Catch.
      If Not obj.SaveAs Then
        'Considerando que existe apenas um valor de orçado e/ou pago,
        'vamos verificar se existet uam alteração nesta data.
        'para criar a Observação avisando da troca de valor.
        If _oFaturamento.CarregaAK1(obj.CodChamado.Value, Opcoes) Then
          If _oFaturamento.ValorOrcado.HasValue Then
            If Not obj.ValorOrcado.HasValue Then
              _text = String.Format("Chamado {3} - {0} alterado de {1} para {2} ", ML.Valor("frmChFaturamentoColVALORORCADO"), _oFaturamento.ValorOrcado.Value, "Sem Valor", obj.CodChamado.Value)
            End If
          End If

          If Not _oFaturamento.ValorOrcado.HasValue Then
            If obj.ValorOrcado.HasValue Then
              If Not String.IsNullOrEmpty(_text) Then
                _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORORCADO"), "Sem Valor", obj.ValorOrcado.Value, obj.CodChamado.Value)
              Else
                _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORORCADO"), "Sem Valor", obj.ValorOrcado.Value, obj.CodChamado.Value)
              End If
            End If
          End If

          If _oFaturamento.ValorOrcado.HasValue Then
            If obj.ValorOrcado.HasValue Then
              If _oFaturamento.ValorOrcado.Value <> obj.ValorOrcado.Value Then
                If Not String.IsNullOrEmpty(_text) Then
                  _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORORCADO"), _oFaturamento.ValorOrcado.Value, obj.ValorOrcado.Value, obj.CodChamado.Value)
                Else
                  _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORORCADO"), _oFaturamento.ValorOrcado.Value, obj.ValorOrcado.Value, obj.CodChamado.Value)
                End If
              End If
            End If
          End If

          ' The paid value goes through the same three cases as the budgeted value, appending to
          ' any text already built.
          If Not obj.ValorAto.HasValue Then
            If _oFaturamento.ValorAto.HasValue Then
              If Not String.IsNullOrEmpty(_text) Then
                ' When text already exists, the new item goes on a new line after a leading space,
                ' and the format places another "Chamado n - " ahead of the earlier text. Two
                ' changes therefore read "Chamado 42 - Chamado 42 - <label1> alterado de 100 para
                ' 150", followed on the next line by " <label2> alterado de ...".
                _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORPAGOATO"), _oFaturamento.ValorAto.Value, "Sem Valor", obj.CodChamado.Value)
              Else
                _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORPAGOATO"), _oFaturamento.ValorAto.Value, "Sem Valor", obj.CodChamado.Value)
              End If
            End If
          End If

          If obj.ValorAto.HasValue Then
            If Not _oFaturamento.ValorAto.HasValue Then
              If Not String.IsNullOrEmpty(_text) Then
                _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORPAGOATO"), "Sem Valor", obj.ValorAto.Value, obj.CodChamado.Value)
              Else
                _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORPAGOATO"), "Sem Valor", obj.ValorAto.Value, obj.CodChamado.Value)
              End If
            End If
          End If

          If _oFaturamento.ValorAto.HasValue Then
            If obj.ValorAto.HasValue Then
              If _oFaturamento.ValorAto.Value <> obj.ValorAto.Value Then
                If Not String.IsNullOrEmpty(_text) Then
                  _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORPAGOATO"), _oFaturamento.ValorAto.Value, obj.ValorAto.Value, obj.CodChamado.Value)
                Else
                  _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORPAGOATO"), _oFaturamento.ValorAto.Value, obj.ValorAto.Value, obj.CodChamado.Value)
                End If
              End If
            End If
          End If

        Else

          ' With no stored row for the chamado, each value now present is reported as changed from
          ' "Sem Valor", and absent values are not mentioned.
          If obj.ValorOrcado.HasValue Then
            _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORORCADO"), "Sem Valor", obj.ValorOrcado.Value, obj.CodChamado.Value)
          End If

          If obj.ValorAto.HasValue Then
            If Not String.IsNullOrEmpty(_text) Then
              _text = String.Format("Chamado {5} - {0}{1} {2} alterado de {3} para {4}", _text, vbNewLine, ML.Valor("frmChFaturamentoColVALORPAGOATO"), "Sem Valor", obj.ValorAto.Value, obj.CodChamado.Value)
            Else
              _text = String.Format("Chamado {3} - {0} alterado de {1} para {2}", ML.Valor("frmChFaturamentoColVALORPAGOATO"), "Sem Valor", obj.ValorAto.Value, obj.CodChamado.Value)
            End If
          End If
        End If
        ' The observation is saved with Opcoes.Trans, the transaction begun by IniciaTransacao
        ' above, and is typed eTipoObservacao.Sistema.
        If Not String.IsNullOrEmpty(_text) Then
          Dim _oObservacao As New BOObservacao
          _oObservacao.CurrentDB = obj.CurrentDB
          _oObservacao.CodChamado = obj.CodChamado.Value
          _oObservacao.CodUsuario = obj.CodUsuario.Value
          _oObservacao.Datahora = BOMisc.DataHoraAtual(Nothing, Nothing)
          _oObservacao.TipoObservacao = eTipoObservacao.Sistema
          _oObservacao.Obs = _text
          _oObservacao.Salva(Opcoes.Trans)
        End If
      End If

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder

        With oCmd

          ' A SaveAs copy is always inserted, whether or not it has a key; without SaveAs, a key
          ' means update.
          If (Not obj._CodFaturamento.HasValue) Or (obj.SaveAs And obj._CodFaturamento.HasValue) Then

            bNew = True

            'Insert
            sbSQL.Append("INSERT INTO FATURAMENTO( ")
            sbSQL.Append("	COD_ORCAMENTO ")
            sbSQL.Append("	,COD_FP ")
            sbSQL.Append("	,COD_CHAMADO ")
            sbSQL.Append("	,VALOR_ORCADO ")
            sbSQL.Append("	,VALOR_PAGO_ATO ")
            sbSQL.Append("	,NR_NOTA_FISCAL ")
            sbSQL.Append("	,NR_RECIBO ")
            sbSQL.Append("	,NR_SOLICITACAO ")
            sbSQL.Append("	,NOME_RESP_PGTO ")
            sbSQL.Append("	,CPF_RESP ")
            sbSQL.Append("	,CNPJ_RESP ")
            sbSQL.Append("	,IE_RESP ")
            sbSQL.Append("	,END_RESP ")
            sbSQL.Append("	,CIDADE_RESP ")
            sbSQL.Append("	,UF_RESP ")
            sbSQL.Append("	,CONTATO_RESP ")
            sbSQL.Append("	,DATA_ULT_ALT ")
            sbSQL.Append("	,COD_USUARIO ")
            sbSQL.Append("	,EMAIL_RESP ")
            sbSQL.Append("	,TELEFONE_RESP ")
            sbSQL.Append(") VALUES ( ")
            sbSQL.Append("	@COD_ORCAMENTO ")
            sbSQL.Append("	,@COD_FP ")
            sbSQL.Append("	,@COD_CHAMADO ")
            sbSQL.Append("	,@VALOR_ORCADO ")
            sbSQL.Append("	,@VALOR_PAGO_ATO ")
            sbSQL.Append("	,@NR_NOTA_FISCAL ")
            sbSQL.Append("	,@NR_RECIBO ")
            sbSQL.Append("	,@NR_SOLICITACAO ")
            sbSQL.Append("	,@NOME_RESP_PGTO ")
            sbSQL.Append("	,@CPF_RESP ")
            sbSQL.Append("	,@CNPJ_RESP ")
            sbSQL.Append("	,@IE_RESP ")
            sbSQL.Append("	,@END_RESP ")
            sbSQL.Append("	,@CIDADE_RESP ")
            sbSQL.Append("	,@UF_RESP ")
            sbSQL.Append("	,@CONTATO_RESP ")
            sbSQL.Append("	,@DATA_ULT_ALT ")
            sbSQL.Append("	,@COD_USUARIO ")
            sbSQL.Append("	,@EMAIL_RESP ")
            sbSQL.Append("	,@TELEFONE_RESP ")
            sbSQL.Append(") ")

          Else

            'Update
            sbSQL.Append("UPDATE FATURAMENTO SET ")
            sbSQL.Append("	COD_ORCAMENTO = @COD_ORCAMENTO ")
            sbSQL.Append("	,COD_FP = @COD_FP ")
            sbSQL.Append("	,COD_CHAMADO = @COD_CHAMADO ")
            sbSQL.Append("	,VALOR_ORCADO = @VALOR_ORCADO ")
            sbSQL.Append("	,VALOR_PAGO_ATO = @VALOR_PAGO_ATO ")
            sbSQL.Append("	,NR_NOTA_FISCAL = @NR_NOTA_FISCAL ")
            sbSQL.Append("	,NR_RECIBO = @NR_RECIBO ")
            sbSQL.Append("	,NR_SOLICITACAO = @NR_SOLICITACAO ")
            sbSQL.Append("	,NOME_RESP_PGTO = @NOME_RESP_PGTO ")
            sbSQL.Append("	,CPF_RESP = @CPF_RESP ")
            sbSQL.Append("	,CNPJ_RESP = @CNPJ_RESP ")
            sbSQL.Append("	,IE_RESP = @IE_RESP ")
            sbSQL.Append("	,END_RESP = @END_RESP ")
            sbSQL.Append("	,CIDADE_RESP = @CIDADE_RESP ")
            sbSQL.Append("	,UF_RESP = @UF_RESP ")
            sbSQL.Append("	,CONTATO_RESP = @CONTATO_RESP ")
            sbSQL.Append("	,DATA_ULT_ALT = @DATA_ULT_ALT ")
            sbSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
            sbSQL.Append("	,EMAIL_RESP = @EMAIL_RESP ")
            sbSQL.Append("	,TELEFONE_RESP = @TELEFONE_RESP ")
            sbSQL.Append("WHERE COD_FATURAMENTO = @COD_FATURAMENTO ")
            ' If another save has changed the row since obj was loaded, the row's TSTAMP no longer
            ' matches and no row is updated; the zero count below then turns this into an error.
            sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

          End If

          ' The UPDATE branch is only reached when obj has a key, so ParametrosSqlCommand always
          ' binds the @COD_FATURAMENTO that its WHERE needs.
          ParametrosSqlCommand(oCmd, obj)

          ' Zero affected rows means a missing row or a stale TSTAMP on update. It becomes this
          ' save's error: an owned transaction is rolled back, Exit Try skips the commit, the
          ' Finally still runs, and the stored exception is thrown at the end.
          If Opcoes.ExecutaNonQuery(oCmd, sbSQL.ToString) = 0 Then
            eLocalException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
            If Not bTransExt Then Opcoes.RollbackTransacao(True)
            Exit Try
          End If

        End With

        ' The new key is read back only for a plain insert outside the DataWarehouse database. If
        ' that read throws, the error is ignored and _CodFaturamento stays Nothing.
        If bNew And Not obj.SaveAs And Not obj.CurrentDB = eDatabases.DataWarehouse Then
          oCmd.Parameters.Clear()
          oCmd.CommandText = "SELECT @@IDENTITY"
          Try
            obj._CodFaturamento = CInt(oCmd.ExecuteScalar)
          Catch
          End Try
        End If

        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value. A SaveAs copy keeps its source's stamp.
        If Not obj.SaveAs And Not obj.CurrentDB = eDatabases.DataWarehouse Then
          oCmd.Parameters.Clear()
          oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FATURAMENTO WHERE COD_FATURAMENTO = @COD_FATURAMENTO"
          ' On insert this is the identity just read; on update it is the existing key.
          oCmd.Parameters.AddWithValue("@COD_FATURAMENTO", obj._CodFaturamento.Value)
          obj._Tstamp = CInt(oCmd.ExecuteScalar())
        End If
      End Using

      If Not bTransExt Then
        Opcoes.CommitTransacao(True)
      End If

    Catch ex As Exception

      eLocalException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmChFaturamentoColCOD_FATURAMENTO")

      Throw eLocalException

    Finally
      ' eLocalException is set both by the Catch and on the zero-row path, so a failed plain
      ' insert gets its key and stamp cleared, and a retry inserts again instead of updating.
      If bNew AndAlso Not obj.SaveAs AndAlso eLocalException IsNot Nothing Then obj._CodFaturamento = Nothing : obj._Tstamp = Nothing

      ' Runs on every path, including the throw from the Catch; with an outer transaction the
      ' caller finalizes.
      If Not bTransExt Then Opcoes.FinalizaConnection(True)

    End Try

    ' Only the zero-row path gets here with an exception, since the Catch has already thrown.
    If Not eLocalException Is Nothing Then Throw eLocalException

  End Sub

#End Region

#Region "Remove"

  ''' <summary>
  ''' Deletes the row with obj's key inside a transaction; obj._CodFaturamento must have a value, or
  ''' .Value throws and the error is converted like any other. The affected row count is not
  ''' checked, so removing a row that is already gone completes without error, and no TSTAMP
  ''' comparison is made.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOFaturamento, ByVal Opcoes As BOOpcoes)

    Dim sbSQL As StringBuilder
    Dim eLocalException As ApplicationException = Nothing

    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)

    Dim bTransExt As Boolean = Opcoes.bTExterna
    Try

      Opcoes.IniciaTransacao()

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder

        'DELETE
        sbSQL.Append("DELETE FROM FATURAMENTO ")
        sbSQL.Append("WHERE COD_FATURAMENTO = @COD_FATURAMENTO ")

        oCmd.Parameters.AddWithValue("@COD_FATURAMENTO", obj._CodFaturamento.Value)

        Opcoes.ExecutaNonQuery(oCmd, sbSQL.ToString)

      End Using

      If Not bTransExt Then
        Opcoes.CommitTransacao(True)
      End If

    Catch ex As Exception

      ' The Catch does not rethrow; the converted error is thrown after the connection step below.
      eLocalException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)

    End Try

    If Not bTransExt Then
      Opcoes.FinalizaConnection(True)
    End If

    If Not eLocalException Is Nothing Then
      Throw eLocalException
    End If

  End Sub

#End Region

#Region "Diversos"

  ''' <summary>
  ''' Binds one parameter for each FATURAMENTO column from obj's fields. Salva's INSERT and UPDATE
  ''' texts both use these names, so a name must match in both. A field with no value, or a text
  ''' field equal to String.Empty, is bound as DBNull with an explicit SqlDbType instead, the
  ''' reverse of how CarregaDR reads NULL.
  ''' </summary>
  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOFaturamento)

    With oCmd

      ' Added only when obj has a key; the UPDATE's WHERE depends on it.
      If obj._CodFaturamento.HasValue Then
        .Parameters.AddWithValue("@COD_FATURAMENTO", obj._CodFaturamento.Value)
      End If
      
      If obj._CodTipoOrcamento.HasValue Then
        .Parameters.AddWithValue("@COD_ORCAMENTO", obj._CodTipoOrcamento.Value)
      Else
        .Parameters.Add("@COD_ORCAMENTO", SqlDbType.Int)
        .Parameters.Item("@COD_ORCAMENTO").Value = DBNull.Value
      End If

      If obj._CodFormaPagamento.HasValue Then
        .Parameters.AddWithValue("@COD_FP", obj._CodFormaPagamento.Value)
      Else
        .Parameters.Add("@COD_FP", SqlDbType.Int)
        .Parameters.Item("@COD_FP").Value = DBNull.Value
      End If

      If obj._CodChamado.HasValue Then
        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
      Else
        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
        .Parameters.Item("@COD_CHAMADO").Value = DBNull.Value
      End If

      If obj._ValorOrcado.HasValue Then
        .Parameters.AddWithValue("@VALOR_ORCADO", obj._ValorOrcado.Value)
      Else
        .Parameters.Add("@VALOR_ORCADO", SqlDbType.Decimal)
        .Parameters.Item("@VALOR_ORCADO").Value = DBNull.Value
      End If

      If obj._ValorAto.HasValue Then
        .Parameters.AddWithValue("@VALOR_PAGO_ATO", obj._ValorAto.Value)
      Else
        .Parameters.Add("@VALOR_PAGO_ATO", SqlDbType.Decimal)
        .Parameters.Item("@VALOR_PAGO_ATO").Value = DBNull.Value
      End If

      ' A Nothing string also compares equal to String.Empty in VB, so Nothing is stored as NULL
      ' as well.
      If obj._NumeroNotaFiscal <> String.Empty Then
        .Parameters.AddWithValue("@NR_NOTA_FISCAL", obj._NumeroNotaFiscal)
      Else
        .Parameters.Add("@NR_NOTA_FISCAL", SqlDbType.VarChar)
        .Parameters.Item("@NR_NOTA_FISCAL").Value = DBNull.Value
      End If

      If obj._NumeroRecibo <> String.Empty Then
        .Parameters.AddWithValue("@NR_RECIBO", obj._NumeroRecibo)
      Else
        .Parameters.Add("@NR_RECIBO", SqlDbType.VarChar)
        .Parameters.Item("@NR_RECIBO").Value = DBNull.Value
      End If

      If obj._NumeroSolicitacao <> String.Empty Then
        .Parameters.AddWithValue("@NR_SOLICITACAO", obj._NumeroSolicitacao)
      Else
        .Parameters.Add("@NR_SOLICITACAO", SqlDbType.VarChar)
        .Parameters.Item("@NR_SOLICITACAO").Value = DBNull.Value
      End If

      If obj._NomeRespPgto <> String.Empty Then
        .Parameters.AddWithValue("@NOME_RESP_PGTO", obj._NomeRespPgto)
      Else
        .Parameters.Add("@NOME_RESP_PGTO", SqlDbType.VarChar)
        .Parameters.Item("@NOME_RESP_PGTO").Value = DBNull.Value
      End If

      If obj._CPFResp <> String.Empty Then
        .Parameters.AddWithValue("@CPF_RESP", obj._CPFResp)
      Else
        .Parameters.Add("@CPF_RESP", SqlDbType.VarChar)
        .Parameters.Item("@CPF_RESP").Value = DBNull.Value
      End If

      If obj._CNPJResp <> String.Empty Then
        .Parameters.AddWithValue("@CNPJ_RESP", obj._CNPJResp)
      Else
        .Parameters.Add("@CNPJ_RESP", SqlDbType.VarChar)
        .Parameters.Item("@CNPJ_RESP").Value = DBNull.Value
      End If

      If obj._IEResp <> String.Empty Then
        .Parameters.AddWithValue("@IE_RESP", obj._IEResp)
      Else
        .Parameters.Add("@IE_RESP", SqlDbType.VarChar)
        .Parameters.Item("@IE_RESP").Value = DBNull.Value
      End If

      If obj._EndResp <> String.Empty Then
        .Parameters.AddWithValue("@END_RESP", obj._EndResp)
      Else
        .Parameters.Add("@END_RESP", SqlDbType.VarChar)
        .Parameters.Item("@END_RESP").Value = DBNull.Value
      End If

      If obj._UFResp <> String.Empty Then
        .Parameters.AddWithValue("@UF_RESP", obj._UFResp)
      Else
        .Parameters.Add("@UF_RESP", SqlDbType.VarChar)
        .Parameters.Item("@UF_RESP").Value = DBNull.Value
      End If

      If obj._ContatoResp <> String.Empty Then
        .Parameters.AddWithValue("@CONTATO_RESP", obj._ContatoResp)
      Else
        .Parameters.Add("@CONTATO_RESP", SqlDbType.VarChar)
        .Parameters.Item("@CONTATO_RESP").Value = DBNull.Value
      End If

      If obj._DataUltAlt.HasValue Then
        .Parameters.AddWithValue("@DATA_ULT_ALT", obj._DataUltAlt.Value)
      Else
        .Parameters.Add("@DATA_ULT_ALT", SqlDbType.DateTime)
        .Parameters.Item("@DATA_ULT_ALT").Value = DBNull.Value
      End If

      If obj._CodUsuario.HasValue Then
        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
      Else
        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
        .Parameters.Item("@COD_USUARIO").Value = DBNull.Value
      End If

      If obj._CidadeResp <> String.Empty Then
        .Parameters.AddWithValue("@CIDADE_RESP", obj._CidadeResp)
      Else
        .Parameters.Add("@CIDADE_RESP", SqlDbType.VarChar)
        .Parameters.Item("@CIDADE_RESP").Value = DBNull.Value
      End If

      If obj._EmailResp <> String.Empty Then
        .Parameters.AddWithValue("@EMAIL_RESP", obj._EmailResp)
      Else
        .Parameters.Add("@EMAIL_RESP", SqlDbType.VarChar)
        .Parameters.Item("@EMAIL_RESP").Value = DBNull.Value
      End If

      If obj._TelefoneResp <> String.Empty Then
        .Parameters.AddWithValue("@TELEFONE_RESP", obj._TelefoneResp)
      Else
        .Parameters.Add("@TELEFONE_RESP", SqlDbType.VarChar)
        .Parameters.Item("@TELEFONE_RESP").Value = DBNull.Value
      End If

    End With

  End Sub

  ''' <summary>
  ''' Builds one new BOFaturamento per row matching Filtro, each filled by CarregaDR, and returns
  ''' them as a typed array. No match gives an empty array, and a Nothing filter returns every row.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroFaturamento, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As BOFaturamento()

    Dim sbSQL As StringBuilder
    Dim oDR As SqlDataReader = Nothing : Dim bWhere As Boolean = False
    Dim eLocalException As ApplicationException = Nothing
    Dim aReturn As New ArrayList
    Opcoes.InicializaConnection(ML.Valor("TabFaturamentoSingular"), eGenero.Masculino)
    Try

      Using oCmd As New SqlCommand

        sbSQL = New StringBuilder
        sbSQL.Append(SqlSelect)

        MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

        oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)

        ' Each row gets a fresh object, so the array holds distinct instances rather than one
        ' object overwritten repeatedly.
        Do While oDR.Read
          Dim obj As New BOFaturamento
          CarregaDR(oDR, obj)
          aReturn.Add(obj)
        Loop
        oDR.Close()
        oDR = Nothing

      End Using

    Catch ex As Exception

      FechaDataReader(oDR)
      eLocalException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

    End Try
    Opcoes.FinalizaConnection(False)

    If Not eLocalException Is Nothing Then
      Throw eLocalException
    End If


    ' ArrayList.ToArray with the element type yields an Array of BOFaturamento, which CType casts
    ' to the typed array.
    Return CType(aReturn.ToArray(GetType(BOFaturamento)), BOFaturamento())

  End Function

  ''' <summary>
  ''' Sets NR_SOLICITACAO to valor on every row whose COD_CHAMADO is in chamados. It uses its own
  ''' connection from GetDBConnection instead of BOOpcoes, so it runs outside any transaction held
  ''' by Opcoes. A failed connection and a failed update are each wrapped in an
  ''' ApplicationException, with the original error as the inner exception.
  ''' </summary>
  Public Shared Sub AtualizaNrSolicitacao(ByVal chamados As List(Of Integer), ByVal valor As String, ByVal database As eDatabases)
    Dim oCnn As SqlClient.SqlConnection = Nothing
    Try
      oCnn = GetDBConnection(database)
    Catch ex As Exception
      Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabFaturamentosSingular")), ex)
    End Try

    Try
      Using oCmd As New SqlCommand
        oCmd.Connection = oCnn
        With oCmd
          Dim sb As New StringBuilder
          sb.Append("UPDATE FATURAMENTO ")
          sb.Append("SET NR_SOLICITACAO = @valor ")
          ' The ids are joined with commas into the statement text, so [3, 7, 9] reads "WHERE
          ' COD_CHAMADO IN ( 3,7,9 )". An empty list gives "IN (  )", which SQL Server rejects, so
          ' the call ends in the wrapped exception below.
          sb.AppendFormat("WHERE COD_CHAMADO IN ( {0} )", String.Join(",", chamados.ToArray))
          .Parameters.AddWithValue("@valor", valor)
          .CommandText = sb.ToString
          .ExecuteNonQuery()
        End With
      End Using
      ' The connection is released on both paths; on failure it is released before the error is
      ' wrapped and thrown.
      ReleaseDBConnection(oCnn)
    Catch ex As Exception
      ReleaseDBConnection(oCnn)

      Throw New ApplicationException(String.Format("Não foi possível atualizar o {0} dos chamados.", ML.Valor("frmChFaturamentoColNUMEROSOLICITACAO")), ex)
    End Try
  End Sub

#End Region

End Class
