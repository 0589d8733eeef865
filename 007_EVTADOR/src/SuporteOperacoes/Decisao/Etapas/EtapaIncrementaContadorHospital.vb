' Counts one more use of the destination hospital when a decision actually sends the patient
' there, and only when the decision names a destination hospital.
Imports System.Collections.Generic
Imports SAPHPBO.Enumeradores

Namespace SuporteOperacoes.Decisao.Etapas
    Public Class EtapaIncrementaContadorHospital
        Implements IEtapaDecisao

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

        Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
            Try
                If registro.Decisao.CodHospitalDestino.HasValue Then
                    ' Transport calls count only an IntervencaoNecessariaEPossivel decision. Other
                    ' calls count either RegulacaoConcluida or a second decision whose destination
                    ' differs. For example, a first decision on a non-transport call with a new
                    ' destination does not count.
                    If (registro.Decisao.Decisao = eDecisoes.IntervencaoNecessariaEPossivel AndAlso registro.Chamado.Motivo = eMotivo.Transporte) OrElse
                        (registro.Chamado.Motivo <> eMotivo.Transporte AndAlso
                        (registro.Decisao.Decisao = eDecisoes.RegulacaoConcluida OrElse (registro.EhDestinoDiferente() AndAlso registro.Decisao.TipoDecisao = eTipoDecisao.Segunda))) Then
                        Call BOHospital.IncrementaUso(registro.Decisao.CodHospitalDestino.Value, registro.Transacao)
                    End If
                End If

                Return Nothing
            Catch ex As Exception
                Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.RegistroDecisao)

                Return New List(Of RegraMensagemValidacao) From {
                    New RegraMensagemValidacao With {.Escopo = "IncrementaContadorHospital", .Mensagem = ex.Message}
                }
            End Try
        End Function
    End Class
End Namespace
