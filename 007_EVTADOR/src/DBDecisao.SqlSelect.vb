' Builds the column list and FROM clause of a query over the DECISOES table, and copies one row
' read by that query into a BODecisao. SqlSelect returns only "SELECT ... FROM DECISOES " with no
' WHERE or ORDER BY, so any filter or ordering has to be appended to its result. CarregaDR reads
' every column by name, so each name it asks for must appear in the select list. The reader must
' already be positioned on a row (Read returned True) before CarregaDR is called. Database nulls
' become Nothing, or String.Empty for text columns.
Option Strict On

Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DBDecisao

    ''' <summary>
    ''' Columns are written one per fragment with a leading comma and tab. Every fragment ends in a
    ''' space, so the next piece of text appended, including any clause a caller adds after FROM,
    ''' stays separated from the previous word.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim oSB As StringBuilder = New StringBuilder

        oSB.Append("SELECT	CIENTE_VIEWER ")
        oSB.Append("	,COD_CID10 ")
        oSB.Append("	,COD_CONSCIENCIA ")
        oSB.Append("	,COD_DECISAO ")
        oSB.Append("	,COD_EQUIPE ")
        oSB.Append("	,COD_EXPOSICAO ")
        oSB.Append("	,COD_HOSPITAL_DESTINO ")
        oSB.Append("	,COD_INCIDENTE ")
        oSB.Append("	,COD_INCIDENTE_LOCAL ")
        oSB.Append("	,COD_LIGACAO ")
        oSB.Append("	,COD_LOCAL ")
        oSB.Append("	,COD_MOTIVO_TRANSPORTE ")
        oSB.Append("	,COD_PACIENTE ")
        oSB.Append("	,COD_PULSO ")
        oSB.Append("	,COD_TPTRAN ")
        oSB.Append("	,COD_TS ")
        oSB.Append("	,COD_USUARIO ")
        oSB.Append("	,COD_VIAS ")
        oSB.Append("	,CODIGO_ACIONAMENTO ")
        oSB.Append("	,DATAHORA ")
        oSB.Append("	,DATAHORA_INICIO ")
        oSB.Append("	,DECISAO ")
        oSB.Append("	,DESCRICAO ")
        oSB.Append("	,DESPACHO_RAPIDO ")
        oSB.Append("	,GRAVIDADE ")
        oSB.Append("	,MEDICALIZADO ")
        oSB.Append("	,TEMPO_ACIONAMENTO ")
        oSB.Append("	,TEMPO_ATENDIMENTO_LOCAL ")
        oSB.Append("	,TEMPO_DECISAO ")
        oSB.Append("	,TEMPO_DESLOCAMENTO ")
        oSB.Append("	,TEMPO_PARTIDA ")
        oSB.Append("	,TEMPO_RESPOSTA ")
        oSB.Append("	,TEXTO_TS_CID ")
        oSB.Append("	,TIPO_DECISAO ")
        oSB.Append("	,ATIVAR_SAPH_PCR ")
        oSB.Append("	,COD_MOTMREG ")
        ' The cast is aliased back to TSTAMP so the column keeps a name the reader can look up.
        ' The cast also makes the value come back as an integer, which the Integer? conversion in
        ' CarregaDR expects.
        oSB.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        oSB.Append("	,EM_VAGA_ZERO ")
        ' The trailing space lets a caller concatenate a clause such as "WHERE COD_DECISAO = @x"
        ' directly onto the returned string.
        oSB.Append("FROM	DECISOES ")

        Return oSB.ToString()

    End Function


    ''' <summary>
    ''' Only fields of obj are assigned, and the reference itself is never replaced despite ByRef.
    ''' Every listed field is overwritten on each call, so a reused instance keeps nothing from an
    ''' earlier row. A column name missing from the reader's result makes the indexer throw.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BODecisao)

        ' Each column is compared with DBNull.Value before conversion, because converting DBNull
        ' to a nullable type with CType fails instead of yielding Nothing. The indexer is read
        ' twice per column, once for the test and once for the value.
        If oDR("CIENTE_VIEWER") IsNot DBNull.Value Then
            obj._CienteViewer = CType(oDR("CIENTE_VIEWER"), DateTime?)
        Else
            obj._CienteViewer = Nothing
        End If

        If oDR("COD_CID10") IsNot DBNull.Value Then
            obj._CodCid10 = CType(oDR("COD_CID10"), Integer?)
        Else
            obj._CodCid10 = Nothing
        End If

        If oDR("COD_CONSCIENCIA") IsNot DBNull.Value Then
            obj._CodConsciencia = CType(oDR("COD_CONSCIENCIA"), Integer?)
        Else
            obj._CodConsciencia = Nothing
        End If

        If oDR("COD_DECISAO") IsNot DBNull.Value Then
            obj._CodDecisao = CType(oDR("COD_DECISAO"), Integer?)
        Else
            obj._CodDecisao = Nothing
        End If

        If oDR("COD_EQUIPE") IsNot DBNull.Value Then
            obj._CodEquipe = CType(oDR("COD_EQUIPE"), Integer?)
        Else
            obj._CodEquipe = Nothing
        End If

        If oDR("COD_EXPOSICAO") IsNot DBNull.Value Then
            obj._CodExposicao = CType(oDR("COD_EXPOSICAO"), Integer?)
        Else
            obj._CodExposicao = Nothing
        End If

        If oDR("COD_HOSPITAL_DESTINO") IsNot DBNull.Value Then
            obj._CodHospitalDestino = CType(oDR("COD_HOSPITAL_DESTINO"), Integer?)
        Else
            obj._CodHospitalDestino = Nothing
        End If

        If oDR("COD_INCIDENTE") IsNot DBNull.Value Then
            obj._CodIncidente = CType(oDR("COD_INCIDENTE"), Integer?)
        Else
            obj._CodIncidente = Nothing
        End If

        If oDR("COD_INCIDENTE_LOCAL") IsNot DBNull.Value Then
            obj._CodIncidenteLocal = CType(oDR("COD_INCIDENTE_LOCAL"), Integer?)
        Else
            obj._CodIncidenteLocal = Nothing
        End If

        If oDR("COD_LIGACAO") IsNot DBNull.Value Then
            obj._CodLigacao = CType(oDR("COD_LIGACAO"), Integer?)
        Else
            obj._CodLigacao = Nothing
        End If

        If oDR("COD_LOCAL") IsNot DBNull.Value Then
            obj._CodLocal = CType(oDR("COD_LOCAL"), Integer?)
        Else
            obj._CodLocal = Nothing
        End If

        If oDR("COD_MOTIVO_TRANSPORTE") IsNot DBNull.Value Then
            obj._CodMotivoTransporte = CType(oDR("COD_MOTIVO_TRANSPORTE"), Integer?)
        Else
            obj._CodMotivoTransporte = Nothing
        End If

        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = CType(oDR("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If

        If oDR("COD_PULSO") IsNot DBNull.Value Then
            obj._CodPulso = CType(oDR("COD_PULSO"), Integer?)
        Else
            obj._CodPulso = Nothing
        End If

        If oDR("COD_TPTRAN") IsNot DBNull.Value Then
            obj._CodTptran = CType(oDR("COD_TPTRAN"), Integer?)
        Else
            obj._CodTptran = Nothing
        End If

        If oDR("COD_TS") IsNot DBNull.Value Then
            obj._CodTs = CType(oDR("COD_TS"), Integer?)
        Else
            obj._CodTs = Nothing
        End If

        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = CType(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If

        If oDR("COD_VIAS") IsNot DBNull.Value Then
            obj._CodVias = CType(oDR("COD_VIAS"), Integer?)
        Else
            obj._CodVias = Nothing
        End If

        If oDR("CODIGO_ACIONAMENTO") IsNot DBNull.Value Then
            obj._CodigoAcionamento = CType(oDR("CODIGO_ACIONAMENTO"), Integer?)
        Else
            obj._CodigoAcionamento = Nothing
        End If

        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = CType(oDR("DATAHORA"), DateTime?)
        Else
            obj._Datahora = Nothing
        End If

        If oDR("DATAHORA_INICIO") IsNot DBNull.Value Then
            obj._DatahoraInicio = CType(oDR("DATAHORA_INICIO"), DateTime?)
        Else
            obj._DatahoraInicio = Nothing
        End If

        If oDR("DECISAO") IsNot DBNull.Value Then
            obj._Decisao = CType(oDR("DECISAO"), Integer?)
        Else
            obj._Decisao = Nothing
        End If

        If oDR("DESCRICAO") IsNot DBNull.Value Then
            ' Text columns fall back to String.Empty rather than Nothing. A caller therefore sees
            ' "" both for a null DESCRICAO and for an empty one.
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If

        If oDR("DESPACHO_RAPIDO") IsNot DBNull.Value Then
            ' Flag columns are stored as Boolean?, so a null stays distinguishable from False.
            obj._DespachoRapido = CType(oDR("DESPACHO_RAPIDO"), Boolean?)
        Else
            obj._DespachoRapido = Nothing
        End If

        If oDR("GRAVIDADE") IsNot DBNull.Value Then
            obj._Gravidade = CType(oDR("GRAVIDADE"), Integer?)
        Else
            obj._Gravidade = Nothing
        End If

        If oDR("MEDICALIZADO") IsNot DBNull.Value Then
            obj._Medicalizado = CType(oDR("MEDICALIZADO"), Boolean?)
        Else
            obj._Medicalizado = Nothing
        End If

        If oDR("TEMPO_ACIONAMENTO") IsNot DBNull.Value Then
            ' Unlike the code columns, the TEMPO_ columns go through CType to plain Single, which
            ' converts any numeric column type rather than requiring an exact match. The Nothing
            ' in the Else branch gives 0 if the field is a plain Single, and null only if it is
            ' declared Single?.
            obj._TempoAcionamento = CType(oDR("TEMPO_ACIONAMENTO"), Single)
        Else
            obj._TempoAcionamento = Nothing
        End If

        If oDR("TEMPO_ATENDIMENTO_LOCAL") IsNot DBNull.Value Then
            obj._TempoAtendimentoLocal = CType(oDR("TEMPO_ATENDIMENTO_LOCAL"), Single)
        Else
            obj._TempoAtendimentoLocal = Nothing
        End If

        If oDR("TEMPO_DECISAO") IsNot DBNull.Value Then
            obj._TempoDecisao = CType(oDR("TEMPO_DECISAO"), Single)
        Else
            obj._TempoDecisao = Nothing
        End If

        If oDR("TEMPO_DESLOCAMENTO") IsNot DBNull.Value Then
            obj._TempoDeslocamento = CType(oDR("TEMPO_DESLOCAMENTO"), Single)
        Else
            obj._TempoDeslocamento = Nothing
        End If

        If oDR("TEMPO_PARTIDA") IsNot DBNull.Value Then
            obj._TempoPartida = CType(oDR("TEMPO_PARTIDA"), Single)
        Else
            obj._TempoPartida = Nothing
        End If

        If oDR("TEMPO_RESPOSTA") IsNot DBNull.Value Then
            obj._TempoResposta = CType(oDR("TEMPO_RESPOSTA"), Single)
        Else
            obj._TempoResposta = Nothing
        End If

        If oDR("TEXTO_TS_CID") IsNot DBNull.Value Then
            ' The column TEXTO_TS_CID feeds a field named with a trailing 10, so searching for one
            ' name will not find the other.
            obj._TextoTsCid10 = CType(oDR("TEXTO_TS_CID"), String)
        Else
            obj._TextoTsCid10 = String.Empty
        End If

        If oDR("TIPO_DECISAO") IsNot DBNull.Value Then
            obj._TipoDecisao = CType(oDR("TIPO_DECISAO"), Integer?)
        Else
            obj._TipoDecisao = Nothing
        End If

        ' This read relies on the CAST in SqlSelect. If another query without that cast were
        ' passed in, the value would not arrive as an integer and this conversion could fail.
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

        ' Columns are looked up by name, so the order of these blocks does not need to follow the
        ' select list. TSTAMP is read here before ATIVAR_SAPH_PCR even though it comes after it in
        ' the query.
        If oDR("ATIVAR_SAPH_PCR") IsNot DBNull.Value Then
            obj._AtivarSaphPcr = CType(oDR("ATIVAR_SAPH_PCR"), Boolean?)
        Else
            obj._AtivarSaphPcr = Nothing
        End If

        If oDR("COD_MOTMREG") IsNot DBNull.Value Then
            ' COD_MOTMREG fills _CodMotivoManterRegulacao, another place where the column name and
            ' the field name differ.
            obj._CodMotivoManterRegulacao = CType(oDR("COD_MOTMREG"), Integer?)
        Else
            obj._CodMotivoManterRegulacao = Nothing
        End If

        ' EM_VAGA_ZERO is the last column in both the query and this method. A new column needs an
        ' entry in SqlSelect and a matching block here; otherwise it is either never read or makes
        ' the lookup throw.
        If oDR("EM_VAGA_ZERO") IsNot DBNull.Value Then
            obj._EmVagaZero = CType(oDR("EM_VAGA_ZERO"), Boolean?)
        Else
            obj._EmVagaZero = Nothing
        End If

    End Sub

End Class
