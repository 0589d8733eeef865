' Writes audit entries for the confirmations the user answered. Each answered confirmation may
' append a BOAcesso to registro.Acessos. Then every entry in that list is stamped and saved in the
' transaction. The hospital-restriction and specialty entries also need the data loaded for them
' to pass checks. A failure on any entry stops the loop; entries saved before it stay in the
' transaction, and one RegistraAcessos error message is returned.
Namespace SuporteOperacoes.Decisao.Etapas
   Public Class EtapaRegistraAcessos
      Implements IEtapaDecisao

      Public Property Ordem As Integer Implements IEtapaDecisao.Ordem

      Public Function Executa(registro As RegistroDecisaoDadosTrabalho) As List(Of RegraMensagemValidacao) Implements IEtapaDecisao.Executa
         Try

            ' Respondido gates each block, so a confirmation that was never answered adds nothing.
            If registro.Respondido(eConfirmacoesDecisao.EquipeSemMedico) Then
               registro.Acessos.Add(New BOAcesso With {
                          .Operacao = eOperacaoAcesso.EnviouEquipeMedicalizadaSemMedico,
                          .Obs = String.Format("Chamado: {0} - Equipe: {1}", registro.Chamado.CodChamado, registro.Decisao.CodEquipe)
                         })
            End If

            ' The destination and origin must have Bairro.Cidade loaded. A missing link raises an
            ' exception, which is caught below.
            If registro.Respondido(eConfirmacoesDecisao.HospitalMunicipioDiferente) Then
               registro.Acessos.Add(New BOAcesso With {
                          .Operacao = eOperacaoAcesso.DecisaoHospitalDiferenteMunicipio,
                          .Obs = String.Format("O município {0} do hospital selecionado como destino é divergente da origem {1}, referente ao chamado {2}", registro.Destino.Bairro.Cidade.Nome, registro.Origem.Bairro.Cidade.Nome, registro.Chamado.CodChamado)
                         })
            End If

            ' The city named here comes from the team base's neighbourhood, not from the team
            ' itself.
            If registro.Respondido(eConfirmacoesDecisao.EquipeMunicipioDiferente) Then
               registro.Acessos.Add(New BOAcesso With {
                          .Operacao = eOperacaoAcesso.DecisaoEquipeDiferenteMunicipio,
                          .Obs = String.Format("O município {0} da equipe {1} selecionada é divergente da origem {2}, referente ao chamado {3}", registro.Equipe.Base.Bairro.Cidade.Nome, registro.Equipe.Nome, registro.Origem.Bairro.Cidade.Nome, registro.Chamado.CodChamado)
                         })
            End If

            ' An entry is added only when the destination hospital loads, has info, and that info
            ' is active (SIM) and valid after registro.Agora. For example, validity ending
            ' tomorrow logs an entry; validity that ended yesterday does not.
            If registro.Respondido(eConfirmacoesDecisao.HospitalComRestricao) Then
               If registro.Decisao.CodHospitalDestino.HasValue Then
                  Dim hospital As New BOHospital
                  Dim infoHospital As New BOInfoHospital
                  ' AndAlso short-circuits, so the info is loaded only after the hospital loads
                  ' and has a CodInfoHospital.
                  If hospital.Carrega(registro.Decisao.CodHospitalDestino, registro.Transacao) AndAlso hospital.CodInfoHospital.HasValue AndAlso infoHospital.Carrega(hospital.CodInfoHospital, registro.Transacao) Then
                     If infoHospital.Situacao = eSimNao.SIM AndAlso infoHospital.Validade > registro.Agora Then
                        registro.Acessos.Add(New BOAcesso With {
                           .Operacao = eOperacaoAcesso.HospitalSelecionadoComRestricao,
                           .Obs = String.Format("Chamado: {0} - {1}", registro.Chamado.CodChamado, String.Format(ML.Valor("frmChDecisao.msg.035"), infoHospital.Restricao, infoHospital.Validade))
                         })
                     End If
                  End If
               End If
            End If

            If registro.Respondido(eConfirmacoesDecisao.HospitalSemLinhaAtencao) Then
               If registro.Decisao.CodHospitalDestino.HasValue AndAlso registro.Decisao.CodTs.HasValue Then
                  Dim descricaoHospital As String = String.Empty
                  Dim descricaoEspecialidade As String = String.Empty
                  ' Both descriptions are read back after the call. If validation fails and the
                  ' hospital description is blank, no entry is added.
                  If Not BOHospitalEspecialidade.ValidaHospitalEspecialidade(registro.Destino.CodHospital, registro.Decisao.CodTs, descricaoHospital, descricaoEspecialidade, registro.Transacao) Then
                     If Not String.IsNullOrWhiteSpace(descricaoHospital) Then
                        registro.Acessos.Add(New BOAcesso With {
                          .Operacao = eOperacaoAcesso.HospitalSelecionadoForaEspecialidade,
                          .Obs = String.Format("Chamado: {0} - {1}", registro.Chamado.CodChamado, String.Format(ML.Valor("frmChDecisao.msg.036"), descricaoHospital, descricaoEspecialidade))
                         })
                     End If
                  End If
               End If
            End If

            ' The entry text is Item2 of the stored confirmation for EquipesDisponiveis.
            If registro.Respondido(eConfirmacoesDecisao.EquipesDisponiveis) Then
               registro.Acessos.Add(New BOAcesso With {
                          .Operacao = eOperacaoAcesso.HospitalSelecionadoForaEspecialidade,
                          .Obs = String.Format("Chamado: {0} - {1}", registro.Chamado.CodChamado, registro.Confirmacoes(eConfirmacoesDecisao.EquipesDisponiveis).Item2)
                         })
            End If

            ' This loop stamps every entry in registro.Acessos, including any added before this
            ' step ran.
            For Each acesso In registro.Acessos
               acesso.CodAcesso = Nothing
               ' Every entry gets the same Agora time, station and decision user, which replaces
               ' any values set when it was added.
               acesso.DataHora = registro.Agora
               acesso.Estacao = registro.Estacao
               acesso.CodUsuario = registro.Decisao.CodUsuario
               acesso.Salva(registro.Transacao)
            Next

            Return Nothing
         Catch ex As Exception
            Call EventMsg(ex, EventLogEntryType.Error, eEventID.RegistroDecisao)
            Return {New RegraMensagemValidacao() With {.Escopo = "RegistraAcessos", .Mensagem = ex.Message}}.ToList
         End Try
      End Function
   End Class
End Namespace
