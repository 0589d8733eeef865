' Loads, saves and removes rows of the DISPOSITIVOS_SEM_EQUIPE table as BODispositivosSemEquipe
' objects through SqlClient. All reads share SqlSelect for the column list and CarregaDR to copy a
' reader row onto an object, and CarregaArray adds MontaFiltros to build a parameterised WHERE
' clause. Every public method takes an optional Trans: when it is Nothing the method opens its own
' connection and releases it at the end, otherwise it borrows Trans.Connection and leaves
' connection and transaction to the caller. Salva and Remove begin and commit their own
' transaction when none is passed. Failures after the connection is obtained are wrapped in
' ApplicationException and raised only after an owned connection has been released.
Imports System.Text
Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex

Public Class DBDispositivosSemEquipe

#Region " Carrega "
  ''' <summary>
  ''' Fills obj from the row whose key equals CodDispositivosSemEquipe and returns True, or returns
  ''' False with obj untouched when no row matches. Without Trans, obj must not be Nothing because
  ''' its CurrentDB chooses the database.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BODispositivosSemEquipe, _
                                 ByVal CodDispositivosSemEquipe As Integer, _
                                 Optional ByVal Trans As Object = Nothing) As Boolean
    Dim oCn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False
    Dim ex As ApplicationException = Nothing

    If Trans Is Nothing Then
      Try
        oCn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch oExRunTime As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oExRunTime)
      End Try
    Else
      ' Trans is late-bound as Object, so it must expose Connection and be accepted by
      ' SqlCommand.Transaction, which in practice means a SqlTransaction.
      oCn = CType(Trans.Connection, SqlConnection)
    End If

    Try
      sb = New StringBuilder
      sb.Append(SqlSelect)
      sb.Append("WHERE  COD_DISPOSITIVOS_SEM_EQUIPE = @CodDispositivosSemEquipe ")
      Using oCmd As New SqlCommand(sb.ToString, oCn)
        oCmd.Parameters.AddWithValue("@CodDispositivosSemEquipe", CodDispositivosSemEquipe)
        ' SqlClient refuses to run a command on a connection with a pending transaction unless the
        ' command is enlisted in it, so the caller's transaction must be attached here.
        If Trans Is Nothing = False Then
          oCmd.Transaction = Trans
        End If
        oDR = oCmd.ExecuteReader
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        ' The reader is closed before the connection is released or reused by the caller.
        oDR.Close()
      End Using
    Catch oEx As Exception
      ' A failure after ExecuteReader can leave the reader open, so it is closed here, and the
      ' wrapped exception is held in ex so the owned connection is still released before it is
      ' thrown.
      DBControl.FechaDataReader(oDR)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oEx)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCn)
    End If

    If Not ex Is Nothing Then
      Throw ex
    End If

    Return bRet
  End Function

  ''' <summary>
  ''' Same flow as Carrega but looks the row up by IMEI; if several rows share an IMEI, only the
  ''' first the server returns is loaded. No return type is declared, so the Boolean comes back
  ''' boxed as Object.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BODispositivosSemEquipe, _
                                    ByVal IMEI As String, _
                                    Optional ByVal Trans As Object = Nothing)
    Dim oCn As SqlConnection = Nothing
    Dim oCmd As SqlCommand
    Dim sb As StringBuilder
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False
    Dim ex As ApplicationException = Nothing

    If Trans Is Nothing Then
      Try
        oCn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch oExRunTime As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDIREITOSSingular")), oExRunTime)
      End Try
    Else
      oCn = CType(Trans.Connection, SqlConnection)
    End If

    Try
      oCmd = New SqlCommand
      Try
        sb = New StringBuilder
        sb.Append(SqlSelect)
        sb.Append("WHERE  IMEI = @IMEI ")
        oCmd.Parameters.AddWithValue("@IMEI", IMEI)
        oCmd.CommandText = sb.ToString
        oCmd.Connection = oCn
        If Trans Is Nothing = False Then
          oCmd.Transaction = Trans
        End If
        oDR = oCmd.ExecuteReader
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        ' Clearing oDR after a normal close means the Catch only ever closes a reader that was
        ' left open.
        oDR = Nothing
      Finally
        If Not oCmd Is Nothing Then
          oCmd.Dispose()
        End If
      End Try
    Catch oEx As Exception
      DBControl.FechaDataReader(oDR)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDIREITOSSingular")), oEx)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCn)
    End If

    If Not ex Is Nothing Then
      Throw ex
    End If

    Return bRet
  End Function

  ''' <summary>
  ''' Returns the rows matching Filtro, capped at nMaxReg when it is above zero; a Nothing filter or
  ''' one with no fields set returns the whole table, and no match gives an empty array. The
  ''' database is always eDatabases.Producao, not any object's CurrentDB.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroDispositivosSemEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BODispositivosSemEquipe()
    Dim oCn As SqlConnection = Nothing
    Dim oCmd As SqlCommand
    Dim sb As StringBuilder
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim ex As ApplicationException = Nothing
    Dim oArrayList As New ArrayList
    Dim obj As BODispositivosSemEquipe

    If Trans Is Nothing Then
      Try
        oCn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch oExRunTime As Exception
        Throw New ApplicationException("Processo: Erro durante a conexão com o banco de dados. ", oExRunTime)
      End Try
    Else
      oCn = CType(Trans.Connection, SqlConnection)
    End If

    Try
      oCmd = New SqlCommand
      Try
        sb = New StringBuilder
        sb.Append(SqlSelect)
        If nMaxReg > 0 Then
          ' With nMaxReg = 20 the text begins "SELECT TOP 20" followed by the column list; Replace
          ' changes every "SELECT", and SqlSelect contains exactly one.
          sb.Replace("SELECT", "SELECT TOP " & nMaxReg.ToString)
        End If
        ' bWhere is still False here, so the first active filter writes WHERE and the later ones
        ' write AND.
        MontaFiltros(Filtro, sb, oCmd, bWhere)

        oCmd.CommandText = sb.ToString
        oCmd.Connection = oCn
        If Trans Is Nothing = False Then
          oCmd.Transaction = Trans
        End If
        oDR = oCmd.ExecuteReader
        Do While oDR.Read
          obj = New BODispositivosSemEquipe
          CarregaDR(oDR, obj)
          oArrayList.Add(obj)
        Loop
        oDR.Close()
        oDR = Nothing
      Finally
        If Not oCmd Is Nothing Then
          oCmd.Dispose()
        End If
      End Try
    Catch oEx As Exception
      DBControl.FechaDataReader(oDR)
      ' When the failure message contains the table name no exception is raised, and the rows read
      ' before the failure, possibly none, are returned.
      If oEx.Message.IndexOf("DISPOSITIVOS_SEM_EQUIPE") < 0 Then
        ex = New ApplicationException("Erro durante a carga do array de DispositivosSemEquipe. ", oEx)
      End If
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oCn)
    End If

    If Not ex Is Nothing Then
      Throw ex
    End If

    Return CType(oArrayList.ToArray(GetType(BODispositivosSemEquipe)), BODispositivosSemEquipe())
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroDispositivosSemEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Not Filtro Is Nothing Then
      If Not String.IsNullOrEmpty(Filtro.IMEI) Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.IMEI = @IMEI ")
        oCmd.Parameters.AddWithValue("@IMEI", Filtro.IMEI)
      End If
      If Not String.IsNullOrEmpty(Filtro.Descricao) Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DESCRICAO = @Descricao ")
        oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
      End If
      If Filtro.DataHora.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DATAHORA = @DataHora ")
        oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
      End If
      If Filtro.DataHoraI.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DATAHORA >= @DataHoraI ")
        oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
      End If
      If Filtro.DataHoraF.HasValue Then
        If bWhere = False Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DATAHORA <= @DataHoraF ")
        oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
      End If
    End If
  End Sub

  ''' <summary>
  ''' The alias P is what MontaFiltros's conditions refer to. The trailing space after it lets a
  ''' WHERE or filter be appended directly.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder
    sb.Append("SELECT ")
    sb.Append(vbTab & " COD_DISPOSITIVOS_SEM_EQUIPE ")
    sb.Append(vbTab & ",IMEI ")
    sb.Append(vbTab & ",DESCRICAO ")
    sb.Append(vbTab & ",DATAHORA ")
    sb.Append(vbTab & ",TSTAMP ")
    sb.Append(" FROM DISPOSITIVOS_SEM_EQUIPE P ")
    Return (sb.ToString)
  End Function
  ''' <summary>
  ''' Copies columns by name and turns DBNull into Nothing on the object; TSTAMP is selected but not
  ''' copied. The Int32 cast needs the key column to hold an integer.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BODispositivosSemEquipe)
    If oDR("COD_DISPOSITIVOS_SEM_EQUIPE") Is DBNull.Value = False Then
      obj._CodDispositivosSemEquipe = CType(oDR("COD_DISPOSITIVOS_SEM_EQUIPE"), Int32)
    Else
      obj._CodDispositivosSemEquipe = Nothing
    End If
    If oDR("IMEI") Is DBNull.Value = False Then
      obj._IMEI = CStr(oDR("IMEI"))
    Else
      obj._IMEI = Nothing
    End If
    If oDR("DESCRICAO") Is DBNull.Value = False Then
      obj._Descricao = CStr(oDR("DESCRICAO"))
    Else
      obj._Descricao = Nothing
    End If
    If oDR("DATAHORA") Is DBNull.Value = False Then
      obj._DataHora = CType(oDR("DATAHORA"), DateTime)
    Else
      obj._DataHora = Nothing
    End If
  End Sub
