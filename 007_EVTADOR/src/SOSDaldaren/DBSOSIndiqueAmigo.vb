' Maps rows of SOS_INDIQUE_UM_AMIGO to and from BOSOSIndiqueAmigo. Carrega builds its query from
' SqlSelect plus a key filter and copies the row into the object through CarregaDR. Salva inserts
' when the object has no key and updates when it has one, with values sent by
' ParametrosSqlCommand. After writing, Salva reads back the TSTAMP and any new key so the object
' matches the stored row. Salva and Remove both require the stored TSTAMP to equal the object's
' value, and both stamp the IndiqueAmigo type in SOS_ATUALIZACOES inside the same transaction.
' When Trans is Nothing, each method opens, commits and releases its own connection and
' transaction.
Imports System.Data.SqlClient
Imports System.Text

Namespace SOSDaldaren
Public Class DBSOSIndiqueAmigo
    ''' <summary>
    ''' Returns True and fills obj only when the key exists; on False, obj is left untouched. The
    ''' connection comes from obj.CurrentDB, whereas Salva and Remove always use
    ''' eDatabases.Producao.
    ''' </summary>
    Shared Function Carrega(ByRef obj As BOSOSIndiqueAmigo, ByVal CodIndiqueAmigo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim conn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bAchei As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch inner As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), inner)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try
            SQL = New StringBuilder
            SQL.Append(SqlSelect)
            SQL.Append("WHERE  COD_INDIQUE_AMIGO = @COD_INDIQUE_AMIGO ")

            Using oCmd As New SqlCommand(SQL.ToString, conn)
                oCmd.Parameters.AddWithValue("@COD_INDIQUE_AMIGO", CodIndiqueAmigo)
                ' On a connection with a pending local transaction, SqlClient refuses to run a
                ' command that is not enlisted in that transaction.
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bAchei = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed on failure because an open reader would block any further
            ' command on the same connection.
            DBControl.FechaDataReader(dr)
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return bAchei
    End Function

    ''' <summary>
    ''' The text ends with the table alias and a trailing space, so callers can append a WHERE
    ''' clause directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbReturn As New StringBuilder
        sbReturn.Append("SELECT	COD_INDIQUE_AMIGO ")
        sbReturn.Append("	,IMAGEM ")
        sbReturn.Append("	,TEXTO ")
        ' TSTAMP is the row version read as an int. Salva and Remove compare it as INT
        ' with with the stored row.
        sbReturn.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sbReturn.Append("FROM	SOS_INDIQUE_UM_AMIGO P ")
        Return sbReturn.ToString
    End Function

    ''' <summary>
    ''' Every NULL column becomes Nothing except TEXTO, which becomes String.Empty.
    ''' ParametrosSqlCommand sends empty text back as NULL, so a load-and-save round trip keeps the
    ''' column NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSIndiqueAmigo)
        If oDR("COD_INDIQUE_AMIGO") IsNot DBNull.Value Then
            obj._CodIndiqueAmigo = oDR("COD_INDIQUE_AMIGO")
        Else
            obj._CodIndiqueAmigo = Nothing
        End If

        If oDR("TEXTO") IsNot DBNull.Value Then
            obj._Texto = oDR("TEXTO")
        Else
            obj._Texto = String.Empty
        End If

        If oDR("IMAGEM") IsNot DBNull.Value Then
            obj._Imagem = oDR("IMAGEM")
        Else
            obj._Imagem = Nothing
        End If


        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    Shared Sub Salva(ByRef obj As BOSOSIndiqueAmigo, Optional ByVal Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bAchei As Boolean

        If Trans Is Nothing Then
            bAchei = False
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch inner As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), inner)
            End Try
        Else
            bAchei = True
            conn = Trans.Connection
        End If

        ' bInsere records that an insert was attempted, so Finally can clear a key assigned before
        ' a later failure and leave obj ready to be inserted again.
        Dim bInsere As Boolean = Not obj._CodIndiqueAmigo.HasValue
        Try
            If bAchei = False Then Trans = conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = conn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                SQL = New StringBuilder
                With oCmd
                    ' The update branch adds @TSTAMP before ParametrosSqlCommand runs, while the
                    ' insert branch adds no key or TSTAMP, because the object has neither yet.
                    If obj._CodIndiqueAmigo Is Nothing Then
                        SQL.Append("INSERT INTO SOS_INDIQUE_UM_AMIGO( ")
                        SQL.Append("	IMAGEM ")
                        SQL.Append("	,TEXTO ")
                        SQL.Append(") VALUES ( ")
                        SQL.Append("	@IMAGEM ")
                        SQL.Append("	,@TEXTO ")
                        SQL.Append(") ")
                    Else
                        SQL.Append("UPDATE SOS_INDIQUE_UM_AMIGO SET ")
                        SQL.Append("	IMAGEM = @IMAGEM ")
                        SQL.Append("	,TEXTO = @TEXTO ")
                        SQL.Append("WHERE	COD_INDIQUE_AMIGO = @COD_INDIQUE_AMIGO ")
                        ' This is an optimistic check. If obj._Tstamp is 1500 but the stored row
                        ' now casts to 1501, no row matches and the update changes nothing.
                        SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = SQL.ToString
                    ' Zero rows means the key is gone or the TSTAMP differed. The method rolls
                    ' back its own transaction, and Exit Try jumps to Finally, so the error is
                    ' thrown below.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")))
                        If bAchei = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' TSTAMP is re-read so the next Salva or Remove on obj compares against the
                    ' new value. For an insert, the row is located through @@IDENTITY because obj
                    ' has no key yet.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SOS_INDIQUE_UM_AMIGO WHERE COD_INDIQUE_AMIGO = " & If(obj._CodIndiqueAmigo.HasValue, "@COD_INDIQUE_AMIGO", "@@IDENTITY")
                    obj._Tstamp = CInt(.ExecuteScalar)

                    SQL = New StringBuilder
                    If obj._CodIndiqueAmigo Is Nothing Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        ' The new key is assigned only after the insert and TSTAMP read succeed.
                        ' If MarcaAtualizacao or the commit later fails, Finally resets it to
                        ' Nothing.
                        obj._CodIndiqueAmigo = CInt(oCmd.ExecuteScalar)
                    End If
                End With
            End Using

            'MARCA DATAHORA DA ALTERACAO
            DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.IndiqueAmigo, Trans)

            ' The commit happens only when this method began the transaction. With a caller's
            ' transaction, the insert, update and stamp stay pending until the caller commits.
            If bAchei = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SQLex As SqlException
            ' The duplicate-key error numbers get the "already registered" message; any other SQL
            ' error gets the generic save message.
            If SQLex.Number = SQL_CHAVE_DUPLICADA Or SQLex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular"), String.Format("{0} {1}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmSatisfacaoQuestoesColNOME"))), SQLex)
            Else
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), SQLex)
            End If
            If bAchei = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), ex)
            If bAchei = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' oEx is set on every failure path, including the zero-rows case, so a failed insert
            ' never leaves a key on obj.
            If bInsere AndAlso oEx IsNot Nothing Then obj._CodIndiqueAmigo = Nothing
            If bAchei = False Then DBControl.ReleaseDBConnection(conn)
        End Try

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Requires obj._CodIndiqueAmigo to have a value, since .Value on an empty Nullable throws and
    ''' that ends in the generic removal error. The DELETE matches only when both the key and the
    ''' TSTAMP agree.
    ''' </summary>
    Shared Sub Remove(ByRef obj As BOSOSIndiqueAmigo, Optional ByVal Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bAchei As Boolean

        If Trans Is Nothing Then
            bAchei = False
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch inner As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), inner)
            End Try
        Else
            bAchei = True
            conn = Trans.Connection
        End If

        Try
            If bAchei = False Then Trans = conn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = conn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    SQL = New StringBuilder
                    SQL.Append("DELETE FROM SOS_INDIQUE_UM_AMIGO ")
                    SQL.Append("WHERE	COD_INDIQUE_AMIGO = @COD_INDIQUE_AMIGO ")
                    .Parameters.AddWithValue("@COD_INDIQUE_AMIGO", obj._CodIndiqueAmigo.Value)
                    SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    .CommandText = SQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            'MARCA DATAHORA DA ALTERACAO
            DBSOSAtualizacao.MarcaAtualizacao(BOSOSAtualizacao.eSOSTipoAtualizacao.IndiqueAmigo, Trans)

            If bAchei = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch SQLex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets its own dependency message; any other SQL error gets
            ' the generic removal message.
            If SQLex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), SQLex)
            Else
                oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), SQLex)
            End If
            If bAchei = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabSOS_INDIQUE_UM_AMIGOSingular")), ex)
            If bAchei = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike in Salva, the catch blocks do not throw. Release happens here first, and the
        ' stored error is thrown afterwards.
        If bAchei = False Then DBControl.ReleaseDBConnection(conn)

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Adds the key only when obj has one, so the insert statement receives no unused key
    ''' parameter.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOSOSIndiqueAmigo)
        With oCmd
            If Not obj._CodIndiqueAmigo Is Nothing Then
                .Parameters.AddWithValue("@COD_INDIQUE_AMIGO", obj._CodIndiqueAmigo.Value)
            End If

            If Not obj._Imagem Is Nothing Then
                .Parameters.AddWithValue("@IMAGEM", obj._Imagem)
            Else
                ' A null value carries no type for AddWithValue to infer, so the NULL is given
                ' SqlDbType.Image explicitly.
                .Parameters.Add("@IMAGEM", SqlDbType.Image)
                .Parameters("@IMAGEM").Value = DBNull.Value
            End If

            ' In VB a Nothing string compares equal to String.Empty, so both Nothing and empty
            ' text are stored as NULL.
            If obj._Texto <> String.Empty Then
                .Parameters.AddWithValue("@TEXTO", obj._Texto)
            Else
                .Parameters.Add("@TEXTO", SqlDbType.VarChar)
                .Parameters("@TEXTO").Value = DBNull.Value
            End If
        End With
    End Sub
End Class
End Namespace
