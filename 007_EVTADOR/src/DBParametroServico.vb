' Reads and writes rows of the PARAMETROS_SERVICOS table. Single rows are loaded by COD_PS or by
' parameter type plus three optional codes, lists and arrays are loaded through a shared filter
' builder, rows are saved with a row-version check, and rows are deleted. Every public method
' either opens its own connection through DBControl and releases it at the end, or joins a
' caller's transaction by taking its Connection and leaves commit and release to the caller.
' SqlSelect supplies the column list that CarregaDR reads by name, and MontaFiltros appends
' WHERE/AND clauses while tracking whether a WHERE already exists. Failures are wrapped in
' ApplicationException with messages looked up through ML.Valor, and most methods hold the error
' until the connection is released.
Imports System.Text
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Public Class DBParametroServico

#Region " GET"

  ''' <summary>
  ''' Fills obj from the row whose COD_PS equals CodPS and returns True. If no row matches it
  ''' returns False and leaves obj untouched. Without Trans, the database is chosen by
  ''' obj.CurrentDB, unlike the list and array loaders, which always use eDatabases.Producao.
  ''' </summary>
  Public Shared Function CarregaPK(ByRef obj As BOParametroServico, ByVal CodPS As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

    Dim isOK As Boolean
    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    ' Keeps the wrapped error so the connection can be released before it is thrown.
    Dim E As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing

    isOK = False

    ' With no transaction the method opens and owns its connection. A failure here is rethrown at
    ' once because there is nothing to release yet.
    If IsNothing(Trans) Then
      Try
        cnn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      ' Trans is typed Object, so Connection is read late-bound at run time. The caller's
      ' transaction supplies the connection, which is used as is.
      cnn = Trans.Connection
    End If

    Try
      sb = New StringBuilder
      ' SqlSelect ends with the FROM clause and the alias P, so the WHERE clause can be appended
      ' directly.
      sb.Append(SqlSelect)
      sb.Append("WHERE  COD_PS = @COD_PS ")
      Using cmd As New SqlCommand(sb.ToString, cnn)
        cmd.Parameters.AddWithValue("@COD_PS", CodPS)
        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command is enlisted in it, so the caller's transaction is attached here.
        If Not IsNothing(Trans) Then cmd.Transaction = Trans
        dr = cmd.ExecuteReader
        ' Only the first row is read. Because COD_PS is matched by equality, at most one row is
        ' expected.
        If dr.Read Then
          isOK = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using
    Catch ex As Exception
      ' ExecuteReader may have succeeded before the failure, so the reader, which can be Nothing
      ' or still open, is handed to FechaDataReader before the connection is released.
      DBControl.FechaDataReader(dr)
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
    End Try
    ' The connection is released only when this method opened it. A connection taken from Trans
    ' belongs to the caller.
    If IsNothing(Trans) Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

    Return isOK

  End Function

  ''' <summary>
  ''' Loads the row identified by TipoParam and the three codes. A code passed as Nothing becomes IS
  ''' NULL instead of being dropped, so the match is exact. For example, TipoParam=3, nCodCentral=5
  ''' and the other two Nothing give TIPO_PARAMETRO=3 AND COD_CENTRAL=5 AND COD_SERVICO IS NULL AND
  ''' COD_HOSPITAL IS NULL, which finds the central-level row but not the hospital-level rows under
  ''' it. The return type is Object, but the value returned is the Boolean isOK.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOParametroServico, ByVal TipoParam As BOParametroServico.eTiposParametro, ByVal nCodCentral? As Integer, ByVal nCodServico? As Integer, ByVal nCodHospital? As Integer, Optional ByVal Trans As Object = Nothing) As Object

    Dim isOK As Boolean
    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing

    isOK = False

    If IsNothing(Trans) Then
      Try
        cnn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      cnn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand

        sb = New StringBuilder
        sb.Append(SqlSelect)
        sb.Append("WHERE  TIPO_PARAMETRO = @TIPO_PARAMETRO ")
        ' The enum is converted to its integer value for the TIPO_PARAMETRO column.
        cmd.Parameters.AddWithValue("@TIPO_PARAMETRO", CInt(TipoParam))

        ' In SQL, a comparison with NULL is never true. A missing code therefore needs an explicit
        ' IS NULL clause to match rows where that column is empty.
        If Not nCodCentral Is Nothing Then
          sb.Append(" AND COD_CENTRAL = @COD_CENTRAL ")
          cmd.Parameters.AddWithValue("@COD_CENTRAL", nCodCentral.Value)
        Else
          sb.Append(" AND COD_CENTRAL IS NULL ")
        End If
        If Not nCodServico Is Nothing Then
          sb.Append(" AND COD_SERVICO = @COD_SERVICO ")
          cmd.Parameters.AddWithValue("@COD_SERVICO", nCodServico.Value)
        Else
          sb.Append(" AND COD_SERVICO IS NULL ")
        End If
        If Not nCodHospital Is Nothing Then
          sb.Append(" AND COD_HOSPITAL = @COD_HOSPITAL ")
          cmd.Parameters.AddWithValue("@COD_HOSPITAL", nCodHospital.Value)
        Else
          sb.Append(" AND COD_HOSPITAL IS NULL ")
        End If

        ' The text is assigned only after every clause has been appended, because clauses and
        ' their parameters are added together in the lines above.
        cmd.CommandText = sb.ToString
        cmd.Connection = cnn
        If Not IsNothing(Trans) Then cmd.Transaction = Trans
        dr = cmd.ExecuteReader
        If dr.Read Then
          isOK = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        ' Clearing dr means a failure during disposal of the command does not make the catch block
        ' close the reader again.
        dr = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
    End Try
    If IsNothing(Trans) Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

    Return isOK

  End Function

  ''' <summary>
  ''' Replaces the contents of oList, whose Items collection is reached late-bound, with the COD_PS
  ''' and NOME of rows matching Filtro, excluding any COD_PS found among oExceptionList's items. The
  ''' list is sorted by NOME. When nMaxReg is greater than 0 the result is cut to that many rows.
  ''' The production database is always used when no Trans is given.
  ''' </summary>
  Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroParametroServico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If IsNothing(Trans) Then
      Try
        cnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      cnn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand

        sb = New StringBuilder
        sb.Append("SELECT	")
        ' TOP is placed right after SELECT. For example, nMaxReg=50 yields "SELECT TOP 50
        ' P.COD_PS, P.NOME". A value of 0 or less leaves the query unlimited.
        If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
        sb.Append("P.COD_PS, ")
        sb.Append("P.NOME ")
        sb.Append("FROM	PARAMETROS_SERVICOS P ")
        ' MontaFiltros sets bWhere when it writes a WHERE, and the exclusion block below uses it
        ' to choose between WHERE and AND.
        MontaFiltros(Filtro, sb, cmd, bWhere)

        ' AndAlso stops evaluation when the list is Nothing, so Items is never read on Nothing. An
        ' empty exclusion list adds no clause.
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If bWhere = False Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append(" P.COD_PS NOT IN ( ")
          Dim sList As New StringBuilder
          Dim nExc As Integer = 0
          ' Each excluded value gets its own numbered parameter. For example, three items produce
          ' "P.COD_PS NOT IN ( @COD_PS_EXC0,@COD_PS_EXC1,@COD_PS_EXC2 )", with each item.Value
          ' bound through AddWithValue as it stands.
          For Each item As ListItem In oExceptionList.Items
            If sList.Length > 0 Then sList.Append(",")
            sList.Append("@COD_PS_EXC" & nExc.ToString)
            cmd.Parameters.AddWithValue("@COD_PS_EXC" & nExc.ToString, item.Value)
            nExc += 1
          Next
          sb.Append(sList.ToString)
          sb.Append(" ) ")
        End If

        ' Position 2 in the select list is P.NOME, so rows come back sorted by name.
        sb.Append("ORDER BY 2 ")

        cmd.CommandText = sb.ToString
        cmd.Connection = cnn
        If Not IsNothing(Trans) Then cmd.Transaction = Trans
        dr = cmd.ExecuteReader

        ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves the old
        ' items in place. A failure part-way through the loop leaves the list partly filled.
        oList.Items.Clear()

        While dr.Read
          ' NOME (column 1) is passed first and COD_PS (column 0) second. The same argument order
          ' is used in CarregaListaPadrao.
          oList.Items.Add(New ListItem(dr(1), dr(0)))
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
    End Try
    If IsNothing(Trans) Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

  End Sub

  ''' <summary>
  ''' Replaces oList's contents with the default parameters, meaning rows with no central, service
  ''' or hospital code, sorted by NOME. Each item carries TIPO_PARAMETRO instead of COD_PS as its
  ''' second constructor argument. It always reads the production database when no Trans is given.
  ''' </summary>
  Public Overloads Shared Sub CarregaListaPadrao(ByVal oList As Object, Optional ByVal Trans As Object = Nothing)

    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing

    If IsNothing(Trans) Then
      Try
        cnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      cnn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand

        sb = New StringBuilder
        sb.Append("SELECT   TIPO_PARAMETRO, NOME ")
        sb.Append("FROM	    PARAMETROS_SERVICOS ")
        sb.Append("WHERE    COD_CENTRAL IS NULL ")
        sb.Append("AND      COD_SERVICO IS NULL ")
        sb.Append("AND      COD_HOSPITAL IS NULL ")
        sb.Append("ORDER BY 2 ")

        cmd.CommandText = sb.ToString
        cmd.Connection = cnn
        If Not IsNothing(Trans) Then cmd.Transaction = Trans
        dr = cmd.ExecuteReader

        oList.Items.Clear()

        While dr.Read
          oList.Items.Add(New ListItem(dr(1), dr(0)))
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ' This error uses the plural table name and the list-load message, unlike the other loaders.
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROS_SERVICOSPlural")), ex)
    End Try
    If IsNothing(Trans) Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

  End Sub

  ''' <summary>
  ''' Returns one fully loaded object per row matching Filtro, in no order set by the query because
  ''' no ORDER BY is appended. If nothing matches, it returns an empty array rather than Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOParametroServico()

    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim oArray As New List(Of BOParametroServico)

    If IsNothing(Trans) Then
      Try
        cnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      cnn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand

        sb = New StringBuilder
        sb.Append(SqlSelect)
        ' Replace changes every "SELECT" in the builder, and SqlSelect contains exactly one. It
        ' runs before MontaFiltros appends anything. For example, nMaxReg=10 turns the start into
        ' "SELECT TOP 10" followed by the column list.
        If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        MontaFiltros(Filtro, sb, cmd, bWhere)

        cmd.CommandText = sb.ToString
        cmd.Connection = cnn
        If Not IsNothing(Trans) Then cmd.Transaction = Trans
        dr = cmd.ExecuteReader

        While dr.Read
          ' A new object is made for each row. CarregaDR assigns every field, so no value carries
          ' over from a previous row.
          Dim obj As New BOParametroServico
          CarregaDR(dr, obj)
          oArray.Add(obj)
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
    End Try
    If IsNothing(Trans) Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

    Return oArray.ToArray

  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroParametroServico, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

    If Not Filtro Is Nothing Then

      If Filtro.CodCentral.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CENTRAL = @CodCentral ")
        oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
      End If
      If Filtro.CodHospital.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_HOSPITAL = @CodHospital ")
        oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
      End If
      If Filtro.CodServico.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_SERVICO = @CodServico ")
        oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
      End If
      If Filtro.CodPS.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_PS = @CodPS ")
        oCmd.Parameters.AddWithValue("@CodPS", Filtro.CodPS.Value)
      End If
      If Filtro.CodPSI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_PS >= @CodPSI ")
        oCmd.Parameters.AddWithValue("@CodPSI", Filtro.CodPSI.Value)
      End If
      If Filtro.CodPSF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_PS <= @CodPSF ")
        oCmd.Parameters.AddWithValue("@CodPSF", Filtro.CodPSF.Value)
      End If
      ' In Visual Basic a Nothing string compares equal to String.Empty, so both skip this filter.
      ' The text is used with LIKE exactly as given, so any wildcards come from the caller.
      If Filtro.Descricao <> String.Empty Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DESCRICAO LIKE @Descricao ")
        oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
      End If
      If Filtro.Nome <> String.Empty Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NOME LIKE @Nome ")
        oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
      End If
      ' This filter and the TipoParametroI and TipoParametroF bounds can be set together, and each
      ' adds its own clause.
      If Filtro.TipoParametro.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_PARAMETRO = @TipoParametro ")
        oCmd.Parameters.AddWithValue("@TipoParametro", Filtro.TipoParametro.Value)
      End If
      If Filtro.TipoParametroI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_PARAMETRO >= @TipoParametroI ")
        oCmd.Parameters.AddWithValue("@TipoParametroI", Filtro.TipoParametroI.Value)
      End If
      If Filtro.TipoParametroF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_PARAMETRO <= @TipoParametroF ")
        oCmd.Parameters.AddWithValue("@TipoParametroF", Filtro.TipoParametroF.Value)
      End If
      If Filtro.TipoValor.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_VALOR = @TipoValor ")
        oCmd.Parameters.AddWithValue("@TipoValor", Filtro.TipoValor.Value)
      End If
      If Filtro.TipoValorI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_VALOR >= @TipoValorI ")
        oCmd.Parameters.AddWithValue("@TipoValorI", Filtro.TipoValorI.Value)
      End If
      If Filtro.TipoValorF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO_VALOR <= @TipoValorF ")
        oCmd.Parameters.AddWithValue("@TipoValorF", Filtro.TipoValorF.Value)
      End If
      If Filtro.ValorBit.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_BIT = @ValorBit ")
        oCmd.Parameters.AddWithValue("@ValorBit", Filtro.ValorBit.Value)
      End If
      If Filtro.ValorDate.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_DATE = @ValorDate ")
        oCmd.Parameters.AddWithValue("@ValorDate", Filtro.ValorDate.Value)
      End If
      If Filtro.ValorDateI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_DATE >= @ValorDateI ")
        oCmd.Parameters.AddWithValue("@ValorDateI", Filtro.ValorDateI.Value)
      End If
      If Filtro.ValorDateF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_DATE <= @ValorDateF ")
        oCmd.Parameters.AddWithValue("@ValorDateF", Filtro.ValorDateF.Value)
      End If
      If Filtro.ValorInt.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_INT = @ValorInt ")
        oCmd.Parameters.AddWithValue("@ValorInt", Filtro.ValorInt.Value)
      End If
      If Filtro.ValorIntI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_INT >= @ValorIntI ")
        oCmd.Parameters.AddWithValue("@ValorIntI", Filtro.ValorIntI.Value)
      End If
      If Filtro.ValorIntF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_INT <= @ValorIntF ")
        oCmd.Parameters.AddWithValue("@ValorIntF", Filtro.ValorIntF.Value)
      End If
      ' The VALOR_STRING condition follows the same LIKE rule as Descricao and Nome: the value is
      ' bound unchanged and an empty or Nothing value adds no clause.
      If Filtro.ValorString <> String.Empty Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALOR_STRING LIKE @ValorString ")
        oCmd.Parameters.AddWithValue("@ValorString", Filtro.ValorString)
      End If
      ' This clause takes no parameter. True produces "IS  NULL" and False produces "IS NOT NULL"
      ' for COD_HOSPITAL.
      If Filtro.CodHospitalNull.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.AppendFormat("	P.COD_HOSPITAL IS {0} NULL", IIf(Filtro.CodHospitalNull.Value, "", "NOT"))
      End If
    End If

  End Sub

  ''' <summary>
  ''' Builds the column list shared by CarregaPK, CarregaAK1 and CarregaArray. It ends at the
  ''' aliased FROM with no WHERE, so callers append their own conditions. CarregaDR reads each of
  ''' these columns by name, so a column added here must also be read there. The result is returned
  ''' by assigning to the function name.
  ''' </summary>
  Protected Shared Function SqlSelect() As String

    Dim sb As New StringBuilder

    sb.Append("SELECT	P.COD_CENTRAL ")
    sb.Append("	,P.COD_HOSPITAL ")
    sb.Append("	,P.COD_PS ")
    sb.Append("	,P.COD_SERVICO ")
    sb.Append("	,P.DESCRICAO ")
    sb.Append("	,P.NOME ")
    sb.Append("	,P.TIPO_PARAMETRO ")
    sb.Append("	,P.TIPO_VALOR ")
    sb.Append("	,P.VALOR_BIT ")
    sb.Append("	,P.VALOR_DATE ")
    sb.Append("	,P.VALOR_DECIMAL ")
    sb.Append("	,P.VALOR_INT ")
    sb.Append("	,P.VALOR_STRING ")
    ' The row version is read back as INT so it fits _Tstamp. Salva compares it with [TSTAMP] cast
    ' to INT, so this cast and the one in Salva's UPDATE must be kept in step.
    sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
    sb.Append("FROM	PARAMETROS_SERVICOS P ")

    SqlSelect = sb.ToString

  End Function

  ''' <summary>
  ''' Copies the reader's current row into obj's fields. For nullable fields a database NULL becomes
  ''' Nothing, and for DESCRICAO, NOME and VALOR_STRING it becomes String.Empty. Salva maps an empty
  ''' string back to NULL, so a load followed by a save keeps those columns NULL.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOParametroServico)

    If oDR("COD_CENTRAL") IsNot DBNull.Value Then
      obj._CodCentral = oDR("COD_CENTRAL")
    Else
      obj._CodCentral = Nothing
    End If
    If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
      obj._CodHospital = oDR("COD_HOSPITAL")
    Else
      obj._CodHospital = Nothing
    End If
    If oDR("COD_PS") IsNot DBNull.Value Then
      obj._CodPS = oDR("COD_PS")
    Else
      obj._CodPS = Nothing
    End If
    If oDR("COD_SERVICO") IsNot DBNull.Value Then
      obj._CodServico = oDR("COD_SERVICO")
    Else
      obj._CodServico = Nothing
    End If
    If oDR("DESCRICAO") IsNot DBNull.Value Then
      obj._Descricao = oDR("DESCRICAO")
    Else
      obj._Descricao = String.Empty
    End If
    If oDR("NOME") IsNot DBNull.Value Then
      obj._Nome = oDR("NOME")
    Else
      obj._Nome = String.Empty
    End If
    If oDR("TIPO_PARAMETRO") IsNot DBNull.Value Then
      obj._TipoParametro = oDR("TIPO_PARAMETRO")
    Else
      obj._TipoParametro = Nothing
    End If
    If oDR("TIPO_VALOR") IsNot DBNull.Value Then
      obj._TipoValor = oDR("TIPO_VALOR")
    Else
      obj._TipoValor = Nothing
    End If
    ' TSTAMP arrives already cast to INT by SqlSelect. This is the value Salva sends back for its
    ' row-version check.
    If oDR("TSTAMP") IsNot DBNull.Value Then
      obj._Tstamp = oDR("TSTAMP")
    Else
      obj._Tstamp = Nothing
    End If
    If oDR("VALOR_BIT") IsNot DBNull.Value Then
      obj._ValorBit = oDR("VALOR_BIT")
    Else
      obj._ValorBit = Nothing
    End If
    If oDR("VALOR_DATE") IsNot DBNull.Value Then
      obj._ValorDate = oDR("VALOR_DATE")
    Else
      obj._ValorDate = Nothing
    End If
    If oDR("VALOR_DECIMAL") IsNot DBNull.Value Then
      obj._ValorDecimal = oDR("VALOR_DECIMAL")
    Else
      obj._ValorDecimal = Nothing
    End If
    If oDR("VALOR_INT") IsNot DBNull.Value Then
      obj._ValorInt = oDR("VALOR_INT")
    Else
      obj._ValorInt = Nothing
    End If
    If oDR("VALOR_STRING") IsNot DBNull.Value Then
      obj._ValorString = oDR("VALOR_STRING")
    Else
      obj._ValorString = String.Empty
    End If

  End Sub

#End Region

#Region " SAVE "

  ''' <summary>
  ''' Inserts obj when _CodPS is Nothing and otherwise updates the row with that COD_PS, provided
  ''' its version still matches _Tstamp. After a successful write it reloads _CodPS (on insert) and
  ''' _Tstamp from the table. Without Trans it runs inside its own transaction and commits it. With
  ''' a caller's transaction it never commits, and it rolls back only its own transaction.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOParametroServico, Optional ByVal Trans As Object = Nothing)

    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim fTrans As Boolean
    Dim bInsert As Boolean

    If IsNothing(Trans) Then
      fTrans = False
      Try
        cnn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      fTrans = True
      cnn = Trans.Connection
    End If
    Try
      ' Its own transaction groups the write with the follow-up reads of the identity and TSTAMP,
      ' so they are committed or rolled back together.
      If fTrans = False Then Trans = cnn.BeginTransaction
      Using cmd As New SqlCommand

        cmd.Connection = cnn
        cmd.Transaction = Trans
        sb = New StringBuilder

        ' A missing key marks a new row. COD_PS is not in the INSERT column list, so its value
        ' comes from the database.
        If obj._CodPS Is Nothing Then

          bInsert = True

          sb.Append("INSERT INTO PARAMETROS_SERVICOS( ")
          sb.Append("	COD_CENTRAL ")
          sb.Append("	,COD_HOSPITAL ")
          sb.Append("	,COD_SERVICO ")
          sb.Append("	,DESCRICAO ")
          sb.Append("	,NOME ")
          sb.Append("	,TIPO_PARAMETRO ")
          sb.Append("	,TIPO_VALOR ")
          sb.Append("	,VALOR_BIT ")
          sb.Append("	,VALOR_DATE ")
          sb.Append("	,VALOR_DECIMAL ")
          sb.Append("	,VALOR_INT ")
          sb.Append("	,VALOR_STRING ")
          sb.Append(") VALUES ( ")
          sb.Append("	@COD_CENTRAL ")
          sb.Append("	,@COD_HOSPITAL ")
          sb.Append("	,@COD_SERVICO ")
          sb.Append("	,@DESCRICAO ")
          sb.Append("	,@NOME ")
          sb.Append("	,@TIPO_PARAMETRO ")
          sb.Append("	,@TIPO_VALOR ")
          sb.Append("	,@VALOR_BIT ")
          sb.Append("	,@VALOR_DATE ")
          sb.Append("	,@VALOR_DECIMAL ")
          sb.Append("	,@VALOR_INT ")
          sb.Append("	,@VALOR_STRING ")
          sb.Append(") ")

        Else

          sb.Append("UPDATE PARAMETROS_SERVICOS SET ")
          sb.Append("	COD_CENTRAL = @COD_CENTRAL ")
          sb.Append("	,COD_HOSPITAL = @COD_HOSPITAL ")
          sb.Append("	,COD_SERVICO = @COD_SERVICO ")
          sb.Append("	,DESCRICAO = @DESCRICAO ")
          sb.Append("	,NOME = @NOME ")
          sb.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
          sb.Append("	,TIPO_VALOR = @TIPO_VALOR ")
          sb.Append("	,VALOR_BIT = @VALOR_BIT ")
          sb.Append("	,VALOR_DATE = @VALOR_DATE ")
          sb.Append("	,VALOR_DECIMAL = @VALOR_DECIMAL ")
          sb.Append("	,VALOR_INT = @VALOR_INT ")
          sb.Append("	,VALOR_STRING = @VALOR_STRING ")
          sb.Append("WHERE	COD_PS = @COD_PS ")
          cmd.Parameters.AddWithValue("@COD_PS", obj._CodPS.Value)
          ' The row is updated only if its version still equals the one read earlier. For example,
          ' if the object was loaded with _Tstamp=1200 and another save moved the row to 1201,
          ' this UPDATE matches zero rows and produces the WDadoAlteradoM error below. A row
          ' deleted in the meantime also matches zero rows.
          sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
          cmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

        End If

        ' These parameters serve both INSERT and UPDATE. Nothing is sent as DBNull with an
        ' explicit SqlDbType, so the parameter still has a declared type when it has no value.
        If Not obj._CodCentral Is Nothing Then
          cmd.Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
        Else
          cmd.Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
          cmd.Parameters("@COD_CENTRAL").Value = DBNull.Value
        End If
        If Not obj._CodHospital Is Nothing Then
          cmd.Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
        Else
          cmd.Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
          cmd.Parameters("@COD_HOSPITAL").Value = DBNull.Value
        End If
        If Not obj._CodServico Is Nothing Then
          cmd.Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
        Else
          cmd.Parameters.Add("@COD_SERVICO", SqlDbType.Int)
          cmd.Parameters("@COD_SERVICO").Value = DBNull.Value
        End If
        ' An empty description is stored as NULL, the reverse of CarregaDR turning NULL into
        ' String.Empty.
        If obj._Descricao <> String.Empty Then
          cmd.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
        Else
          cmd.Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
          cmd.Parameters("@DESCRICAO").Value = DBNull.Value
        End If
        If obj._Nome <> String.Empty Then
          cmd.Parameters.AddWithValue("@NOME", obj._Nome)
        Else
          cmd.Parameters.Add("@NOME", SqlDbType.VarChar)
          cmd.Parameters("@NOME").Value = DBNull.Value
        End If
        If Not obj._TipoParametro Is Nothing Then
          cmd.Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
        Else
          cmd.Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
          cmd.Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
        End If
        If Not obj._TipoValor Is Nothing Then
          cmd.Parameters.AddWithValue("@TIPO_VALOR", obj._TipoValor.Value)
        Else
          cmd.Parameters.Add("@TIPO_VALOR", SqlDbType.Int)
          cmd.Parameters("@TIPO_VALOR").Value = DBNull.Value
        End If
        If Not obj._ValorBit Is Nothing Then
          cmd.Parameters.AddWithValue("@VALOR_BIT", obj._ValorBit.Value)
        Else
          cmd.Parameters.Add("@VALOR_BIT", SqlDbType.Bit)
          cmd.Parameters("@VALOR_BIT").Value = DBNull.Value
        End If
        If Not obj._ValorDate Is Nothing Then
          cmd.Parameters.AddWithValue("@VALOR_DATE", obj._ValorDate.Value)
        Else
          cmd.Parameters.Add("@VALOR_DATE", SqlDbType.DateTime)
          cmd.Parameters("@VALOR_DATE").Value = DBNull.Value
        End If
        If Not obj._ValorDecimal Is Nothing Then
          cmd.Parameters.AddWithValue("@VALOR_DECIMAL", obj._ValorDecimal.Value)
        Else
          cmd.Parameters.Add("@VALOR_DECIMAL", SqlDbType.Decimal)
          cmd.Parameters("@VALOR_DECIMAL").Value = DBNull.Value
        End If
        If Not obj._ValorInt Is Nothing Then
          cmd.Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
        Else
          cmd.Parameters.Add("@VALOR_INT", SqlDbType.Int)
          cmd.Parameters("@VALOR_INT").Value = DBNull.Value
        End If
        If obj._ValorString <> String.Empty Then
          cmd.Parameters.AddWithValue("@VALOR_STRING", obj._ValorString)
        Else
          cmd.Parameters.Add("@VALOR_STRING", SqlDbType.VarChar)
          cmd.Parameters("@VALOR_STRING").Value = DBNull.Value
        End If

        cmd.CommandText = sb.ToString

        ' Zero rows affected means the version check failed or the row is gone. Only its own
        ' transaction is rolled back here. Exit Try skips the catch blocks, runs Finally, and the
        ' error is thrown at the end of the method.
        If cmd.ExecuteNonQuery = 0 Then
          E = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPARAMETROS_SERVICOSSingular")))
          If fTrans = False Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          Exit Try
        End If

        If bInsert Then
          cmd.Parameters.Clear()
          ' @@IDENTITY is read on the same connection and transaction right after the INSERT. CInt
          ' converts the returned numeric value for _CodPS.
          cmd.CommandText = "SELECT @@IDENTITY"
          obj._CodPS = CInt(cmd.ExecuteScalar)
        End If

        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        cmd.Parameters.Clear()
        cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PARAMETROS_SERVICOS WHERE COD_PS = @COD_PS"
        cmd.Parameters.AddWithValue("@COD_PS", obj._CodPS.Value)
        obj._Tstamp = CInt(cmd.ExecuteScalar())
      End Using

      ' Only its own transaction is committed. With a caller's transaction, obj already holds the
      ' new _CodPS and _Tstamp even though the caller may later roll back.
      If fTrans = False Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As SqlException
      ' The two duplicate-key error numbers produce a message naming the central, parameter type,
      ' service and hospital columns as the combination that cannot repeat. Any other SQL error
      ' gets the generic save message.
      If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        E = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPARAMETROS_SERVICOSSingular"), String.Format("{0} {1},{2},{3},{4}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmParametrosServicoColCOD_CENTRAL"), ML.Valor("frmParametrosServicoColTIPO_PARAMETRO"), ML.Valor("frmParametrosServicoColCOD_SERVICO"), ML.Valor("frmParametrosServicoColCOD_HOSPITAL"))), ex)
      Else
        E = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End If
      If fTrans = False AndAlso Trans IsNot Nothing Then
        ' A SqlTransaction whose Connection is Nothing has already been completed, so rollback is
        ' attempted only while it is still usable.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' Finally still runs before the exception leaves the method, so the key reset and connection
      ' release below always happen.
      Throw E
    Catch ex As Exception
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      If fTrans = False AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw E
    Finally
      ' On a failed insert the generated key is cleared, so obj is treated as new again and a
      ' retry inserts instead of updating a row that may have been rolled back. This happens
      ' whether or not the transaction was the caller's.
      If bInsert AndAlso E IsNot Nothing Then obj._CodPS = Nothing
      If fTrans = False Then
        DBControl.ReleaseDBConnection(cnn)
      End If
    End Try

    ' Only the zero-rows path reaches this point with E set, because the catch blocks throw
    ' directly.
    If Not (E Is Nothing) Then
      Throw E
    End If

  End Sub