#End Region
#Region " Salva "

  ''' <summary>
  ''' Inserts when obj has no key and otherwise updates the row with that key; after an insert, the
  ''' generated identity is written back into obj._CodDispositivosSemEquipe. Empty IMEI or Descricao
  ''' strings are stored as NULL.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BODispositivosSemEquipe, Optional ByVal Trans As Object = Nothing)
    Dim bTemTrans As Boolean
    Dim bInsert As Boolean
    Dim oCn As SqlConnection = Nothing
    Dim sb As StringBuilder
    Dim ex As ApplicationException = Nothing

    If Trans Is Nothing Then
      bTemTrans = False
      Try
        oCn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch oExRunTime As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oExRunTime)
      End Try
    Else
      bTemTrans = True
      oCn = CType(Trans.Connection, SqlConnection)
    End If

    Try
      ' An owned transaction makes the write and the identity read commit or roll back together.
      If Not bTemTrans Then Trans = oCn.BeginTransaction

      Using oCmd As New SqlCommand
        oCmd.Connection = oCn
        oCmd.Transaction = Trans

        sb = New StringBuilder
        With oCmd
          If obj._CodDispositivosSemEquipe.HasValue = False Then
            bInsert = True
            sb.Append("INSERT INTO DISPOSITIVOS_SEM_EQUIPE( ")
            sb.Append(vbTab & "DATAHORA, ")
            sb.Append(vbTab & "IMEI, ")
            sb.Append(vbTab & "DESCRICAO ")
            sb.Append(") VALUES ( ")
            sb.Append(vbTab & "@DataHora, ")
            sb.Append(vbTab & "@IMEI, ")
            sb.Append(vbTab & "@Descricao ")
            sb.Append(") ")
          Else
            sb.Append("UPDATE DISPOSITIVOS_SEM_EQUIPE SET ")
            sb.Append(vbTab & "DATAHORA = @DataHora, ")
            sb.Append(vbTab & "IMEI = @IMEI, ")
            sb.Append(vbTab & "DESCRICAO = @Descricao ")
            sb.Append(" WHERE COD_DISPOSITIVOS_SEM_EQUIPE = @CodDispositivosSemEquipe ")
            .Parameters.AddWithValue("@CodDispositivosSemEquipe", obj._CodDispositivosSemEquipe.Value)
          End If
          If String.IsNullOrEmpty(obj._IMEI) = False Then
            .Parameters.AddWithValue("@IMEI", obj._IMEI)
          Else
            ' A NULL value passed through AddWithValue carries no useful type, so the parameter is
            ' created with an explicit type before DBNull is assigned.
            .Parameters.Add("@IMEI", SqlDbType.Text)
            .Parameters("@IMEI").Value = DBNull.Value
          End If
          If String.IsNullOrEmpty(obj._Descricao) = False Then
            .Parameters.AddWithValue("@Descricao", obj._Descricao)
          Else
            .Parameters.Add("@Descricao", SqlDbType.Text)
            .Parameters("@Descricao").Value = DBNull.Value
          End If
          If obj._DataHora.HasValue Then
            .Parameters.AddWithValue("@DataHora", obj._DataHora)
          Else
            .Parameters.Add("@DataHora", SqlDbType.DateTime)
            .Parameters("@DataHora").Value = DBNull.Value
          End If
          .CommandText = sb.ToString
          ' Zero rows affected means the UPDATE found no row with that key. ex is kept, an owned
          ' transaction is rolled back, and Exit Try skips the identity read and the commit; the
          ' Finally releases the connection and the check at the end throws ex. With a caller's
          ' transaction, rolling back is left to the caller.
          If .ExecuteNonQuery = 0 Then
            ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")))
            If Not bTemTrans Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            Exit Try
          End If
        End With

        If bInsert Then
          oCmd.Parameters.Clear()
          ' Reusing the same connection and transaction keeps this in the session of the INSERT.
          ' @@IDENTITY returns the last identity value generated in that session, which is this
          ' insert's unless the insert itself caused another identity insert.
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodDispositivosSemEquipe = CType(oCmd.ExecuteScalar, Int32)
        End If
      End Using
      If Not bTemTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch oSqlEx As SqlException
      ' Both duplicate-key error numbers map to the already-registered message; any other
      ' SqlException gets the generic save message.
      If oSqlEx.Number = SQL_CHAVE_DUPLICADA Or oSqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular"), String.Empty), oSqlEx)
      Else
        ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oSqlEx)
      End If
      If Not bTemTrans AndAlso Trans IsNot Nothing Then
        ' A transaction that has already been completed or ended by the server has Connection set
        ' to Nothing, and calling Rollback on it would throw again.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw ex
    Catch oEx As Exception
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oEx)
      If Not bTemTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw ex
    Finally
      If Not bTemTrans Then
        DBControl.ReleaseDBConnection(oCn)
      End If
    End Try
    If Not ex Is Nothing Then
      Throw ex
    End If
  End Sub
