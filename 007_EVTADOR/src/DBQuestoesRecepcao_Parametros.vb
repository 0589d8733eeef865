' Writes QUESTOES_RECEPCAO rows. Salva inserts or updates one object and Remove deletes one, each
' first in the main table and then in a history table named from UserDW, inside one transaction;
' Salva skips the history step when the database name contains DW. When Trans is Nothing, each
' method opens a connection, begins and commits its own transaction, and rolls it back on failure;
' when Trans is given, commit, rollback and the connection are left to the caller.
' ParametrosSqlCommand binds the object's fields for both the main and history statements, and
' failures surface as ApplicationException with a localized message.
Imports TeldeRex

Partial Public Class DBQuestoesRecepcao


#Region " Salva "

  ''' <summary>
  ''' Saves obj and, on success, leaves it holding its stored code and, unless SaveAs is set, its
  ''' current TSTAMP. An update only succeeds while obj's TSTAMP still matches the row; zero
  ''' affected rows is reported as a "data changed" error.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOQuestoesRecepcao, Optional Trans As Object = Nothing)
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSAVE As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim bInsert As Boolean
    Dim bUseExternalTransaction As Boolean

    If Trans Is Nothing Then
      bUseExternalTransaction = False
      Try
        oConn = GetDBConnection(obj.CurrentDB)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      bUseExternalTransaction = True
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      ' An own transaction makes the main and history writes commit or roll back together.
      If Not bUseExternalTransaction Then Trans = oConn.BeginTransaction
      Using oCmd As New SqlClient.SqlCommand
        oCmd.Connection = oConn
        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        If UtilizarLinkServer AndAlso Not oConn.Database.ToUpper.Contains("DW") Then
          ' XACT_ABORT ON makes a run-time error roll back the whole transaction, which SQL Server
          ' requires for most data changes against a linked server inside a transaction.
          oCmd.CommandText = "SET XACT_ABORT ON"
          oCmd.ExecuteNonQuery()
        End If

        sqlSAVE = New Text.StringBuilder
        With oCmd


        ' And binds tighter than Or, so this reads (no code) Or (SaveAs And has code). No code
        ' gives an insert; code 5 with SaveAs False gives an update; code 5 with SaveAs True gives
        ' an insert carrying code 5.
        If Not (obj._CodQuestaoRecepcao.HasValue) Or obj.SaveAs And obj._CodQuestaoRecepcao.HasValue Then
          bInsert = True
          sqlSAVE.Append("INSERT INTO QUESTOES_RECEPCAO( ")
          sqlSAVE.Append(vbTab & "NOME ")
          sqlSAVE.Append(vbTab & ",ORDEM ")
          sqlSAVE.Append(vbTab & ",ATIVO ")
          sqlSAVE.Append(vbTab & ",MOTIVOS_CH_EXIBIR ")
          sqlSAVE.Append(") VALUES ( ")
          sqlSAVE.Append(vbTab & "@NOME ")
          sqlSAVE.Append(vbTab & ",@ORDEM ")
          sqlSAVE.Append(vbTab & ",@ATIVO ")
          sqlSAVE.Append(vbTab & ",@MOTIVOS_CH_EXIBIR ")
          sqlSAVE.Append(") ")

          ' SaveAs with a code keeps obj's own code. No identity is read back, and the history copy
          ' takes the UPDATE branch. With no code SaveAs stays a plain insert.
          If obj.SaveAs AndAlso obj._CodQuestaoRecepcao.HasValue Then
            bInsert = False
            ' Adds the code column and its parameter to the column and value lists; each pattern
            ' occurs once in the INSERT text.
            sqlSAVE.Replace(vbTab & "NOME ", vbTab & "NOME , COD_QUESTAO_RECEPCAO ")
            sqlSAVE.Replace("@NOME", "@NOME , @COD_QUESTAO_RECEPCAO ")
          End If

        Else
          sqlSAVE.Append("UPDATE QUESTOES_RECEPCAO SET ")
          sqlSAVE.Append(vbTab & "NOME = @NOME ")
          sqlSAVE.Append(vbTab & ",ORDEM = @ORDEM ")
          sqlSAVE.Append(vbTab & ",ATIVO = @ATIVO ")
          sqlSAVE.Append(vbTab & ",MOTIVOS_CH_EXIBIR = @MOTIVOS_CH_EXIBIR ")
          sqlSAVE.Append("WHERE" & vbTab & "COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
          ' Matches only when the row's stamp equals obj._Tstamp, so a row changed since it was
          ' read is not updated and the call reports a conflict.
          sqlSAVE.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")

          .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
        End If
        End With

        ' Bound after the statement is chosen. @COD_QUESTAO_RECEPCAO is added only when obj has a
        ' code, and both the UPDATE and the SaveAs INSERT reference it.
        ParametrosSqlCommand(oCmd, obj)

        oCmd.CommandText = sqlSAVE.ToString
        ' Zero affected rows means the stamp or code no longer matched. An own transaction is
        ' rolled back here, and a caller's is left to the caller. Exit Try passes through Finally,
        ' and the stored error is thrown at the end.
        If oCmd.ExecuteNonQuery() = 0 Then
          appException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_RECEPCAOSingular")))
          If Not bUseExternalTransaction Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          Exit Try
        End If

        'Replica a gravação no banco histórico
        If Not oConn.Database.ToUpper.Contains("DW") Then
          Dim sTabela As String
          If (UtilizarLinkServer) Then
            ' With the linked server, the history table is reached through SAPH_Historico, with
            ' UserDW as the database name.
            sTabela = String.Format("SAPH_Historico.{0}.dbo.QUESTOES_RECEPCAO", UserDW)
          Else
            sTabela = String.Format("{0}.dbo.QUESTOES_RECEPCAO", UserDW)
          End If

          With oCmd
          sqlSAVE = New Text.StringBuilder

          If bInsert Then
            ' Parameters are dropped here and rebound below, so @TSTAMP is gone and the fresh
            ' values include the new code.
            .Parameters.Clear()
            ' @@IDENTITY returns the last identity value created in this session, here by the
            ' INSERT just run on the same connection and transaction; it becomes obj's code.
            .CommandText = "SELECT @@IDENTITY"
            obj._CodQuestaoRecepcao = CInt(.ExecuteScalar())

            ' The history row gets the main row's code explicitly, so both tables share the key.
            sqlSAVE.Append(String.Format("INSERT INTO {0}(COD_QUESTAO_RECEPCAO, NOME, ORDEM, MOTIVOS_CH_EXIBIR, ATIVO ", sTabela))
            sqlSAVE.Append(") VALUES ( ")
            sqlSAVE.Append(vbTab & "@COD_QUESTAO_RECEPCAO ")
            sqlSAVE.Append(vbTab & ",@NOME ")
            sqlSAVE.Append(vbTab & ",@ORDEM ")
            sqlSAVE.Append(vbTab & ",@MOTIVOS_CH_EXIBIR ")
            sqlSAVE.Append(vbTab & ",@ATIVO ")
            sqlSAVE.Append(") ")
          Else
            .Parameters.Clear()
            sqlSAVE.Append(String.Format("UPDATE {0} SET ", sTabela))
            sqlSAVE.Append(vbTab & "NOME = @NOME ")
            sqlSAVE.Append(vbTab & ",ORDEM = @ORDEM ")

            sqlSAVE.Append(vbTab & ",MOTIVOS_CH_EXIBIR = @MOTIVOS_CH_EXIBIR ")
            sqlSAVE.Append(vbTab & ",ATIVO = @ATIVO ")
            sqlSAVE.Append("WHERE" & vbTab & "COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
          End If

          End With

          ParametrosSqlCommand(oCmd, obj)

          oCmd.CommandText = sqlSAVE.ToString
          ' A history UPDATE that matches no row is treated like a conflict: an own transaction is
          ' rolled back and the error is thrown after Finally.
          If oCmd.ExecuteNonQuery() = 0 Then
            appException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_RECEPCAOSingular")))
            If Not bUseExternalTransaction Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            Exit Try
          End If
          ' The stored TSTAMP is read back, so a later Salva on this instance sends the current
          ' value. A SaveAs copy keeps its source's stamp.
          If Not obj.SaveAs Then
            oCmd.Parameters.Clear()
            oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_RECEPCAO WHERE COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO"
            oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao.Value)
            obj._Tstamp = CInt(oCmd.ExecuteScalar())
          End If
        End If
      End Using
      If Not bUseExternalTransaction Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch SqlExcpt As SqlClient.SqlException
      ' Both duplicate-key error numbers map to the message saying NOME cannot repeat.
      If SqlExcpt.Number = SQL_CHAVE_DUPLICADA Or SqlExcpt.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        appException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOES_RECEPCAOSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesRecepcaoColNOME"))), SqlExcpt)
      Else
        appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), SqlExcpt)
      End If
      If Not bUseExternalTransaction AndAlso Trans IsNot Nothing Then
        ' A SqlTransaction the server has already ended, as XACT_ABORT can do, has no Connection,
        ' and Rollback would then throw.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw appException
    Catch Excpt As Exception
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      If Not bUseExternalTransaction AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw appException
    Finally
      ' Runs on every failure path, conflicts included, so a failed insert drops any code
      ' @@IDENTITY assigned and a retry inserts again. The SaveAs insert keeps bInsert False, so
      ' its code survives.
      If bInsert AndAlso appException IsNot Nothing Then obj._CodQuestaoRecepcao = Nothing
      If Not bUseExternalTransaction Then ReleaseDBConnection(oConn)
    End Try

    If Not (appException Is Nothing) Then
      Throw appException
    End If
  End Sub