#End Region

#Region " REMOVE "

  ''' <summary>
  ''' Deletes the row whose COD_PS equals obj._CodPS, with no version check. Zero rows deleted is
  ''' not treated as an error, and obj's fields are left as they were. If _CodPS is Nothing, reading
  ''' .Value fails inside the Try, so the error is wrapped and its own transaction rolled back.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOParametroServico, Optional ByVal Trans As Object = Nothing)

    Dim cnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim E As ApplicationException = Nothing
    Dim fTrans As Boolean

    If IsNothing(Trans) Then
      fTrans = False
      Try
        cnn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End Try
    Else
      fTrans = True
      cnn = Trans.Connection
    End If
    Try
      ' The DELETE runs in its own transaction when no Trans is given, matching Salva's handling.
      If fTrans = False Then Trans = cnn.BeginTransaction
      Using cmd As New SqlCommand

        cmd.Connection = cnn
        cmd.Transaction = Trans
        sb = New StringBuilder
        sb.Append("DELETE FROM PARAMETROS_SERVICOS ")
        sb.Append("WHERE	COD_PS = @COD_PS ")
        cmd.Parameters.AddWithValue("@COD_PS", obj._CodPS.Value)

        cmd.CommandText = sb.ToString
        cmd.ExecuteNonQuery()

      End Using

      If fTrans = False Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As SqlException
      ' The SQL error number held in SQL_POSSUI_DEPENDENCIAS gets the dependency message. Every
      ' other SQL error gets the generic removal message.
      If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
        E = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      Else
        E = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      End If
      If fTrans = False AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As Exception
      E = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_SERVICOSSingular")), ex)
      If fTrans = False AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try
    ' Unlike Salva, the connection is released after the Try and the stored error is thrown only
    ' afterwards, so both error paths release before throwing.
    If fTrans = False Then
      DBControl.ReleaseDBConnection(cnn)
    End If
    If Not (E Is Nothing) Then
      Throw E
    End If

  End Sub

#End Region

End Class
