Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DBDecisao

    ''' <summary>
    ''' Appends the filter's conditions to the SQL in sb and their values to oCmd's parameters, all
    ''' joined by AND. bWhere records whether the SQL already holds a WHERE. The first condition
    ''' written opens with WHERE and sets it to True; every later one opens with AND. Because bWhere
    ''' is ByRef, the caller sees its final state and can keep appending with the right keyword.
    ''' Pass True if the base query already has its own WHERE, otherwise the result will contain
    ''' two. Every column is qualified with P, so the base query must alias the decisions table as
    ''' P. If nothing in the filter is set, sb, oCmd and bWhere are left unchanged.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroDecisao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds no condition at all. The query then returns every row the base
        ' query selects.
        If Filtro IsNot Nothing Then

            ' The equality, lower-bound (I) and upper-bound (F) properties for a column are
            ' separate Nullable values, so any mix of them can be set, and each one that is set
            ' adds its own ANDed condition. For example, CienteViewer = 2 together with
            ' CienteViewerF = 1 asks for 2 <= 1, so no row passes. A row whose CIENTE_VIEWER is
            ' NULL fails every comparison here, so setting any of the three drops such rows.
            If Filtro.CienteViewer.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The leading tab and the trailing space keep the tokens apart when the pieces are
                ' joined. With bWhere False and both CienteViewer and CodCid10 set, the base query
                ' "... DECISOES P" grows to "... DECISOES P WHERE <tab>P.CIENTE_VIEWER =
                ' @CienteViewer  AND <tab>P.COD_CID10 = @CodCid10 ". The doubled spaces are
                ' harmless in SQL.
                sb.Append("	P.CIENTE_VIEWER = @CienteViewer ")
                ' Each block adds a parameter under a name no other block uses, so a parameter
                ' name appears only once in the command. A new block needs a name of its own, and
                ' its SQL text must use the same name.
                oCmd.Parameters.AddWithValue("@CienteViewer", Filtro.CienteViewer.Value)
            End If

            If Filtro.CienteViewerI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CIENTE_VIEWER >= @CienteViewerI ")
                oCmd.Parameters.AddWithValue("@CienteViewerI", Filtro.CienteViewerI.Value)
            End If

            If Filtro.CienteViewerF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CIENTE_VIEWER <= @CienteViewerF ")
                oCmd.Parameters.AddWithValue("@CienteViewerF", Filtro.CienteViewerF.Value)
            End If

            If Filtro.CodCid10.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 = @CodCid10 ")
                oCmd.Parameters.AddWithValue("@CodCid10", Filtro.CodCid10.Value)
            End If

            ' This is the inclusive lower bound on COD_CID10. It is independent of the equality
            ' above: with both set, a row must equal CodCid10 and also be at least CodCid10I.
            If Filtro.CodCid10I.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 >= @CodCid10I ")
                oCmd.Parameters.AddWithValue("@CodCid10I", Filtro.CodCid10I.Value)
            End If

            ' This is the inclusive upper bound on COD_CID10. With CodCid10I = 10 and CodCid10F =
            ' 10 the range collapses to the single value 10, which gives the same rows as CodCid10
            ' = 10.
            If Filtro.CodCid10F.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CID10 <= @CodCid10F ")
                oCmd.Parameters.AddWithValue("@CodCid10F", Filtro.CodCid10F.Value)
            End If

            ' COD_CONSCIENCIA follows the same three-block pattern. Its conditions are ANDed with
            ' whatever the blocks above have already written into sb.
            If Filtro.CodConsciencia.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONSCIENCIA = @CodConsciencia ")
                oCmd.Parameters.AddWithValue("@CodConsciencia", Filtro.CodConsciencia.Value)
            End If

            ' This is the inclusive lower bound on COD_CONSCIENCIA, compared with >=.
            If Filtro.CodConscienciaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONSCIENCIA >= @CodConscienciaI ")
                oCmd.Parameters.AddWithValue("@CodConscienciaI", Filtro.CodConscienciaI.Value)
            End If

            ' This is the inclusive upper bound on COD_CONSCIENCIA, compared with <=.
            If Filtro.CodConscienciaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONSCIENCIA <= @CodConscienciaF ")
                oCmd.Parameters.AddWithValue("@CodConscienciaF", Filtro.CodConscienciaF.Value)
            End If

            ' COD_DECISAO is also what the UltimaDecisao subquery further down compares against.
            ' If CodDecisao is set together with UltimaDecisao and CodPaciente, a row passes only
            ' when CodDecisao equals that patient's highest COD_DECISAO. Otherwise the result is
            ' empty.
            If Filtro.CodDecisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO = @CodDecisao ")
                oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
            End If

            ' This is the inclusive lower bound on COD_DECISAO. Combined with UltimaDecisao, it
            ' still filters the single row chosen by MAX and does not move the maximum.
            If Filtro.CodDecisaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
                oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
            End If

            ' This is the inclusive upper bound on COD_DECISAO. The MAX subquery below reads
            ' DECISOES without this bound. So CodDecisaoF = 100 with a patient whose highest code
            ' is 120 returns no row; it does not return the highest code at or below 100.
            If Filtro.CodDecisaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
                oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
            End If

            ' The CodEquipe conditions combine with EquipeNotNull below. EquipeNotNull = False
            ' together with any of these matches no rows, because a NULL team code fails every
            ' comparison.
            If Filtro.CodEquipe.HasValue Then
                ' All three COD_EQUIPE blocks use the same bWhere switch as every other block, so
                ' their order relative to the EquipeNotNull block does not change which keyword
                ' each one gets.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            ' This is the inclusive lower bound on COD_EQUIPE. Together with EquipeNotNull = True
            ' it adds nothing beyond the comparison itself, because the comparison already rejects
            ' NULL.
            If Filtro.CodEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
                oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
            End If

            ' This is the inclusive upper bound on COD_EQUIPE, compared with <=.
            If Filtro.CodEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
                oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
            End If

            If Filtro.CodExposicao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EXPOSICAO = @CodExposicao ")
                oCmd.Parameters.AddWithValue("@CodExposicao", Filtro.CodExposicao.Value)
            End If

            ' This is the inclusive lower bound on COD_EXPOSICAO.
            If Filtro.CodExposicaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EXPOSICAO >= @CodExposicaoI ")
                oCmd.Parameters.AddWithValue("@CodExposicaoI", Filtro.CodExposicaoI.Value)
            End If

            ' This is the inclusive upper bound on COD_EXPOSICAO.
            If Filtro.CodExposicaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EXPOSICAO <= @CodExposicaoF ")
                oCmd.Parameters.AddWithValue("@CodExposicaoF", Filtro.CodExposicaoF.Value)
            End If

            ' COD_HOSPITAL_DESTINO follows the same pattern. Decisions with no destination
            ' hospital, stored as NULL, are dropped as soon as any of these three properties is
            ' set.
            If Filtro.CodHospitalDestino.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO = @CodHospitalDestino ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestino", Filtro.CodHospitalDestino.Value)
            End If

            ' This is the inclusive lower bound on COD_HOSPITAL_DESTINO.
            If Filtro.CodHospitalDestinoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO >= @CodHospitalDestinoI ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestinoI", Filtro.CodHospitalDestinoI.Value)
            End If

            ' This is the inclusive upper bound on COD_HOSPITAL_DESTINO.
            If Filtro.CodHospitalDestinoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO <= @CodHospitalDestinoF ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestinoF", Filtro.CodHospitalDestinoF.Value)
            End If

            ' COD_INCIDENTE and COD_INCIDENTE_LOCAL, below, are separate columns with separate
            ' properties. Setting CodIncidente does not restrict COD_INCIDENTE_LOCAL.
            If Filtro.CodIncidente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE = @CodIncidente ")
                oCmd.Parameters.AddWithValue("@CodIncidente", Filtro.CodIncidente.Value)
            End If

            ' This is the inclusive lower bound on COD_INCIDENTE.
            If Filtro.CodIncidenteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE >= @CodIncidenteI ")
                oCmd.Parameters.AddWithValue("@CodIncidenteI", Filtro.CodIncidenteI.Value)
            End If

            ' This is the inclusive upper bound on COD_INCIDENTE.
            If Filtro.CodIncidenteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE <= @CodIncidenteF ")
                oCmd.Parameters.AddWithValue("@CodIncidenteF", Filtro.CodIncidenteF.Value)
            End If

            ' This block filters COD_INCIDENTE_LOCAL with its own @CodIncidenteLocal parameter
            ' names. The longer names keep them apart from the @CodIncidente parameters above.
            If Filtro.CodIncidenteLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL = @CodIncidenteLocal ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocal", Filtro.CodIncidenteLocal.Value)
            End If

            ' This is the inclusive lower bound on COD_INCIDENTE_LOCAL.
            If Filtro.CodIncidenteLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL >= @CodIncidenteLocalI ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocalI", Filtro.CodIncidenteLocalI.Value)
            End If

            ' This is the inclusive upper bound on COD_INCIDENTE_LOCAL.
            If Filtro.CodIncidenteLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL <= @CodIncidenteLocalF ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocalF", Filtro.CodIncidenteLocalF.Value)
            End If

            If Filtro.CodLigacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO = @CodLigacao ")
                oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao.Value)
            End If

            ' This is the inclusive lower bound on COD_LIGACAO.
            If Filtro.CodLigacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO >= @CodLigacaoI ")
                oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI.Value)
            End If

            ' This is the inclusive upper bound on COD_LIGACAO.
            If Filtro.CodLigacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LIGACAO <= @CodLigacaoF ")
                oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF.Value)
            End If

            ' COD_LOCAL is also tested by the CodChamado block further down. When both are set
            ' they are ANDed. A decision must then have this exact location, and must also match
            ' the call through its location or its patient.
            If Filtro.CodLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL = @CodLocal ")
                oCmd.Parameters.AddWithValue("@CodLocal", Filtro.CodLocal.Value)
            End If

            ' This is the inclusive lower bound on COD_LOCAL.
            If Filtro.CodLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL >= @CodLocalI ")
                oCmd.Parameters.AddWithValue("@CodLocalI", Filtro.CodLocalI.Value)
            End If

            ' This is the inclusive upper bound on COD_LOCAL.
            If Filtro.CodLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LOCAL <= @CodLocalF ")
                oCmd.Parameters.AddWithValue("@CodLocalF", Filtro.CodLocalF.Value)
            End If

            If Filtro.CodMotivoTransporte.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MOTIVO_TRANSPORTE = @CodMotivoTransporte ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporte", Filtro.CodMotivoTransporte.Value)
            End If

            ' This is the inclusive lower bound on COD_MOTIVO_TRANSPORTE.
            If Filtro.CodMotivoTransporteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MOTIVO_TRANSPORTE >= @CodMotivoTransporteI ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporteI", Filtro.CodMotivoTransporteI.Value)
            End If

            ' This is the inclusive upper bound on COD_MOTIVO_TRANSPORTE.
            If Filtro.CodMotivoTransporteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MOTIVO_TRANSPORTE <= @CodMotivoTransporteF ")
                oCmd.Parameters.AddWithValue("@CodMotivoTransporteF", Filtro.CodMotivoTransporteF.Value)
            End If

            ' UltimaDecisao also reads CodPaciente; without CodPaciente that flag has no effect.
            If Filtro.CodPaciente.HasValue Then
                ' Only this equality property enables UltimaDecisao. Setting CodPacienteI and
                ' CodPacienteF to the same value selects the same patient, but it leaves
                ' UltimaDecisao without effect, because the test below checks CodPaciente.HasValue
                ' alone.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE = @CodPaciente ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If

            ' This is the inclusive lower bound on COD_PACIENTE. It does not count as CodPaciente
            ' for the UltimaDecisao test.
            If Filtro.CodPacienteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
                oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
            End If

            ' This is the inclusive upper bound on COD_PACIENTE.
            If Filtro.CodPacienteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
                oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
            End If

            If Filtro.CodPulso.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PULSO = @CodPulso ")
                oCmd.Parameters.AddWithValue("@CodPulso", Filtro.CodPulso.Value)
            End If

            ' This is the inclusive lower bound on COD_PULSO.
            If Filtro.CodPulsoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PULSO >= @CodPulsoI ")
                oCmd.Parameters.AddWithValue("@CodPulsoI", Filtro.CodPulsoI.Value)
            End If

            ' This is the inclusive upper bound on COD_PULSO.
            If Filtro.CodPulsoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PULSO <= @CodPulsoF ")
                oCmd.Parameters.AddWithValue("@CodPulsoF", Filtro.CodPulsoF.Value)
            End If

            If Filtro.CodTptran.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPTRAN = @CodTptran ")
                oCmd.Parameters.AddWithValue("@CodTptran", Filtro.CodTptran.Value)
            End If

            ' This is the inclusive lower bound on COD_TPTRAN.
            If Filtro.CodTptranI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPTRAN >= @CodTptranI ")
                oCmd.Parameters.AddWithValue("@CodTptranI", Filtro.CodTptranI.Value)
            End If

            ' This is the inclusive upper bound on COD_TPTRAN.
            If Filtro.CodTptranF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TPTRAN <= @CodTptranF ")
                oCmd.Parameters.AddWithValue("@CodTptranF", Filtro.CodTptranF.Value)
            End If

            If Filtro.CodTs.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS = @CodTs ")
                oCmd.Parameters.AddWithValue("@CodTs", Filtro.CodTs.Value)
            End If

            ' This is the inclusive lower bound on COD_TS.
            If Filtro.CodTsI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS >= @CodTsI ")
                oCmd.Parameters.AddWithValue("@CodTsI", Filtro.CodTsI.Value)
            End If

            ' This is the inclusive upper bound on COD_TS.
            If Filtro.CodTsF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS <= @CodTsF ")
                oCmd.Parameters.AddWithValue("@CodTsF", Filtro.CodTsF.Value)
            End If

            If Filtro.CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If

            ' This is the inclusive lower bound on COD_USUARIO.
            If Filtro.CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If

            ' This is the inclusive upper bound on COD_USUARIO.
            If Filtro.CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If

            If Filtro.CodVias.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VIAS = @CodVias ")
                oCmd.Parameters.AddWithValue("@CodVias", Filtro.CodVias.Value)
            End If

            ' This is the inclusive lower bound on COD_VIAS.
            If Filtro.CodViasI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VIAS >= @CodViasI ")
                oCmd.Parameters.AddWithValue("@CodViasI", Filtro.CodViasI.Value)
            End If

            ' This is the inclusive upper bound on COD_VIAS.
            If Filtro.CodViasF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VIAS <= @CodViasF ")
                oCmd.Parameters.AddWithValue("@CodViasF", Filtro.CodViasF.Value)
            End If

            If Filtro.CodigoAcionamento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CODIGO_ACIONAMENTO = @CodigoAcionamento ")
                oCmd.Parameters.AddWithValue("@CodigoAcionamento", Filtro.CodigoAcionamento.Value)
            End If

            ' This is the inclusive lower bound on CODIGO_ACIONAMENTO.
            If Filtro.CodigoAcionamentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CODIGO_ACIONAMENTO >= @CodigoAcionamentoI ")
                oCmd.Parameters.AddWithValue("@CodigoAcionamentoI", Filtro.CodigoAcionamentoI.Value)
            End If

            ' This is the inclusive upper bound on CODIGO_ACIONAMENTO.
            If Filtro.CodigoAcionamentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CODIGO_ACIONAMENTO <= @CodigoAcionamentoF ")
                oCmd.Parameters.AddWithValue("@CodigoAcionamentoF", Filtro.CodigoAcionamentoF.Value)
            End If

            ' Equality on DATAHORA compares the whole stored value, time part included. A value
            ' set to midnight therefore matches only rows stored at exactly that instant, not
            ' every row on that day. Use DatahoraI and DatahoraF to select a day.
            If Filtro.Datahora.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            ' The lower bound stays inclusive (>=), so a row stamped exactly at DatahoraI is kept.
            ' Only the upper bound below is exclusive.
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            ' The DATAHORA and DATAHORA_INICIO ranges are the only ones with an exclusive upper
            ' bound (<). All other F bounds use <=. Set DatahoraI to midnight at the start of a
            ' day and DatahoraF to midnight at the start of the next day, and you get exactly that
            ' day. With <=, a row stamped exactly at the next midnight would also be counted. A
            ' caller that passes the last day itself as DatahoraF drops that whole day.
            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA < @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

            ' DATAHORA_INICIO is a separate column from DATAHORA. Ranges on both can be set at
            ' once and are ANDed, so a row must fall inside both windows.
            If Filtro.DatahoraInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INICIO = @DatahoraInicio ")
                oCmd.Parameters.AddWithValue("@DatahoraInicio", Filtro.DatahoraInicio.Value)
            End If

            ' This is the inclusive lower bound on DATAHORA_INICIO. It pairs with the exclusive
            ' upper bound below to form a half-open window.
            If Filtro.DatahoraInicioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INICIO >= @DatahoraInicioI ")
                oCmd.Parameters.AddWithValue("@DatahoraInicioI", Filtro.DatahoraInicioI.Value)
            End If

            ' Exclusive upper bound, the same as DatahoraF above; DatahoraInicioI stays inclusive.
            If Filtro.DatahoraInicioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INICIO < @DatahoraInicioF ")
                oCmd.Parameters.AddWithValue("@DatahoraInicioF", Filtro.DatahoraInicioF.Value)
            End If

            If Filtro.Decisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO = @Decisao ")
                oCmd.Parameters.AddWithValue("@Decisao", Filtro.Decisao.Value)
            End If

            ' This is the inclusive lower bound on DECISAO.
            If Filtro.DecisaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO >= @DecisaoI ")
                oCmd.Parameters.AddWithValue("@DecisaoI", Filtro.DecisaoI.Value)
            End If

            ' This is the inclusive upper bound on DECISAO.
            If Filtro.DecisaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DECISAO <= @DecisaoF ")
                oCmd.Parameters.AddWithValue("@DecisaoF", Filtro.DecisaoF.Value)
            End If

            ' In Visual Basic, comparing Nothing with String.Empty gives equal, so a Nothing or
            ' empty Descricao skips this condition. LIKE receives the value unchanged. The caller
            ' must supply any % or _ wildcards, and a value without them matches only the exact
            ' text. Any % or _ already inside the value also act as wildcards.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Descricao "%dor%" keeps every description containing that text, while "dor"
                ' alone keeps only descriptions equal to it. A row whose DESCRICAO is NULL never
                ' satisfies LIKE, so it is dropped whenever this filter is set.
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            If Filtro.Gravidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GRAVIDADE = @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade.Value)
            End If

            ' This is the inclusive lower bound on GRAVIDADE.
            If Filtro.GravidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GRAVIDADE >= @GravidadeI ")
                oCmd.Parameters.AddWithValue("@GravidadeI", Filtro.GravidadeI.Value)
            End If

            ' This is the inclusive upper bound on GRAVIDADE.
            If Filtro.GravidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GRAVIDADE <= @GravidadeF ")
                oCmd.Parameters.AddWithValue("@GravidadeF", Filtro.GravidadeF.Value)
            End If

            If Filtro.Medicalizado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MEDICALIZADO = @Medicalizado ")
                oCmd.Parameters.AddWithValue("@Medicalizado", Filtro.Medicalizado.Value)
            End If

            ' The Tempo ranges use inclusive bounds at both ends, unlike the DATAHORA ranges
            ' above.
            If Filtro.TempoAcionamento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' TempoAcionamentoI = 10 with TempoAcionamentoF = 20 keeps the values 10 through
                ' 20, both ends included. The equality property can narrow this further to a
                ' single value.
                sb.Append("	P.TEMPO_ACIONAMENTO = @TempoAcionamento ")
                oCmd.Parameters.AddWithValue("@TempoAcionamento", Filtro.TempoAcionamento.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_ACIONAMENTO.
            If Filtro.TempoAcionamentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ACIONAMENTO >= @TempoAcionamentoI ")
                oCmd.Parameters.AddWithValue("@TempoAcionamentoI", Filtro.TempoAcionamentoI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_ACIONAMENTO.
            If Filtro.TempoAcionamentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ACIONAMENTO <= @TempoAcionamentoF ")
                oCmd.Parameters.AddWithValue("@TempoAcionamentoF", Filtro.TempoAcionamentoF.Value)
            End If

            If Filtro.TempoAtendimentoLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ATENDIMENTO_LOCAL = @TempoAtendimentoLocal ")
                oCmd.Parameters.AddWithValue("@TempoAtendimentoLocal", Filtro.TempoAtendimentoLocal.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_ATENDIMENTO_LOCAL.
            If Filtro.TempoAtendimentoLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ATENDIMENTO_LOCAL >= @TempoAtendimentoLocalI ")
                oCmd.Parameters.AddWithValue("@TempoAtendimentoLocalI", Filtro.TempoAtendimentoLocalI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_ATENDIMENTO_LOCAL.
            If Filtro.TempoAtendimentoLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_ATENDIMENTO_LOCAL <= @TempoAtendimentoLocalF ")
                oCmd.Parameters.AddWithValue("@TempoAtendimentoLocalF", Filtro.TempoAtendimentoLocalF.Value)
            End If

            If Filtro.TempoDecisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DECISAO = @TempoDecisao ")
                oCmd.Parameters.AddWithValue("@TempoDecisao", Filtro.TempoDecisao.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_DECISAO.
            If Filtro.TempoDecisaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DECISAO >= @TempoDecisaoI ")
                oCmd.Parameters.AddWithValue("@TempoDecisaoI", Filtro.TempoDecisaoI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_DECISAO.
            If Filtro.TempoDecisaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DECISAO <= @TempoDecisaoF ")
                oCmd.Parameters.AddWithValue("@TempoDecisaoF", Filtro.TempoDecisaoF.Value)
            End If

            If Filtro.TempoDeslocamento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DESLOCAMENTO = @TempoDeslocamento ")
                oCmd.Parameters.AddWithValue("@TempoDeslocamento", Filtro.TempoDeslocamento.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_DESLOCAMENTO.
            If Filtro.TempoDeslocamentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DESLOCAMENTO >= @TempoDeslocamentoI ")
                oCmd.Parameters.AddWithValue("@TempoDeslocamentoI", Filtro.TempoDeslocamentoI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_DESLOCAMENTO.
            If Filtro.TempoDeslocamentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_DESLOCAMENTO <= @TempoDeslocamentoF ")
                oCmd.Parameters.AddWithValue("@TempoDeslocamentoF", Filtro.TempoDeslocamentoF.Value)
            End If

            If Filtro.TempoPartida.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_PARTIDA = @TempoPartida ")
                oCmd.Parameters.AddWithValue("@TempoPartida", Filtro.TempoPartida.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_PARTIDA.
            If Filtro.TempoPartidaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_PARTIDA >= @TempoPartidaI ")
                oCmd.Parameters.AddWithValue("@TempoPartidaI", Filtro.TempoPartidaI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_PARTIDA.
            If Filtro.TempoPartidaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_PARTIDA <= @TempoPartidaF ")
                oCmd.Parameters.AddWithValue("@TempoPartidaF", Filtro.TempoPartidaF.Value)
            End If

            If Filtro.TempoResposta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RESPOSTA = @TempoResposta ")
                oCmd.Parameters.AddWithValue("@TempoResposta", Filtro.TempoResposta.Value)
            End If

            ' This is the inclusive lower bound on TEMPO_RESPOSTA.
            If Filtro.TempoRespostaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RESPOSTA >= @TempoRespostaI ")
                oCmd.Parameters.AddWithValue("@TempoRespostaI", Filtro.TempoRespostaI.Value)
            End If

            ' This is the inclusive upper bound on TEMPO_RESPOSTA.
            If Filtro.TempoRespostaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEMPO_RESPOSTA <= @TempoRespostaF ")
                oCmd.Parameters.AddWithValue("@TempoRespostaF", Filtro.TempoRespostaF.Value)
            End If

            ' This criterion writes to column TEXTO_TS_CID, whose name differs from the
            ' property's. The same Nothing handling and LIKE wildcard rules as Descricao apply.
            If Filtro.TextoTsCid10 <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The parameter keeps the property's name, @TextoTsCid10, even though the column
                ' is TEXTO_TS_CID. As with DESCRICAO, a NULL column value never satisfies LIKE, so
                ' such rows are dropped once the filter is set.
                sb.Append("	P.TEXTO_TS_CID LIKE @TextoTsCid10 ")
                oCmd.Parameters.AddWithValue("@TextoTsCid10", Filtro.TextoTsCid10)
            End If

            If Filtro.TipoDecisao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_DECISAO = @TipoDecisao ")
                oCmd.Parameters.AddWithValue("@TipoDecisao", Filtro.TipoDecisao.Value)
            End If

            ' This is the inclusive lower bound on TIPO_DECISAO.
            If Filtro.TipoDecisaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_DECISAO >= @TipoDecisaoI ")
                oCmd.Parameters.AddWithValue("@TipoDecisaoI", Filtro.TipoDecisaoI.Value)
            End If

            ' This is the inclusive upper bound on TIPO_DECISAO.
            If Filtro.TipoDecisaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_DECISAO <= @TipoDecisaoF ")
                oCmd.Parameters.AddWithValue("@TipoDecisaoF", Filtro.TipoDecisaoF.Value)
            End If

            ' A decision matches the call in either of two ways. Its COD_LOCAL can belong to one
            ' of the call's LOCAIS rows, or its COD_PACIENTE to one of the call's PACIENTES rows.
            ' Both subqueries test membership, so a decision whose location and patient both
            ' belong to the call still appears once.
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The parentheses keep the OR inside this one condition. AND binds tighter than
                ' OR, so without them the patient branch alone could satisfy the whole WHERE. That
                ' would bypass every other filter written before or after it.
                sb.Append(" ( ")
                ' Suppose the call's LOCAIS rows hold the locations 7 and 9. A decision at
                ' location 7 then passes through this branch whatever its patient is. If the call
                ' has no LOCAIS rows, this branch is false, and only the patient branch can admit
                ' a decision.
                sb.Append(" P.COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS L WHERE L.COD_CHAMADO = @CodChamado ) ")
                sb.Append(" OR ")
                ' This branch admits decisions whose patient is listed in the call's PACIENTES
                ' rows, even when their location is not in LOCAIS. A decision whose COD_PACIENTE
                ' is NULL cannot pass here, because IN never matches NULL.
                sb.Append(" P.COD_PACIENTE IN (SELECT COD_PACIENTE FROM PACIENTES X WHERE X.COD_CHAMADO = @CodChamado ) ")
                ' This closing parenthesis pairs with the one opened above. Removing either one
                ' leaves the SQL unbalanced, and the command fails when it runs.
                sb.Append(" ) ")
                ' @CodChamado appears twice in the SQL text but is added once. One parameter
                ' serves every reference to its name in the same command.
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            ' The same Nothing-as-empty rule as Descricao applies. The client is matched by
            ' equality through the patients table. A decision whose COD_PACIENTE is NULL therefore
            ' never passes this condition.
            If Filtro.CodCliente <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Unlike Descricao, the client is compared with = and not LIKE, so % or _ in
                ' CodCliente are taken literally. If no patient has that client, the IN list is
                ' empty and the query returns no rows.
                sb.Append("	P.COD_PACIENTE IN (SELECT COD_PACIENTE FROM pacientes WHERE cod_cliente = @CodCliente) ")
                oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
            End If

            ' This filter adds no parameter. True keeps decisions that have a team, and False
            ' keeps those without one. Nothing leaves COD_EQUIPE unrestricted here.
            If Filtro.EquipeNotNull.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value of the flag chooses between two fixed texts, so no parameter is
                ' needed. With True, any CodEquipe condition above already implies IS NOT NULL,
                ' which makes this condition redundant but harmless.
                If Filtro.EquipeNotNull.Value Then
                    sb.Append("	P.COD_EQUIPE IS NOT NULL ")
                Else
                    sb.Append("	P.COD_EQUIPE IS NULL ")
                End If
            End If

            ' This filter applies only when UltimaDecisao is True and CodPaciente is also set. If
            ' UltimaDecisao is True without CodPaciente, it is silently ignored, and every
            ' decision matching the other conditions is returned.
            If Filtro.UltimaDecisao.HasValue AndAlso Filtro.UltimaDecisao.Value AndAlso Filtro.CodPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' This keeps only the decision with the highest COD_DECISAO in DECISOES for the
                ' patient. The subquery ignores the other conditions. If they exclude that row,
                ' the result is empty; it does not fall back to the next highest code.
                sb.Append("	P.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES WHERE COD_PACIENTE = @CodPaciente2) ")
                ' A separate name is needed because @CodPaciente has always been added by the
                ' CodPaciente block by this point. That is guaranteed by the HasValue test above.
                oCmd.Parameters.AddWithValue("@CodPaciente2", Filtro.CodPaciente.Value)
            End If

            ' The blocks always run in the order written in this method, so conditions reach the
            ' SQL in this order. The order of the properties on the filter plays no part.
            ' ATIVAR_SAPH_PCR has only an equality test.
            If Filtro.AtivarSaphPcr.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVAR_SAPH_PCR = @AtivarSaphPcr ")
                oCmd.Parameters.AddWithValue("@AtivarSaphPcr", Filtro.AtivarSaphPcr.Value)
            End If

            ' With the parameter renamed, the SQL text and the AddWithValue call in this block and
            ' the two below must keep using the short @CodMotMReg names together. If only one side
            ' changes, the command fails for lack of a matching parameter.
            If Filtro.CodMotivoManterRegulacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The parameter names here are @CodMotMReg, @CodMotMRegI and @CodMotMRegF, not the
                ' property names. New blocks must not reuse them.
                sb.Append("	P.COD_MOTMREG = @CodMotMReg ")
                oCmd.Parameters.AddWithValue("@CodMotMReg", Filtro.CodMotivoManterRegulacao.Value)
            End If

            If Filtro.CodMotivoManterRegulacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MOTMREG >= @CodMotMRegI ")
                oCmd.Parameters.AddWithValue("@CodMotMRegI", Filtro.CodMotivoManterRegulacaoI.Value)
            End If

            If Filtro.CodMotivoManterRegulacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MOTMREG <= @CodMotMRegF ")
                oCmd.Parameters.AddWithValue("@CodMotMRegF", Filtro.CodMotivoManterRegulacaoF.Value)
            End If

            ' This compares TSTAMP converted to INT and keeps only rows strictly greater than
            ' Timestamp. A row whose converted value equals Timestamp is excluded.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is written into the SQL text itself rather than passed as a parameter,
                ' so oCmd gains no parameter here. For example, Timestamp = 1500 appends "
                ' CAST(P.TSTAMP AS INT) > 1500 ".
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            ' GetValueOrDefault treats Nothing and False alike, as no restriction. These filters
            ' offer no way to ask only for decisions without team info.
            If Filtro.PossuiInfoEquipe.GetValueOrDefault(False) Then
                ' The EXISTS text appended below ends without a trailing space, unlike every other
                ' condition. When this flag is set, SQL that the caller appends after this method
                ' must start with a space of its own.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The subquery is correlated on P.COD_DECISAO. The condition is true when at least
                ' one INFO_EQUIPES row exists for the decision, however many there are. Unlike a
                ' join, it never repeats a decision once per matching row.
                sb.Append("EXISTS ( SELECT 1 FROM INFO_EQUIPES X WHERE X.COD_DECISAO = P.COD_DECISAO )")
            End If

        End If
    End Sub
End Class
