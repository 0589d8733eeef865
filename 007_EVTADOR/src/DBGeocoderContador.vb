' Reads and writes rows of the GEOCODER_CONTADOR table for BOGeocoderContador objects. It can load
' one row by key or by date, load a filtered array ordered by date descending, insert or update
' with a timestamp check, and delete. Every public method takes an optional transaction object.
' When it is Nothing, the method opens its own connection from DBControl and releases it before
' returning; otherwise it runs on the transaction's connection and leaves commit, rollback and
' release to the caller. Loads build their SQL from SqlSelect, and CarregaDR copies the selected
' columns into the object, so the two must name the same columns.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Public Class DBGeocoderContador


  Friend BOGeocoderContador As Object
  ''' <summary>
  ''' Returns True and fills obj when a row has the given COD_GC. Returns False and leaves obj
  ''' untouched when no row matches.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOGeocoderContador, ByVal CodGC As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim oCnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRetorno As Boolean = False

    If (Trans Is Nothing) Then
      Try
        oCnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End Try
    Else
      ' Trans is typed Object, so Connection is resolved late at run time. The connection belongs
      ' to the caller and is never released here.
      oCnn = Trans.Connection
    End If

    Try
      sb = New StringBuilder
      sb.Append(SqlSelect)
      sb.Append("WHERE  COD_GC = @COD_GC ")
      Using oCmd As New SqlCommand(sb.ToString, oCnn)
        oCmd.Parameters.AddWithValue("@COD_GC", CodGC)

        ' SqlClient rejects a command on a connection with a pending local transaction unless the
        ' command carries that transaction, so it is attached whenever one was passed.
        If Not (Trans Is Nothing) Then
          oCmd.Transaction = Trans
        End If

        oDR = oCmd.ExecuteReader()

        If oDR.Read Then
          bRetorno = True
          CarregaDR(oDR, obj)

        End If
        oDR.Close()
      End Using
    Catch ex As Exception
      ' The error is kept in oExc rather than thrown at once, so the connection is released before
      ' the exception leaves the method.
      DBControl.FechaDataReader(oDR)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCnn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If
    Return bRetorno
  End Function

  ''' <summary>
  ''' Matches on the date alone, since Data.Date drops the time of day. Only the first row the
  ''' reader returns is loaded; with no ORDER BY, which row that is when several share a date is up
  ''' to the server.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOGeocoderContador, ByVal Data As Date, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim oCnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRetorno As Boolean = False

    If (Trans Is Nothing) Then
      Try
        oCnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End Try
    Else
      oCnn = Trans.Connection
    End If

    Try
      sb = New StringBuilder
      sb.Append(SqlSelect)
      sb.Append("WHERE  DATA = @DATA ")
      Using oCmd As New SqlCommand(sb.ToString, oCnn)
        oCmd.Parameters.AddWithValue("@DATA", Data.Date)

        If Not (Trans Is Nothing) Then
          oCmd.Transaction = Trans
        End If

        oDR = oCmd.ExecuteReader()

        If oDR.Read Then
          bRetorno = True
          CarregaDR(oDR, obj)

        End If
        oDR.Close()
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCnn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If
    Return bRetorno
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGeocoderContador, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Filtro Is Nothing Then Return
    If Filtro.CodGC.HasValue Then
      If (Not bWhere) Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If

      sb.Append("	P.COD_GC = @CodGC ")
      oCmd.Parameters.AddWithValue("@CodGC", Filtro.CodGC.Value)
    End If
    If Filtro.Data.HasValue Then
      If (Not bWhere) Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If

      sb.Append("	P.DATA = @Data ")
      oCmd.Parameters.AddWithValue("@Data", Filtro.Data.Value)
    End If
    If Filtro.DataI.HasValue Then
      If (Not bWhere) Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If

      sb.Append("	P.DATA >= @DataI ")
      oCmd.Parameters.AddWithValue("@DataI", Filtro.DataI.Value)
    End If
    If Filtro.DataF.HasValue Then
      If (Not bWhere) Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If

      sb.Append("	P.DATA <= @DataF ")
      oCmd.Parameters.AddWithValue("@DataF", Filtro.DataF.Value)
    End If
  End Sub

  ''' <summary>
  ''' The table is aliased P, which MontaFiltros and the ORDER BY in CarregaArray rely on. The text
  ''' ends after FROM so callers can append a WHERE clause.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim Sql As New StringBuilder
    Sql.Append("SELECT	COD_GC ")
    Sql.Append("	,DATA ")
    Sql.Append("	,PESQUISAS ")
    Sql.Append("	,PESQUISAS_DW ")
    ' TSTAMP is read as INT so the object can keep it. Salva matches it against the row's
    ' stamp cast to INT, so a row changed since loading updates nothing.
    Sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    Sql.Append("FROM	GEOCODER_CONTADOR P ")
    Return Sql.ToString
  End Function
  ''' <summary>
  ''' Columns are read by name, so the aliases in SqlSelect must keep these names. A DBNull column
  ''' becomes Nothing in the matching field.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOGeocoderContador)
    If Not (oDR("COD_GC") Is DBNull.Value) Then
      obj._CodGC = oDR("COD_GC")
    Else
      obj._CodGC = Nothing
    End If
    If Not (oDR("DATA") Is DBNull.Value) Then
      obj._Data = oDR("DATA")
    Else
      obj._Data = Nothing
    End If
    If Not (oDR("PESQUISAS") Is DBNull.Value) Then
      obj._Pesquisas = oDR("PESQUISAS")
    Else
      obj._Pesquisas = Nothing
    End If
    If Not (oDR("PESQUISAS_DW") Is DBNull.Value) Then
      obj._PesquisasDW = oDR("PESQUISAS_DW")
    Else
      obj._PesquisasDW = Nothing
    End If
    If Not (oDR("TSTAMP") Is DBNull.Value) Then
      obj._Tstamp = oDR("TSTAMP")
    Else
      obj._Tstamp = Nothing
    End If
  End Sub


  ''' <summary>
  ''' A Nothing _CodGC means a new row, which is inserted; otherwise the row is updated only if its
  ''' stamp still matches _Tstamp. On success the object gets its key (for inserts) and the fresh
  ''' stamp. When no row is affected, a "data changed" error is thrown and, with its own
  ''' transaction, the write is rolled back.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOGeocoderContador, Optional ByVal Trans As Object = Nothing)
    Dim bNovo As Boolean
    Dim oCnn As SqlClient.SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oExc As ApplicationException = Nothing

    Dim bTransExterna As Boolean

    If (Trans Is Nothing) Then
      bTransExterna = False
      Try
        oCnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End Try
    Else
      bTransExterna = True
      oCnn = Trans.Connection
    End If

    Try
      If Not bTransExterna Then
        ' Its own transaction keeps the write and the follow-up reads of key and stamp together,
        ' so a failure in any of them commits nothing.
        Trans = oCnn.BeginTransaction
      End If

      Using oCmd As New SqlClient.SqlCommand
        oCmd.Connection = oCnn
        oCmd.Transaction = Trans
        sb = New StringBuilder
        With oCmd
          If obj._CodGC Is Nothing Then
            bNovo = True
            sb.Append("INSERT INTO GEOCODER_CONTADOR( ")
            sb.Append("	DATA ")
            sb.Append("	,PESQUISAS ")
            sb.Append("	,PESQUISAS_DW ")
            sb.Append(") VALUES ( ")
            sb.Append("	@DATA ")
            sb.Append("	,@PESQUISAS ")
            sb.Append("	,@PESQUISAS_DW ")
            sb.Append(") ")
          Else
            sb.Append("UPDATE GEOCODER_CONTADOR SET ")
            sb.Append("	DATA = @DATA ")
            sb.Append("	,PESQUISAS = @PESQUISAS ")
            sb.Append("	,PESQUISAS_DW = @PESQUISAS_DW ")
            sb.Append("WHERE	COD_GC = @COD_GC ")
            ' .Value throws if the key is missing, but this branch is only reached when _CodGC is
            ' set.
            .Parameters.AddWithValue("@COD_GC", obj._CodGC.Value)
            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
          End If
          ' Null fields are sent as typed DBNull parameters, since AddWithValue cannot infer a SQL
          ' type from Nothing.
          If obj._Data.HasValue Then
            .Parameters.AddWithValue("@DATA", obj._Data.Value)
          Else
            .Parameters.Add("@DATA", System.Data.SqlDbType.Date)
            .Parameters("@DATA").Value = DBNull.Value
          End If

          If obj._Pesquisas.HasValue Then
            .Parameters.AddWithValue("@PESQUISAS", obj._Pesquisas.Value)
          Else
            .Parameters.Add("@PESQUISAS", System.Data.SqlDbType.Int)
            .Parameters("@PESQUISAS").Value = DBNull.Value
          End If
          If obj._PesquisasDW.HasValue Then
            .Parameters.AddWithValue("@PESQUISAS_DW", obj._PesquisasDW.Value)
          Else
            .Parameters.Add("@PESQUISAS_DW", System.Data.SqlDbType.Int)
            .Parameters("@PESQUISAS_DW").Value = DBNull.Value
          End If
          .CommandText = sb.ToString
          ' Zero rows means the update found no row with this key and stamp, because the row was
          ' changed or deleted since it was loaded. GoTo Final skips the commit, though the
          ' Finally block still runs. With an outside transaction nothing is rolled back here, so
          ' the caller decides.
          If .ExecuteNonQuery = 0 Then
            oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabGEOCODER_CONTADORSingular")))
            If Not bTransExterna Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            GoTo Final
          End If
        End With
        If bNovo Then
          oCmd.Parameters.Clear()
          ' @@IDENTITY gives the last identity value created on this connection. It runs right
          ' after the INSERT, in the same transaction, and becomes the new COD_GC.
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodGC = CInt(oCmd.ExecuteScalar)
        End If
        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        oCmd.Parameters.Clear()
        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GEOCODER_CONTADOR WHERE COD_GC = @COD_GC"
        oCmd.Parameters.AddWithValue("@COD_GC", obj._CodGC.Value)
        obj._Tstamp = CInt(oCmd.ExecuteScalar())
      End Using
      If Not bTransExterna Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As SqlClient.SqlException
      ' Duplicate-key errors get the "already registered" message; all other SQL errors get the
      ' generic save message.
      If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        oExc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabGEOCODER_CONTADORSingular"), String.Empty), ex)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End If
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        ' Connection becomes Nothing once the server has already ended the transaction, so
        ' Rollback is only called while it is still live.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oExc
    Catch ex As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oExc
    Finally
      ' A failed insert clears the key and stamp set during the attempt, so the object still
      ' counts as new and a retry inserts again.
      If bNovo AndAlso oExc IsNot Nothing Then obj._CodGC = Nothing : obj._Tstamp = Nothing
      If Not (bTransExterna) Then
        DBControl.ReleaseDBConnection(oCnn)
      End If
    End Try
