' Saves one BODecisao as a row of the DECISOES table, either inserting a new row or updating an
' existing one, and copies the generated code and the current TSTAMP back into the object. Salva
' runs inside a transaction it opens itself, or joins the caller's transaction when one is passed
' in. A caller's transaction is committed or rolled back only by that caller. It builds the SQL
' text, binds every column as a parameter (using DBNull when the object holds no value), and runs
' the command. An update that touches no row is reported as a concurrent change. Every failure
' reaches the caller as an ApplicationException whose message comes from ML.Valor; database and
' other errors keep the original exception as InnerException.
Imports SAPHPBO.TabelasSAPH
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
Imports TeldeRex

Partial Public Class DBDecisao


#Region "Salva"
    ''' <summary>
    ''' obj is passed ByRef and is updated in place with _CodDecisao and _Tstamp. Trans is declared
    ''' as Object, so its Connection, Rollback, Commit and Dispose members are resolved at run time.
    ''' When Trans is Nothing, this method owns the connection and the transaction from start to
    ''' finish.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BODecisao, Optional ByVal Trans As Object = Nothing)
        ' True when the caller supplied the transaction. When set, this method never commits,
        ' rolls back, disposes or releases anything, and leaves all of that to the caller.
        Dim ExtTrans As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim SQL As StringBuilder
        ' Holds an error that is raised only after Finally has run. It is set on the zero-rows
        ' path, which leaves through Exit Try instead of throwing.
        Dim ex As ApplicationException = Nothing
        ' Set only for an insert whose key is generated by the database. It tells the code after
        ' the main command to fetch that key with SELECT @@IDENTITY.
        Dim bSelectIdentity As Boolean

        If Trans Is Nothing Then
            ExtTrans = False
            Try
                ' A connection failure here is outside the main Try, so Finally does not run. No
                ' connection was acquired, so there is nothing to release.
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex2)
            End Try
        Else
            ExtTrans = True
            ' Reuses the connection of the caller's transaction, so the command enlists in the
            ' same unit of work.
            Conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not ExtTrans Then
                ' The transaction opened here is the one committed near the end, or rolled back on
                ' any failure.
                Trans = Conn.BeginTransaction
            End If
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = Conn
                    .Transaction = Trans

                    SQL = New StringBuilder
                    ' In VB, And binds tighter than Or, so this reads "_CodDecisao Is Nothing Or
                    ' (SaveAs And _CodDecisao IsNot Nothing)". For example, _CodDecisao=15 with
                    ' SaveAs=False gives an UPDATE of row 15. _CodDecisao=15 with SaveAs=True
                    ' inserts a row with code 15. _CodDecisao=Nothing inserts a row whose code the
                    ' database generates.
                    If obj._CodDecisao Is Nothing Or obj.SaveAs And obj._CodDecisao IsNot Nothing Then
                        bSelectIdentity = True
                        ' The column names below and the placeholders in VALUES must stay in the
                        ' same order and have the same count. Adding a column means editing both
                        ' lists, the UPDATE list and the parameter binding.
                        SQL.Append("INSERT INTO DECISOES( ")
                        SQL.Append("	CIENTE_VIEWER ")
                        SQL.Append("	,COD_CID10 ")
                        SQL.Append("	,COD_CONSCIENCIA ")
                        SQL.Append("	,COD_EQUIPE ")
                        SQL.Append("	,COD_EXPOSICAO ")
                        SQL.Append("	,COD_HOSPITAL_DESTINO ")
                        SQL.Append("	,COD_INCIDENTE ")
                        SQL.Append("	,COD_INCIDENTE_LOCAL ")
                        SQL.Append("	,COD_LIGACAO ")
                        SQL.Append("	,COD_LOCAL ")
                        SQL.Append("	,COD_MOTIVO_TRANSPORTE ")
                        SQL.Append("	,COD_MOTMREG ")
                        SQL.Append("	,COD_PACIENTE ")
                        SQL.Append("	,COD_PULSO ")
                        SQL.Append("	,COD_TPTRAN ")
                        SQL.Append("	,COD_TS ")
                        SQL.Append("	,COD_USUARIO ")
                        SQL.Append("	,COD_VIAS ")
                        SQL.Append("	,CODIGO_ACIONAMENTO ")
                        SQL.Append("	,DATAHORA ")
                        SQL.Append("	,DATAHORA_INICIO ")
                        SQL.Append("	,DECISAO ")
                        SQL.Append("	,DESCRICAO ")
                        SQL.Append("	,DESPACHO_RAPIDO ")
                        SQL.Append("	,GRAVIDADE ")
                        SQL.Append("	,MEDICALIZADO ")
                        SQL.Append("	,TEMPO_ACIONAMENTO ")
                        SQL.Append("	,TEMPO_ATENDIMENTO_LOCAL ")
                        SQL.Append("	,TEMPO_DECISAO ")
                        SQL.Append("	,TEMPO_DESLOCAMENTO ")
                        SQL.Append("	,TEMPO_PARTIDA ")
                        SQL.Append("	,TEMPO_RESPOSTA ")
                        SQL.Append("	,TEXTO_TS_CID ")
                        SQL.Append("	,TIPO_DECISAO ")
                        SQL.Append("	,ATIVAR_SAPH_PCR ")
                        SQL.Append("	,EM_VAGA_ZERO ")
                        ' With SaveAs and a code already held in _CodDecisao, the row is inserted
                        ' under that code, so no identity is read back afterwards.
                        If obj.SaveAs AndAlso obj._CodDecisao IsNot Nothing Then
                            bSelectIdentity = False
                            ' The explicit key column is appended last, matching the @COD_DECISAO
                            ' placeholder appended last in VALUES.
                            SQL.Append(" ,COD_DECISAO ")
                        End If
                        ' The placeholders below follow the column order above one for one.
                        SQL.Append(") VALUES ( ")
                        SQL.Append("	@CIENTE_VIEWER ")
                        SQL.Append("	,@COD_CID10 ")
                        SQL.Append("	,@COD_CONSCIENCIA ")
                        SQL.Append("	,@COD_EQUIPE ")
                        SQL.Append("	,@COD_EXPOSICAO ")
                        SQL.Append("	,@COD_HOSPITAL_DESTINO ")
                        SQL.Append("	,@COD_INCIDENTE ")
                        SQL.Append("	,@COD_INCIDENTE_LOCAL ")
                        SQL.Append("	,@COD_LIGACAO ")
                        SQL.Append("	,@COD_LOCAL ")
                        SQL.Append("	,@COD_MOTIVO_TRANSPORTE ")
                        SQL.Append("	,@COD_MOTMREG ")
                        SQL.Append("	,@COD_PACIENTE ")
                        SQL.Append("	,@COD_PULSO ")
                        SQL.Append("	,@COD_TPTRAN ")
                        SQL.Append("	,@COD_TS ")
                        SQL.Append("	,@COD_USUARIO ")
                        SQL.Append("	,@COD_VIAS ")
                        SQL.Append("	,@CODIGO_ACIONAMENTO ")
                        SQL.Append("	,@DATAHORA ")
                        SQL.Append("	,@DATAHORA_INICIO ")
                        SQL.Append("	,@DECISAO ")
                        SQL.Append("	,@DESCRICAO ")
                        SQL.Append("	,@DESPACHO_RAPIDO ")
                        SQL.Append("	,@GRAVIDADE ")
                        SQL.Append("	,@MEDICALIZADO ")
                        SQL.Append("	,@TEMPO_ACIONAMENTO ")
                        SQL.Append("	,@TEMPO_ATENDIMENTO_LOCAL ")
                        SQL.Append("	,@TEMPO_DECISAO ")
                        SQL.Append("	,@TEMPO_DESLOCAMENTO ")
                        SQL.Append("	,@TEMPO_PARTIDA ")
                        SQL.Append("	,@TEMPO_RESPOSTA ")
                        SQL.Append("	,@TEXTO_TS_CID ")
                        SQL.Append("	,@TIPO_DECISAO ")
                        SQL.Append("	,@ATIVAR_SAPH_PCR ")
                        SQL.Append("	,@EM_VAGA_ZERO ")
                        ' This repeats the test above, so the column list and the VALUES list both
                        ' gain COD_DECISAO or both leave it out.
                        If obj.SaveAs AndAlso obj._CodDecisao IsNot Nothing Then
                            SQL.Append(",@COD_DECISAO ")
                        End If
                        SQL.Append(") ")
                    Else
                        ' This branch is reached only when _CodDecisao has a value and SaveAs is
                        ' False, so reading _CodDecisao.Value below cannot hit a missing value.
                        SQL.Append("UPDATE DECISOES SET ")
                        SQL.Append("	CIENTE_VIEWER = @CIENTE_VIEWER ")
                        SQL.Append("	,COD_CID10 = @COD_CID10 ")
                        SQL.Append("	,COD_CONSCIENCIA = @COD_CONSCIENCIA ")
                        SQL.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                        SQL.Append("	,COD_EXPOSICAO = @COD_EXPOSICAO ")
                        SQL.Append("	,COD_HOSPITAL_DESTINO = @COD_HOSPITAL_DESTINO ")
                        SQL.Append("	,COD_INCIDENTE = @COD_INCIDENTE ")
                        SQL.Append("	,COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL ")
                        SQL.Append("	,COD_LIGACAO = @COD_LIGACAO ")
                        SQL.Append("	,COD_LOCAL = @COD_LOCAL ")
                        SQL.Append("	,COD_MOTIVO_TRANSPORTE = @COD_MOTIVO_TRANSPORTE ")
                        SQL.Append("	,COD_MOTMREG = @COD_MOTMREG ")
                        SQL.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                        SQL.Append("	,COD_PULSO = @COD_PULSO ")
                        SQL.Append("	,COD_TPTRAN = @COD_TPTRAN ")
                        SQL.Append("	,COD_TS = @COD_TS ")
                        SQL.Append("	,COD_USUARIO = @COD_USUARIO ")
                        SQL.Append("	,COD_VIAS = @COD_VIAS ")
                        SQL.Append("	,CODIGO_ACIONAMENTO = @CODIGO_ACIONAMENTO ")
                        SQL.Append("	,DATAHORA = @DATAHORA ")
                        SQL.Append("	,DATAHORA_INICIO = @DATAHORA_INICIO ")
                        SQL.Append("	,DECISAO = @DECISAO ")
                        SQL.Append("	,DESCRICAO = @DESCRICAO ")
                        SQL.Append("	,DESPACHO_RAPIDO = @DESPACHO_RAPIDO ")
                        SQL.Append("	,GRAVIDADE = @GRAVIDADE ")
                        SQL.Append("	,MEDICALIZADO = @MEDICALIZADO ")
                        SQL.Append("	,TEMPO_ACIONAMENTO = @TEMPO_ACIONAMENTO ")
                        SQL.Append("	,TEMPO_ATENDIMENTO_LOCAL = @TEMPO_ATENDIMENTO_LOCAL ")
                        SQL.Append("	,TEMPO_DECISAO = @TEMPO_DECISAO ")
                        SQL.Append("	,TEMPO_DESLOCAMENTO = @TEMPO_DESLOCAMENTO ")
                        SQL.Append("	,TEMPO_PARTIDA = @TEMPO_PARTIDA ")
                        SQL.Append("	,TEMPO_RESPOSTA = @TEMPO_RESPOSTA ")
                        SQL.Append("	,TEXTO_TS_CID = @TEXTO_TS_CID ")
                        SQL.Append("	,TIPO_DECISAO = @TIPO_DECISAO ")
                        SQL.Append("	,ATIVAR_SAPH_PCR = @ATIVAR_SAPH_PCR ")
                        SQL.Append("	,EM_VAGA_ZERO = @EM_VAGA_ZERO ")
                        ' The key parameter is bound here for UPDATE. The SaveAs insert binds it
                        ' further down, and the two cases never coincide, so the parameter is
                        ' added at most once.
                        SQL.Append("WHERE	COD_DECISAO = @COD_DECISAO ")
                        .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                        ' The stored TSTAMP cast to INT must equal the stamp this object was
                        ' loaded with. If the row was saved by someone else in the meantime, no
                        ' row matches and the zero-rows check below reports it.
                        SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' This binds @COD_DECISAO only for the SaveAs insert, where the explicit key
                    ' placeholder was appended to the VALUES list.
                    If obj.SaveAs AndAlso obj._CodDecisao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                    End If

                    ' From here on, each nullable field follows one pattern. A present value is
                    ' passed through AddWithValue. A missing value gets a parameter declared with
                    ' the column's SQL type and set to DBNull, so the column is stored as NULL.
                    If obj._AtivarSaphPcr IsNot Nothing Then
                        .Parameters.AddWithValue("@ATIVAR_SAPH_PCR ", obj._AtivarSaphPcr.Value)
                    Else
                        .Parameters.Add("@ATIVAR_SAPH_PCR ", SqlDbType.Bit)
                        .Parameters("@ATIVAR_SAPH_PCR ").Value = DBNull.Value
                    End If
                    If obj._CienteViewer IsNot Nothing Then
                        .Parameters.AddWithValue("@CIENTE_VIEWER", obj._CienteViewer.Value)
                    Else
                        .Parameters.Add("@CIENTE_VIEWER", SqlDbType.DateTime)
                        .Parameters("@CIENTE_VIEWER").Value = DBNull.Value
                    End If
                    If obj._CodCid10 IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)
                    Else
                        .Parameters.Add("@COD_CID10", SqlDbType.Int)
                        .Parameters("@COD_CID10").Value = DBNull.Value
                    End If
                    If obj._CodConsciencia IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CONSCIENCIA", obj._CodConsciencia.Value)
                    Else
                        .Parameters.Add("@COD_CONSCIENCIA", SqlDbType.Int)
                        .Parameters("@COD_CONSCIENCIA").Value = DBNull.Value
                    End If
                    If obj._CodEquipe IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._CodExposicao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_EXPOSICAO", obj._CodExposicao.Value)
                    Else
                        .Parameters.Add("@COD_EXPOSICAO", SqlDbType.Int)
                        .Parameters("@COD_EXPOSICAO").Value = DBNull.Value
                    End If
                    If obj._CodHospitalDestino IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL_DESTINO", obj._CodHospitalDestino.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL_DESTINO", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL_DESTINO").Value = DBNull.Value
                    End If
                    If obj._CodIncidente IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_INCIDENTE", obj._CodIncidente.Value)
                    Else
                        .Parameters.Add("@COD_INCIDENTE", SqlDbType.Int)
                        .Parameters("@COD_INCIDENTE").Value = DBNull.Value
                    End If
                    If obj._CodIncidenteLocal IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_INCIDENTE_LOCAL", obj._CodIncidenteLocal.Value)
                    Else
                        .Parameters.Add("@COD_INCIDENTE_LOCAL", SqlDbType.Int)
                        .Parameters("@COD_INCIDENTE_LOCAL").Value = DBNull.Value
                    End If
                    If obj._CodLigacao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                    Else
                        .Parameters.Add("@COD_LIGACAO", SqlDbType.Int)
                        .Parameters("@COD_LIGACAO").Value = DBNull.Value
                    End If
                    If obj._CodLocal IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                    Else
                        .Parameters.Add("@COD_LOCAL", SqlDbType.Int)
                        .Parameters("@COD_LOCAL").Value = DBNull.Value
                    End If
                    If obj._CodMotivoTransporte IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_MOTIVO_TRANSPORTE", obj._CodMotivoTransporte.Value)
                    Else
                        .Parameters.Add("@COD_MOTIVO_TRANSPORTE", SqlDbType.Int)
                        .Parameters("@COD_MOTIVO_TRANSPORTE").Value = DBNull.Value
                    End If
                    If obj._CodPaciente IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    Else
                        .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                        .Parameters("@COD_PACIENTE").Value = DBNull.Value
                    End If
                    If obj._CodPulso IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PULSO", obj._CodPulso.Value)
                    Else
                        .Parameters.Add("@COD_PULSO", SqlDbType.Int)
                        .Parameters("@COD_PULSO").Value = DBNull.Value
                    End If
                    If obj._CodTptran IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TPTRAN", obj._CodTptran.Value)
                    Else
                        .Parameters.Add("@COD_TPTRAN", SqlDbType.Int)
                        .Parameters("@COD_TPTRAN").Value = DBNull.Value
                    End If
                    If obj._CodTs IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
                    Else
                        .Parameters.Add("@COD_TS", SqlDbType.Int)
                        .Parameters("@COD_TS").Value = DBNull.Value
                    End If
                    If obj._CodUsuario IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._CodVias IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_VIAS", obj._CodVias.Value)
                    Else
                        .Parameters.Add("@COD_VIAS", SqlDbType.Int)
                        .Parameters("@COD_VIAS").Value = DBNull.Value
                    End If
                    If obj._CodigoAcionamento IsNot Nothing Then
                        .Parameters.AddWithValue("@CODIGO_ACIONAMENTO", obj._CodigoAcionamento.Value)
                    Else
                        .Parameters.Add("@CODIGO_ACIONAMENTO", SqlDbType.Int)
                        .Parameters("@CODIGO_ACIONAMENTO").Value = DBNull.Value
                    End If
                    If obj._Datahora IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If
                    If obj._DatahoraInicio IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA_INICIO", obj._DatahoraInicio.Value)
                    Else
                        .Parameters.Add("@DATAHORA_INICIO", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_INICIO").Value = DBNull.Value
                    End If
                    If obj._Decisao IsNot Nothing Then
                        .Parameters.AddWithValue("@DECISAO", obj._Decisao.Value)
                    Else
                        .Parameters.Add("@DECISAO", SqlDbType.Int)
                        .Parameters("@DECISAO").Value = DBNull.Value
                    End If
                    ' A VB string comparison treats Nothing as equal to String.Empty, so both an
                    ' empty description and a Nothing description are stored as NULL, not as an
                    ' empty string.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If obj._DespachoRapido IsNot Nothing Then
                        .Parameters.AddWithValue("@DESPACHO_RAPIDO", obj._DespachoRapido.Value)
                    Else
                        .Parameters.Add("@DESPACHO_RAPIDO", SqlDbType.Bit)
                        .Parameters("@DESPACHO_RAPIDO").Value = DBNull.Value
                    End If
                    If obj._Gravidade IsNot Nothing Then
                        .Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade.Value)
                    Else
                        .Parameters.Add("@GRAVIDADE", SqlDbType.Int)
                        .Parameters("@GRAVIDADE").Value = DBNull.Value
                    End If
                    If obj._Medicalizado IsNot Nothing Then
                        .Parameters.AddWithValue("@MEDICALIZADO", obj._Medicalizado.Value)
                    Else
                        .Parameters.Add("@MEDICALIZADO", SqlDbType.Bit)
                        .Parameters("@MEDICALIZADO").Value = DBNull.Value
                    End If
                    If obj._TempoAcionamento IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_ACIONAMENTO", obj._TempoAcionamento.Value)
                    Else
                        .Parameters.Add("@TEMPO_ACIONAMENTO", SqlDbType.Real)
                        .Parameters("@TEMPO_ACIONAMENTO").Value = DBNull.Value
                    End If
                    If obj._TempoAtendimentoLocal IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_ATENDIMENTO_LOCAL", obj._TempoAtendimentoLocal.Value)
                    Else
                        .Parameters.Add("@TEMPO_ATENDIMENTO_LOCAL", SqlDbType.Real)
                        .Parameters("@TEMPO_ATENDIMENTO_LOCAL").Value = DBNull.Value
                    End If
                    If obj._TempoDecisao IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_DECISAO", obj._TempoDecisao.Value)
                    Else
                        .Parameters.Add("@TEMPO_DECISAO", SqlDbType.Real)
                        .Parameters("@TEMPO_DECISAO").Value = DBNull.Value
                    End If
                    If obj._TempoDeslocamento IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_DESLOCAMENTO", obj._TempoDeslocamento.Value)
                    Else
                        .Parameters.Add("@TEMPO_DESLOCAMENTO", SqlDbType.Real)
                        .Parameters("@TEMPO_DESLOCAMENTO").Value = DBNull.Value
                    End If
                    If obj._TempoPartida IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_PARTIDA", obj._TempoPartida.Value)
                    Else
                        .Parameters.Add("@TEMPO_PARTIDA", SqlDbType.Real)
                        .Parameters("@TEMPO_PARTIDA").Value = DBNull.Value
                    End If
                    If obj._TempoResposta IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_RESPOSTA", obj._TempoResposta.Value)
                    Else
                        .Parameters.Add("@TEMPO_RESPOSTA", SqlDbType.Real)
                        .Parameters("@TEMPO_RESPOSTA").Value = DBNull.Value
                    End If
                    ' Like DESCRICAO, an empty or Nothing _TextoTsCid10 is written as NULL in the
                    ' TEXTO_TS_CID column.
                    If obj._TextoTsCid10 <> String.Empty Then
                        .Parameters.AddWithValue("@TEXTO_TS_CID", obj._TextoTsCid10)
                    Else
                        .Parameters.Add("@TEXTO_TS_CID", SqlDbType.VarChar)
                        .Parameters("@TEXTO_TS_CID").Value = DBNull.Value
                    End If
                    If obj._TipoDecisao IsNot Nothing Then
                        .Parameters.AddWithValue("@TIPO_DECISAO", obj._TipoDecisao.Value)
                    Else
                        .Parameters.Add("@TIPO_DECISAO", SqlDbType.Int)
                        .Parameters("@TIPO_DECISAO").Value = DBNull.Value
                    End If
                    ' The COD_MOTMREG column is filled from _CodMotivoManterRegulacao. The field
                    ' name differs from the column name, so look here when tracing that value.
                    If obj._CodMotivoManterRegulacao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_MOTMREG", obj._CodMotivoManterRegulacao.Value)
                    Else
                        .Parameters.Add("@COD_MOTMREG", SqlDbType.Int)
                        .Parameters("@COD_MOTMREG").Value = DBNull.Value
                    End If
                    If obj._EmVagaZero IsNot Nothing Then
                        .Parameters.AddWithValue("@EM_VAGA_ZERO ", obj._EmVagaZero.Value)
                    Else
                        .Parameters.Add("@EM_VAGA_ZERO ", SqlDbType.Bit)
                        .Parameters("@EM_VAGA_ZERO ").Value = DBNull.Value
                    End If
                    ' The same parameter set serves both the INSERT and the UPDATE text. Only
                    ' @COD_DECISAO and @TSTAMP depend on the branch taken.
                    .CommandText = SQL.ToString
                    ' The timeout is 600 seconds, far above the ADO.NET default of 30 seconds.
                    .CommandTimeout = 600
                    ' Zero affected rows means the UPDATE found no row with that code and stamp.
                    ' The error is built here but thrown only after Finally. An owned transaction
                    ' is rolled back first; a caller's transaction is left untouched for the
                    ' caller to handle.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(
                        String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabDECISOESSingular")))
                        If Not ExtTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity read, the stamp read and the commit, but
                        ' Finally still releases an owned connection before ex is thrown at the
                        ' end.
                        Exit Try
                    End If
                End With
                ' Parameters are cleared because the next text takes none. @@IDENTITY returns the
                ' last identity value made on this connection in any scope. It runs on the same
                ' connection and transaction as the INSERT.
                If bSelectIdentity Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    ' The generated code is written back to obj, so the stamp query below and any
                    ' later Salva on this object use the new code. A later Salva with SaveAs False
                    ' will then take the UPDATE path.
                    obj._CodDecisao = CInt(cmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' Parameters are cleared again before the key is bound, so values from the
                    ' main command cannot collide with the new @COD_DECISAO.
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM DECISOES WHERE COD_DECISAO = @COD_DECISAO"
                    cmd.Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                    ' The stamp is stored as INT to match the CAST used in the UPDATE's WHERE
                    ' clause. Otherwise the next save would compare values of different forms.
                    obj._Tstamp = CInt(cmd.ExecuteScalar)
                End If
            End Using
            ' Only an owned transaction is committed here. After Commit, Dispose and Trans =
            ' Nothing, the catch blocks will not try to roll it back.
            If Not ExtTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex2 As SqlClient.SqlException
            ' A duplicate key or duplicate index error gets the "already registered" message. Any
            ' other SQL error gets the generic save error. Both keep ex2 as InnerException.
            If ex2.Number = SQL_CHAVE_DUPLICADA Or ex2.Number = SQL_CHAVE_INDICE_DUPLICADA Then ' erro de duplicacao de registro
                ex = New ApplicationException(
                String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabDECISOESSingular"), String.Empty), ex2)
            Else
                ex = New ApplicationException(
                String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDECISOESSingular")), ex2)
            End If
            ' Trans can already be Nothing, or can have a Nothing Connection once it has
            ' completed. In either case no rollback is attempted, which avoids a second exception
            ' hiding the first.
            If Not ExtTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' The wrapped error leaves through Finally, which still releases an owned connection.
            ' The original SqlException stays available as InnerException.
            Throw ex
        Catch ex2 As Exception
            ' This catches every non-SQL failure in the Try, such as a type conversion in CInt or
            ' an error while building the command, and reports it with the generic save message.
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDECISOESSingular")), ex2)
            If Not ExtTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' Finally runs on success, on Exit Try and on both catch paths. It releases the
            ' connection only when this method obtained it, never the connection behind a caller's
            ' transaction.
            If Not ExtTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try
        ' Only the zero-rows path reaches this point with ex set. The catch blocks have already
        ' thrown, and success leaves ex as Nothing.
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

#End Region
End Class