#End Region
#Region " Remove "

    ''' <summary>
    ''' Deletes the row with obj's key. A missing key makes .Value throw inside the Try, which is
    ''' reported as a removal error. The affected-row count is not read, so a key that matches no
    ''' row completes without error. Unlike Salva, errors are held in ex and thrown only after the
    ''' owned connection is released at the end.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BODispositivosSemEquipe, Optional ByVal Trans As Object = Nothing)
    Dim bTemTrans As Boolean
    Dim oCn As SqlConnection = Nothing
    Dim ex As ApplicationException = Nothing

    If Trans Is Nothing Then
      bTemTrans = False
      Try
        oCn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch oExRunTime As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPROCESSOSSingular")), oExRunTime)
      End Try
    Else
      bTemTrans = True
      oCn = CType(Trans.Connection, SqlConnection)
    End If

    Try
      ' Even this single DELETE runs in an owned transaction, so the same commit and rollback path
      ' serves both owned and caller transactions.
      If Not bTemTrans Then Trans = oCn.BeginTransaction

      Dim oCmd As New SqlCommand
      Try
        oCmd.Connection = oCn
        oCmd.Transaction = Trans
        With oCmd
          Dim sb As New StringBuilder
          sb.Append("DELETE FROM DISPOSITIVOS_SEM_EQUIPE ")
          sb.Append("WHERE	COD_DISPOSITIVOS_SEM_EQUIPE = @CodDispositivosSemEquipe ")
          .Parameters.AddWithValue("@CodDispositivosSemEquipe", obj._CodDispositivosSemEquipe.Value)
          .CommandText = sb.ToString
          .ExecuteNonQuery()
        End With
      Finally
        If Not oCmd Is Nothing Then
          oCmd.Dispose()
        End If
      End Try
      If Not bTemTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch oEx As SqlException
      ' The dependency error number, raised when other data still refers to this row, maps to the
      ' dependency message instead of the generic removal one.
      If oEx.Number = SQL_POSSUI_DEPENDENCIAS Then
        ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oEx)
      Else
        ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oEx)
      End If
      If Not bTemTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch oEx As Exception
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")), oEx)
      If Not bTemTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try
    If Not bTemTrans Then
      DBControl.ReleaseDBConnection(oCn)
    End If
    If Not ex Is Nothing Then
      Throw ex
    End If
  End Sub
#End Region

End Class