Final:
    If Not oExc Is Nothing Then
      Throw oExc
    End If
  End Sub

  ''' <summary>
  ''' Deletes by key only, with no stamp check, and deleting a row that no longer exists is not an
  ''' error. The object's fields are left as they were. A missing _CodGC makes .Value throw, and
  ''' this is reported as a removal error.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOGeocoderContador, Optional ByVal Trans As Object = Nothing)
    Dim oCnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim bTransExterna As Boolean

    If Trans Is Nothing Then
      bTransExterna = False
      Try
        oCnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End Try
    Else
      bTransExterna = True
      oCnn = Trans.Connection
    End If

    Try
      If Not bTransExterna Then
        Trans = oCnn.BeginTransaction
      End If
      Using oCmd As New SqlClient.SqlCommand
        oCmd.Connection = oCnn
        oCmd.Transaction = Trans
        With oCmd
          sb = New StringBuilder
          sb.Append("DELETE FROM GEOCODER_CONTADOR ")
          sb.Append("WHERE	COD_GC = @COD_GC ")
          .Parameters.AddWithValue("@COD_GC", obj._CodGC.Value)
          .CommandText = sb.ToString
          .ExecuteNonQuery()
        End With
      End Using
      If Not bTransExterna Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As SqlException
      ' A dependency error gets its own message, so callers can tell it apart from other delete
      ' failures.
      If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      End If
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabGEOCODER_CONTADORSingular")), ex)
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try
    If Not bTransExterna Then
      DBControl.ReleaseDBConnection(oCnn)
    End If
    If Not oExc Is Nothing Then
      Throw oExc
    End If
  End Sub
  ''' <summary>
  ''' Returns every row that passes the filter, newest date first; a Nothing filter returns all
  ''' rows. No match gives an empty array, not Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroGeocoderContador, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGeocoderContador()
    Dim oCnn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim Retorno As New ArrayList
    Dim obj As BOGeocoderContador

    If (Trans Is Nothing) Then
      Try
        oCnn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException("GeocoderContador: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      oCnn = Trans.Connection
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand
        sb = New StringBuilder
        sb.Append(SqlSelect)
        ' Replace changes every "SELECT" in the text, and SqlSelect has exactly one, at the start.
        ' For nMaxReg = 50 the text becomes "SELECT TOP 50 COD_GC ...". Combined with the
        ' descending order, this keeps the 50 latest dates. Zero or less means no limit.
        If nMaxReg > 0 Then
          sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        ' MontaFiltros runs after TOP is inserted and before ORDER BY is appended, because the
        ' WHERE clause must sit between FROM and ORDER BY.
        MontaFiltros(Filtro, sb, oCmd, bWhere)

        sb.Append(" order by P.data desc")

        oCmd.CommandText = sb.ToString
        oCmd.Connection = oCnn
        If Not (Trans Is Nothing) Then
          oCmd.Transaction = Trans
        End If
        oDR = oCmd.ExecuteReader()


        Do While oDR.Read
          ' A new object is made for each row, so no two array entries share state.
          obj = New BOGeocoderContador
          CarregaDR(oDR, obj)
          Retorno.Add(obj)
        Loop
        oDR.Close()
        ' Clearing oDR after closing it means the Catch block receives Nothing if a later step
        ' fails.
        oDR = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oExc = New ApplicationException("Erro durante a carga do array de GeocoderContador. ", ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCnn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If
    ' The ArrayList is turned into a typed array, so callers get BOGeocoderContador() rather than
    ' objects.
    Return DirectCast(Retorno.ToArray(GetType(BOGeocoderContador)), BOGeocoderContador())
  End Function

End Class