#End Region

#Region " Remove "

  ''' <summary>
  ''' Deletes obj's row from the main table and then from the history table in one transaction. obj
  ''' must have a code; without one, .Value throws, and that is reported as a removal error. Errors
  ''' are stored in the catch blocks and thrown after Finally has released an owned connection.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOQuestoesRecepcao, Optional Trans As Object = Nothing)
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlREMOVER As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim bUseExternalTransaction As Boolean

    If Trans Is Nothing Then
      bUseExternalTransaction = False
      Try
        oConn = GetDBConnection(obj.CurrentDB)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      bUseExternalTransaction = True
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      If Not bUseExternalTransaction Then Trans = oConn.BeginTransaction
      Using oCmd As New SqlClient.SqlCommand
        oCmd.Connection = oConn
        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        ' Here XACT_ABORT is set whenever the linked server is used, with no DW check.
        If UtilizarLinkServer Then
          oCmd.CommandText = "SET XACT_ABORT ON"
          oCmd.ExecuteNonQuery()
        End If

        '--  Remoção de QUESTOES_RECEPCAO
        sqlREMOVER = New Text.StringBuilder
        sqlREMOVER.Append("DELETE FROM QUESTOES_RECEPCAO ")
        sqlREMOVER.Append("WHERE" & vbTab & "COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
        oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao.Value)
        oCmd.CommandText = sqlREMOVER.ToString
        ' The affected row count is not checked, so a code with no matching row is not an error.
        oCmd.ExecuteNonQuery()

        sqlREMOVER = New Text.StringBuilder
        If UtilizarLinkServer Then
          ' The code is an Integer formatted into the text. This history delete runs for every
          ' database, without Salva's DW check.
          sqlREMOVER.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO_RECEPCAO = {0} ", obj._CodQuestaoRecepcao.Value, String.Format("SAPH_Historico.{0}.dbo.QUESTOES_RECEPCAO", UserDW)))
        Else
          sqlREMOVER.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO_RECEPCAO = {0} ", obj._CodQuestaoRecepcao.Value, String.Format("{0}.dbo.QUESTOES_RECEPCAO", UserDW)))
        End If
        oCmd.CommandText = sqlREMOVER.ToString
        oCmd.ExecuteNonQuery()

      End Using
      If Not bUseExternalTransaction Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch SqlExcpt As SqlClient.SqlException
      ' Dependency errors get their own message; other SQL errors get a generic removal message.
      If SqlExcpt.Number = SQL_POSSUI_DEPENDENCIAS Then
        appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), SqlExcpt)
      Else
        appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), SqlExcpt)
      End If
      If Not bUseExternalTransaction AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch Excpt As Exception
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      If Not bUseExternalTransaction AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Finally
      If Not bUseExternalTransaction Then ReleaseDBConnection(oConn)
    End Try

    If Not (appException Is Nothing) Then
      Throw appException
    End If
  End Sub

