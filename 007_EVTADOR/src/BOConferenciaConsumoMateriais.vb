Public Class BOConferenciaConsumoMateriais
  ''' <summary>
  ''' Every load and save below runs inside the caller's transaction, which is marked as external.
  ''' </summary>
  Public Shared Sub ChecagemAutomaticaConsumo(ByVal trans As Object, ByVal pacientes As List(Of BOPaciente))
    Try

      Dim opc As New BOOpcoes With {.Trans = trans, .bTExterna = True}

      For Each paciente As BOPaciente In pacientes

        'Consumo para o paciente
        Dim ConsumoPaciente As List(Of BOMaterialConsumo) = BOMaterialConsumo.CarregaArray(New FiltroMaterialConsumo With {.CodPaciente = paciente.CodPaciente}, opc).ToList

        ' Patients with no consumption or no prescriptions are skipped and get no closing record.
        If ConsumoPaciente.Count > 0 Then

          Dim prescricoes As List(Of BOPrescricaoProcedimento) = BOPrescricaoProcedimento.CarregaArray(New FiltroPrescricaoProcedimento With {.CodPaciente = paciente.CodPaciente}, opc).ToList

          'Caso existam prescricões
          If prescricoes.Count > 0 Then

            'Verificando se prescrição e consumo são iguais
            Dim prescs = BOPrescricao.CarregaArray(New FiltroPrescricao With {.ListaCodPrescricaoProcedimento = prescricoes.Select(Function(x) x.CodPrescricaoProcedimento.Value).ToList}, opc).ToList
            ' If no BOPrescricao rows come back, this stays True and a closing is still saved.
            Dim tudoOk As Boolean = True
            For Each presc As BOPrescricao In prescs

              'Verificando se consumo de quantidade de prescrição bate com soma de quantidades de consumo
              'e se existe consumo com nao utilizado para validar se prescricao pode estar Ok
              If presc.QuantidadePrescrita <> ConsumoPaciente.Where(Function(x) x.CodPrescricao.HasValue AndAlso x.CodPrescricao = presc.CodPrescricao).Sum(Function(x) x.Quantidade) AndAlso Not ConsumoPaciente.Any(Function(x) x.CodPrescricao.HasValue AndAlso x.CodPrescricao = presc.CodPrescricao AndAlso x.NaoUtilizado.GetValueOrDefault(False)) Then
                tudoOk = False
                Exit For
              End If
            Next

            If tudoOk Then
              Dim bo As New BOFechamentoConsumo

              ' The closing is created only when CarregaAK1 finds none for the patient, so running
              ' this again adds no duplicate.
              If Not bo.CarregaAK1(paciente.CodPaciente.Value, opc) Then
                ' An automatic closing is saved with -1 in CodJCP and CodUsuarioChecagem.
                bo.CodJCP = -1
                bo.CodPaciente = paciente.CodPaciente
                bo.CodUsuarioChecagem = -1
                bo.DataChecagem = BOMisc.DataHoraAtual(trans)
                bo.Salva(opc)
              End If
            End If

          End If
        End If

      Next
    Catch ex As Exception
      ' Plain Throw rethrows the same exception and keeps its stack trace.
      Throw
    End Try
  End Sub
End Class