#End Region

#Region " ParametrosSqlCommand "

  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOQuestoesRecepcao)
    With oCmd

      If (obj._CodQuestaoRecepcao.HasValue) Then .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao.Value)

      If (obj._Nome <> String.Empty) Then
        .Parameters.AddWithValue("@NOME", obj._Nome)
      Else
        .Parameters.Add("@NOME", SqlDbType.VarChar)
        .Parameters("@NOME").Value = DBNull.Value
      End If

      If (obj._Ordem.HasValue) Then
        .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
      Else
        .Parameters.Add("@ORDEM", SqlDbType.Int)
        .Parameters("@ORDEM").Value = DBNull.Value
      End If

      If obj._MotivosChExibir <> String.Empty Then
        .Parameters.AddWithValue("@MOTIVOS_CH_EXIBIR", obj._MotivosChExibir)
      Else
        .Parameters.Add("@MOTIVOS_CH_EXIBIR", SqlDbType.VarChar)
        .Parameters("@MOTIVOS_CH_EXIBIR").Value = DBNull.Value
      End If

      If (obj._Ativo.HasValue) Then
        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
      Else
        .Parameters.Add("@ATIVO", SqlDbType.Bit)
        .Parameters("@ATIVO").Value = DBNull.Value
      End If
    End With
  End Sub

#End Region

End Class
