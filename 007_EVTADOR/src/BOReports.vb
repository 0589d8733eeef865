Imports System.Data
Imports SAPHPBO
Imports SAPHPBO.Enumeradores

''' <summary>
'''  Classe que contém os procedimentos relacionados a conexão com o banco de dados,
''' para carga dos Relatórios.
''' </summary>
Public Class BOReports
    ''' <summary>
    ''' The table lives in one Shared field, so the whole process sees a single value. Whatever any
    ''' caller last wrote is what every later read returns, until it is written again.
    ''' </summary>
    Private Shared _callRelatorio As DataTable

    ''' <summary>
    ''' The consulta argument is read by neither the getter nor the setter, so every filter reads
    ''' and writes the same _callRelatorio. Nothing in this class assigns the field, so a read
    ''' before any outside Set returns Nothing.
    ''' </summary>
    Public Shared Property CallRelatorio(ByVal consulta As FiltroReports) As DataTable
        Get
            Return _callRelatorio
        End Get
        Set(ByVal value As DataTable)
            _callRelatorio = value
        End Set
    End Property
    ''' <summary>
    ''' Carrega os Relatórios de Desempenho do Call Center
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaSolicitacoes(ByRef oList)
        ' oList has no declared type, so its members are bound at run time. Any object whose Items
        ' offers Clear and an Add that accepts a SyleNia.ListItem works, and a wrong object fails
        ' only when the call runs. Clearing first lets the list be reloaded without duplicate
        ' entries.
        oList.Items.Clear()

        ' Each item pairs a title that starts with the report code with that same code as its
        ' value, for example "101-Ligações Recebidas Por Classificação" with 101. The title must
        ' equal a Case in Texto2Valor character for character, because that is how a chosen title
        ' becomes an eDecisoes value. Items appear in the order they are added.
        oList.Items.Add(New SyleNia.ListItem("101-Ligações Recebidas Por Classificação", 101))
        oList.Items.Add(New SyleNia.ListItem("102-Ligações Recebidas Por Hora e Ramal", 102))
        oList.Items.Add(New SyleNia.ListItem("103-Ligações Recebidas Por Hora Perfil Tarm", 103))
        oList.Items.Add(New SyleNia.ListItem("104-Ligações Recebidas Tempo Médio Tarm", 104))
        ' 108 is the only call report after 104 kept in this group, because 105 to 107 are loaded
        ' by CarregaListaRegulacoes instead.
        oList.Items.Add(New SyleNia.ListItem("108-Ligações recebidas - tempo médio espera por hora perfil TARM", 108))

    End Sub
    ''' <summary>
    ''' Carrega os Relatórios da Regulação
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaRegulacoes(ByRef oList)
        ' The regulation group also holds the call reports 105 to 107, so a code may sit in a
        ' group list other than the one its hundreds digit suggests. CarregaLista is the list that
        ' holds every report.
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem("105-Ligações Recebidas Tempo Médio MR ", 105))
        oList.Items.Add(New SyleNia.ListItem("106-Ligações Recebidas Tempo Espera Fila Regulação", 106))
        oList.Items.Add(New SyleNia.ListItem("107-Ligações Recebidas Por Hora Perfil MR", 107))
        oList.Items.Add(New SyleNia.ListItem("210-Regulações Socorro por Tipo de Decisão", 210))
        oList.Items.Add(New SyleNia.ListItem("221-Regulações por Observações Classificadas", 221))
        oList.Items.Add(New SyleNia.ListItem("224-Todas as Regulações", 224))
        oList.Items.Add(New SyleNia.ListItem("226-Regulações Socorro por Tipo de Decisão e Hora", 226))
        oList.Items.Add(New SyleNia.ListItem("410-Regulações Transporte por Tipo de Decisão", 410))
    End Sub
    ''' <summary>
    ''' Carrega os Relatórios da Missão APH's Primários
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAPHsPrimarios(ByRef oList)
        ' This group has three blocks: mission counts (211 to 213 and 225), APH breakdowns (215 to
        ' 223), and time averages (510 to 516). 214 and 222 are not offered here.
        oList.Items.Clear()


        oList.Items.Add(New SyleNia.ListItem("211-Missões Socorro por Incidente Local", 211))
        oList.Items.Add(New SyleNia.ListItem("212-Missões Socorro Demandadas", 212))
        oList.Items.Add(New SyleNia.ListItem("213-Missões Socorro Demandadas em Apoio", 213))
        oList.Items.Add(New SyleNia.ListItem("225-Missões Socorro Demandadas e em Apoio", 225))

        ' 222 is left out of this group and is offered only through CarregaLista.
        oList.Items.Add(New SyleNia.ListItem("215-APH's Socorro por Tipo e Afecção", 215))
        oList.Items.Add(New SyleNia.ListItem("216-APH's Socorro por Tipo, Afecção e Sexo", 216))
        oList.Items.Add(New SyleNia.ListItem("217-APH's Socorro por Tipo, Afecção e Faixa Etária", 217))
        oList.Items.Add(New SyleNia.ListItem("218-APH's Socorro por Gravidade", 218))
        oList.Items.Add(New SyleNia.ListItem("219-APH's Socorro por Decisão de Destino", 219))
        oList.Items.Add(New SyleNia.ListItem("220-APH's Socorro por Destino", 220))
        ' This title spells "Por" with a capital letter, unlike the "223-APH's por Tipo de
        ' Cliente" case in Texto2Valor. Whether the two match depends on the project's Option
        ' Compare setting.
        oList.Items.Add(New SyleNia.ListItem("223-APH's Por Tipo de Cliente", 223))

        oList.Items.Add(New SyleNia.ListItem("510-Tempo Médio Acionamento", 510))
        oList.Items.Add(New SyleNia.ListItem("511-Tempo Médio Partida", 511))
        oList.Items.Add(New SyleNia.ListItem("512-Tempo Médio Chegada no Local", 512))
        oList.Items.Add(New SyleNia.ListItem("513-Chegada no Local por Faixa", 513))
        oList.Items.Add(New SyleNia.ListItem("514-Tempo Médio Total da Missão", 514))
        ' 516 is also offered in CarregaListaAPHsSecundarios. Both entries carry the value 516, so
        ' both run the same report.
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))

    End Sub
    ''' <summary>
    ''' Carrega os Relatórios da Missão APH's Secundários
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAPHsSecundarios(ByRef oList)
        ' The secondary group holds the transport reports 411 to 418 and the time averages 515 and
        ' 516. There is no 414 here, although CarregaDTReport414 exists below.
        oList.Items.Clear()

        oList.Items.Add(New SyleNia.ListItem("411-Missões Transporte por Incidente Local", 411))
        oList.Items.Add(New SyleNia.ListItem("412-APH's Transporte por Tipo", 412))
        oList.Items.Add(New SyleNia.ListItem("413-APH's Transporte por Motivo", 413))
        oList.Items.Add(New SyleNia.ListItem("415-APH's Transporte por Causa e Afecção", 415))
        oList.Items.Add(New SyleNia.ListItem("416-Missões Transporte Demandadas", 416))
        oList.Items.Add(New SyleNia.ListItem("417-Missões Transporte por Destino", 417))
        oList.Items.Add(New SyleNia.ListItem("418-Missões Transporte por Tipo de Cliente", 418))

        ' 515 has the same wording as 514, so only the code tells them apart. In Valor2Texto, 515
        ' maps to rMediaTempoTotalMissaoTransporte and 514 to rMediaTempoTotalMissao.
        oList.Items.Add(New SyleNia.ListItem("515-Tempo Médio Total da Missão", 515))
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))

    End Sub
    ''' <summary>
    ''' Carrega todos os Relatórios
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaLista(ByRef oList)
        ' This is the full list. It also carries 222, 602 and 901, which no group list offers. 600
        ' and 601 appear in no list at all, although Valor2Texto and Texto2Valor know their
        ' titles.
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem("101-Ligações Recebidas Por Classificação", 101))
        oList.Items.Add(New SyleNia.ListItem("102-Ligações Recebidas Por Hora e Ramal", 102))
        oList.Items.Add(New SyleNia.ListItem("103-Ligações Recebidas Por Hora Perfil Tarm", 103))
        oList.Items.Add(New SyleNia.ListItem("104-Ligações Recebidas Tempo Médio Tarm", 104))
        oList.Items.Add(New SyleNia.ListItem("105-Ligações Recebidas Tempo Médio MR ", 105))
        oList.Items.Add(New SyleNia.ListItem("106-Ligações Recebidas Tempo Espera Fila Regulação", 106))
        oList.Items.Add(New SyleNia.ListItem("107-Ligações Recebidas Por Hora Perfil MR", 107))
        oList.Items.Add(New SyleNia.ListItem("108-Ligações recebidas - tempo médio espera por hora perfil TARM", 108))
        ' Items are ordered by subject, not by number. 226 follows 210, and 224 comes after 223.
        oList.Items.Add(New SyleNia.ListItem("210-Regulações Socorro por Tipo de Decisão", 210))
        oList.Items.Add(New SyleNia.ListItem("226-Regulações Socorro por Tipo de Decisão e Hora", 226))
        oList.Items.Add(New SyleNia.ListItem("221-Regulações por Observações Classificadas", 221))
        oList.Items.Add(New SyleNia.ListItem("410-Regulações Transporte por Tipo de Decisão", 410))
        oList.Items.Add(New SyleNia.ListItem("211-Missões Socorro por Incidente Local", 211))
        oList.Items.Add(New SyleNia.ListItem("212-Missões Socorro Demandadas", 212))
        oList.Items.Add(New SyleNia.ListItem("213-Missões Socorro Demandadas em Apoio", 213))
        oList.Items.Add(New SyleNia.ListItem("225-Missões Socorro Demandadas e em Apoio", 225))
        oList.Items.Add(New SyleNia.ListItem("215-APH's Socorro por Tipo e Afecção", 215))
        oList.Items.Add(New SyleNia.ListItem("216-APH's Socorro por Tipo, Afecção e Sexo", 216))
        oList.Items.Add(New SyleNia.ListItem("217-APH's Socorro por Tipo, Afecção e Faixa Etária", 217))
        oList.Items.Add(New SyleNia.ListItem("218-APH's Socorro por Gravidade", 218))
        oList.Items.Add(New SyleNia.ListItem("219-APH's Socorro por Decisão de Destino", 219))
        oList.Items.Add(New SyleNia.ListItem("220-APH's Socorro por Destino", 220))
        oList.Items.Add(New SyleNia.ListItem("222-APH's Socorro por Origem", 222))
        oList.Items.Add(New SyleNia.ListItem("223-APH's por Tipo de Cliente", 223))
        oList.Items.Add(New SyleNia.ListItem("224-Todas as Regulações", 224))
        oList.Items.Add(New SyleNia.ListItem("510-Tempo Médio Acionamento", 510))
        oList.Items.Add(New SyleNia.ListItem("511-Tempo Médio Partida", 511))
        oList.Items.Add(New SyleNia.ListItem("512-Tempo Médio Chegada no Local", 512))
        oList.Items.Add(New SyleNia.ListItem("513-Chegada no Local por Faixa", 513))
        oList.Items.Add(New SyleNia.ListItem("514-Tempo Médio Total da Missão", 514))

        oList.Items.Add(New SyleNia.ListItem("411-Missões Transporte por Incidente Local", 411))
        oList.Items.Add(New SyleNia.ListItem("412-APH's Transporte por Tipo", 412))
        oList.Items.Add(New SyleNia.ListItem("413-APH's Transporte por Motivo", 413))
        oList.Items.Add(New SyleNia.ListItem("415-APH's Transporte por Causa e Afecção", 415))
        oList.Items.Add(New SyleNia.ListItem("416-Missões Transporte Demandadas", 416))
        oList.Items.Add(New SyleNia.ListItem("417-Missões Transporte por Destino", 417))
        ' This 418 title reads "APH's Transporte", while the group list and Texto2Valor use
        ' "Missões Transporte" for 418. The code prefix is the same in both.
        oList.Items.Add(New SyleNia.ListItem("418-APH's Transporte por Tipo de Cliente", 418))
        oList.Items.Add(New SyleNia.ListItem("515-Tempo Médio Total da Missão", 515))
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))
        ' ExecutaRelatorio has no Case for 602 or 901. Choosing them from this list needs
        ' CarregaDTReport602 or CarregaDTReport901 to load the data.
        oList.Items.Add(New SyleNia.ListItem("602-Chamados SAPH US", 602))
        oList.Items.Add(New SyleNia.ListItem("901-Mapa Epidemiológico", 901))


    End Sub
    ''' <summary>
    ''' Mostra a descrição do enumerador segundo o valor passado por parâmetro
    ''' </summary>
    ''' <param name="Valor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Valor2Texto(ByVal Valor As SAPHPBO.Enumeradores.eDecisoes) As String
        ' Any value without a Case below returns String.Empty rather than raising an error, so an
        ' empty result is the only sign that the value has no title.
        Dim ret As String = String.Empty

        ' The titles here must stay identical to those in the CarregaLista methods and in
        ' Texto2Valor. A title changed in only one place stops converting back to the same report.
        Select Case Valor
            Case eDecisoes.dcLigacoesRecebidasClassificacao
                ret = "101-Ligações Recebidas Por Classificação"
            Case eDecisoes.dcLigacoesRecebidasHoraRamal
                ret = "102-Ligações Recebidas Por Hora e Ramal"
            Case eDecisoes.dcLigacoesRecebidasPerfilTarm
                ret = "103-Ligações Recebidas Por Hora Perfil Tarm"
            Case eDecisoes.dcLigacoesRecebidasTempoMedioTarm
                ret = "104-Ligações Recebidas Tempo Médio Tarm"
            Case eDecisoes.dcLigacoesRecebidasTempoMedioMR
                ret = "105-Ligações Recebidas Tempo Médio MR "
            Case eDecisoes.dctempoEspera
                ret = "106-Ligações Recebidas Tempo Espera Fila Regulação"
            Case eDecisoes.dcLigacoesRecebidasMRHora
                ret = "107-Ligações Recebidas Por Hora Perfil MR"
            Case eDecisoes.dcTempoMedioEsperaLigacoesPorHoraTarm
                ret = "108-Ligações recebidas - tempo médio espera por hora perfil TARM"
            Case eDecisoes.dcRegulacoesPorTipoDecisao
                ret = "210-Regulações Socorro por Tipo de Decisão"
            Case eDecisoes.dcRegulacoesPorObservacao
                ret = "221-Regulações por Observações Classificadas"
            Case eDecisoes.dcRegulacoesTranporte
                ret = "410-Regulações Transporte por Tipo de Decisão"
            Case eDecisoes.rMissoesPorIncidenteLocal
                ret = "211-Missões Socorro por Incidente Local"
            Case eDecisoes.rMissoesPorDemandada
                ret = "212-Missões Socorro Demandadas"
            Case eDecisoes.rMissoesPorApoio
                ret = "213-Missões Socorro Demandadas em Apoio"
            Case eDecisoes.rMissoesPorDemandadaEApoio
                ret = "225-Missões Socorro Demandadas e em Apoio"
            Case eDecisoes.rAPHsPorTipoAfeccao
                ret = "215-APH's Socorro por Tipo e Afecção"
            Case eDecisoes.rAPHsPorTipoAfeccaoSexo
                ret = "216-APH's Socorro por Tipo, Afecção e Sexo"
            Case eDecisoes.rAPHsPorTipoAfeccaoFaixaEtaria
                ret = "217-APH's Socorro por Tipo, Afecção e Faixa Etária"
            Case eDecisoes.rAPHsPorGravidade
                ret = "218-APH's Socorro por Gravidade"
            Case eDecisoes.rAPHsPorDecisaoDestino
                ret = "219-APH's Socorro por Decisão de Destino"
            Case eDecisoes.rAPHsPorDestino
                ret = "220-APH's Socorro por Destino"
            Case eDecisoes.rAPHsPorTipoCliente
                ret = "223-APH's por Tipo de Cliente"
            Case eDecisoes.rTodasRegulacoes
                ret = "224-Todas as Regulações"
            Case eDecisoes.rSocorroPorDecisaoEHora
                ret = "226-Regulações Socorro por Tipo de Decisão e Hora"
            Case eDecisoes.rMediaAcionamento
                ret = "510-Tempo Médio Acionamento"
            Case eDecisoes.rMediaPartida
                ret = "511-Tempo Médio Partida"
            Case eDecisoes.rMediaLocal
                ret = "512-Tempo Médio Chegada no Local"
            Case eDecisoes.rMediaDeslocamentoPorFaixa
                ret = "513-Chegada no Local por Faixa"
            Case eDecisoes.rMediaTempoTotalMissao
                ret = "514-Tempo Médio Total da Missão"
            Case eDecisoes.rMissoesPorIncidenteLocalTransporte
                ret = "411-Missões Transporte por Incidente Local"
            Case eDecisoes.rAPHsPorTipoTransporte
                ret = "412-APH's Transporte por Tipo"
            Case eDecisoes.rAPHsPorMotivoTransporte
                ret = "413-APH's Transporte por Motivo"
            Case eDecisoes.rAPHsPorCausaAfeccaoTransporte
                ret = "415-APH's Transporte por Causa e Afecção"
            Case eDecisoes.rMissoesPorDemandadaTransporte
                ret = "416-Missões Transporte Demandadas"
            Case eDecisoes.rMissoesPorDestinoTransporte
                ret = "417-Missões Transporte por Destino"
            Case eDecisoes.rMissoesPorTipoClienteTransporte
                ret = "418-Missões Transporte por Tipo de Cliente"
            Case eDecisoes.rMediaTempoTotalMissaoTransporte
                ret = "515-Tempo Médio Total da Missão"
            Case eDecisoes.rMediaResposta
                ret = "516-Tempo Médio Resposta"
            Case eDecisoes.rBPASCNES
                ret = "600-BPA SCNES"
            Case eDecisoes.rProducaoMedicosReguladores
                ret = "601-Produção Médicos Reguladores"
            Case eDecisoes.rChamadosSAPHUS
                ret = "602-Chamados SAPH US"
            Case eDecisoes.rMapasEpidemiologicos
                ret = "901-Mapa Epidemiológico"
        End Select
        Return ret


    End Function
    ''' <summary>
    ''' Mostra o valor do enumerador segundo o texto passado por parâmetro
    ''' </summary>
    ''' <param name="Valor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Texto2Valor(ByVal Valor As String) As Enumeradores.eDecisoes
        ' ret is never assigned for text that matches no Case, so it keeps the zero value of
        ' eDecisoes. Callers cannot tell that apart from a real member whose value is zero.
        Dim ret As eDecisoes

        ' The whole string is compared. Any other spelling, spacing or accent falls through, and
        ' so does letter case unless the project sets Option Compare Text. For example,
        ' "210-Regulações Socorro por Tipo de Decisão" gives dcRegulacoesPorTipoDecisao, which
        ' ExecutaRelatorio then sends to CarregaDTReport210.
        Select Case Valor
            Case "101-Ligações Recebidas Por Classificação"
                ret = eDecisoes.dcLigacoesRecebidasClassificacao
            Case "102-Ligações Recebidas Por Hora e Ramal"
                ret = eDecisoes.dcLigacoesRecebidasHoraRamal
            Case "103-Ligações Recebidas Por Hora Perfil Tarm"
                ret = eDecisoes.dcLigacoesRecebidasPerfilTarm
            Case "104-Ligações Recebidas Tempo Médio Tarm"
                ret = eDecisoes.dcLigacoesRecebidasTempoMedioTarm
            ' The trailing space after "MR" is part of the key, matching the list texts for 105.
            ' Trimming it here or there alone breaks the conversion.
            Case "105-Ligações Recebidas Tempo Médio MR "
                ret = eDecisoes.dcLigacoesRecebidasTempoMedioMR
            Case "106-Ligações Recebidas Tempo Espera Fila Regulação"
                ret = eDecisoes.dctempoEspera
            Case "107-Ligações Recebidas Por Hora Perfil MR"
                ret = eDecisoes.dcLigacoesRecebidasMRHora
            Case "108-Ligações recebidas - tempo médio espera por hora perfil TARM"
                ret = eDecisoes.dcTempoMedioEsperaLigacoesPorHoraTarm
            Case "210-Regulações Socorro por Tipo de Decisão"
                ret = eDecisoes.dcRegulacoesPorTipoDecisao
            Case "221-Regulações por Observações Classificadas"
                ret = eDecisoes.dcRegulacoesPorObservacao
            Case "410-Regulações Transporte por Tipo de Decisão"
                ret = eDecisoes.dcRegulacoesTranporte
            Case "211-Missões Socorro por Incidente Local"
                ret = eDecisoes.rMissoesPorIncidenteLocal
            Case "212-Missões Socorro Demandadas"
                ret = eDecisoes.rMissoesPorDemandada
            Case "213-Missões Socorro Demandadas em Apoio"
                ret = eDecisoes.rMissoesPorApoio
            Case "225-Missões Socorro Demandadas e em Apoio"
                ret = eDecisoes.rMissoesPorDemandadaEApoio
            Case "215-APH's Socorro por Tipo e Afecção"
                ret = eDecisoes.rAPHsPorTipoAfeccao
            Case "216-APH's Socorro por Tipo, Afecção e Sexo"
                ret = eDecisoes.rAPHsPorTipoAfeccaoSexo
            Case "217-APH's Socorro por Tipo, Afecção e Faixa Etária"
                ret = eDecisoes.rAPHsPorTipoAfeccaoFaixaEtaria
            Case "218-APH's Socorro por Gravidade"
                ret = eDecisoes.rAPHsPorGravidade
            Case "219-APH's Socorro por Decisão de Destino"
                ret = eDecisoes.rAPHsPorDecisaoDestino
            Case "220-APH's Socorro por Destino"
                ret = eDecisoes.rAPHsPorDestino
            Case "222-APH's Socorro por Origem"
                ret = eDecisoes.rAPHsPorOrigem
            Case "223-APH's por Tipo de Cliente"
                ret = eDecisoes.rAPHsPorTipoCliente
            Case "224-Todas as Regulações"
                ret = eDecisoes.rTodasRegulacoes
            Case "226-Regulações Socorro por Tipo de Decisão e Hora"
                ret = eDecisoes.rSocorroPorDecisaoEHora
            Case "510-Tempo Médio Acionamento"
                ret = eDecisoes.rMediaAcionamento
            Case "511-Tempo Médio Partida"
                ret = eDecisoes.rMediaPartida
            Case "512-Tempo Médio Chegada no Local"
                ret = eDecisoes.rMediaLocal
            Case "513-Chegada no Local por Faixa"
                ret = eDecisoes.rMediaDeslocamentoPorFaixa
            Case "514-Tempo Médio Total da Missão"
                ret = eDecisoes.rMediaTempoTotalMissao
            Case "411-Missões Transporte por Incidente Local"
                ret = eDecisoes.rMissoesPorIncidenteLocalTransporte
            Case "412-APH's Transporte por Tipo"
                ret = eDecisoes.rAPHsPorTipoTransporte
            Case "413-APH's Transporte por Motivo"
                ret = eDecisoes.rAPHsPorMotivoTransporte
            Case "415-APH's Transporte por Causa e Afecção"
                ret = eDecisoes.rAPHsPorCausaAfeccaoTransporte
            Case "416-Missões Transporte Demandadas"
                ret = eDecisoes.rMissoesPorDemandadaTransporte
            Case "417-Missões Transporte por Destino"
                ret = eDecisoes.rMissoesPorDestinoTransporte
            Case "418-Missões Transporte por Tipo de Cliente"
                ret = eDecisoes.rMissoesPorTipoClienteTransporte
            Case "515-Tempo Médio Total da Missão"
                ret = eDecisoes.rMediaTempoTotalMissaoTransporte
            Case "516-Tempo Médio Resposta"
                ret = eDecisoes.rMediaResposta
            Case "600-BPA SCNES"
                ret = eDecisoes.rBPASCNES
            Case "601-Produção Médicos Reguladores"
                ret = eDecisoes.rProducaoMedicosReguladores
            Case "602-Chamados SAPH US"
                ret = eDecisoes.rChamadosSAPHUS
            Case "901-Mapa Epidemiológico"
                ret = eDecisoes.rMapasEpidemiologicos
        End Select
        Return ret

    End Function

    ''' <summary>
    ''' Executa os relatórios
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="oRelatorio"></param>
    ''' <returns>
    ''' Retorna um DataTable com os dados do relatório
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function ExecutaRelatorio(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Dim oDados As DataTable

        ' oDados stays Nothing for any Tipo without a Case below, so callers must handle a Nothing
        ' result. Tipo values 224, 225, 226, 602 and 901 have no Case here and are loaded only
        ' through their own CarregaDTReport functions.
        oDados = Nothing

        ' Only oRelatorio.Tipo chooses the query, and Filtro and oRelatorio reach the data layer
        ' unchanged. oRelatorio must not be Nothing, or reading Tipo throws
        ' NullReferenceException.
        Select Case oRelatorio.Tipo
            Case eDecisoes.dcLigacoesRecebidasClassificacao
                oDados = DBReports.CarregaDTReport101(Filtro, oRelatorio)
            Case eDecisoes.dcLigacoesRecebidasHoraRamal
                oDados = DBReports.CarregaDTReport102(Filtro, oRelatorio)
            Case eDecisoes.dcLigacoesRecebidasPerfilTarm
                oDados = DBReports.CarregaDTReport103(Filtro, oRelatorio)
            Case eDecisoes.dcLigacoesRecebidasTempoMedioTarm
                oDados = DBReports.CarregaDTReport104(Filtro, oRelatorio)
            Case eDecisoes.dcLigacoesRecebidasTempoMedioMR
                oDados = DBReports.CarregaDTReport105(Filtro, oRelatorio)
            Case eDecisoes.dctempoEspera
                oDados = DBReports.CarregaDTReport106(Filtro, oRelatorio)
            Case eDecisoes.dcLigacoesRecebidasMRHora
                oDados = DBReports.CarregaDTReport107(Filtro, oRelatorio)
            Case eDecisoes.dcTempoMedioEsperaLigacoesPorHoraTarm
                oDados = DBReports.CarregaDTReport108(Filtro, oRelatorio)
            Case eDecisoes.dcRegulacoesPorTipoDecisao
                oDados = DBReports.CarregaDTReport210(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorIncidenteLocal
                oDados = DBReports.CarregaDTReport211(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorDemandada
                oDados = DBReports.CarregaDTReport212(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorApoio
                oDados = DBReports.CarregaDTReport213(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorTipoAfeccao
                oDados = DBReports.CarregaDTReport215(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorTipoAfeccaoSexo
                oDados = DBReports.CarregaDTReport216(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorTipoAfeccaoFaixaEtaria
                oDados = DBReports.CarregaDTReport217(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorGravidade
                oDados = DBReports.CarregaDTReport218(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorDecisaoDestino
                oDados = DBReports.CarregaDTReport219(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorDestino
                oDados = DBReports.CarregaDTReport220(Filtro, oRelatorio)
            Case eDecisoes.dcRegulacoesPorObservacao
                oDados = DBReports.CarregaDTReport221(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorOrigem
                oDados = DBReports.CarregaDTReport222(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorTipoCliente
                oDados = DBReports.CarregaDTReport223(Filtro, oRelatorio)
            ' This case is written as the number 227, not as an enum member, so it is compared
            ' with Tipo's underlying value. Renumbering eDecisoes will not move this case along
            ' with it.
            Case 227
                oDados = DBReports.CarregaDTReport227(Filtro, oRelatorio)
            Case eDecisoes.rMediaAcionamento
                oDados = DBReports.CarregaDTReport510(Filtro, oRelatorio)
            Case eDecisoes.rMediaPartida
                oDados = DBReports.CarregaDTReport511(Filtro, oRelatorio)
            Case eDecisoes.rMediaLocal
                oDados = DBReports.CarregaDTReport512(Filtro, oRelatorio)
            Case eDecisoes.rMediaDeslocamentoPorFaixa
                oDados = DBReports.CarregaDTReport513(Filtro, oRelatorio)
            Case eDecisoes.rMediaTempoTotalMissao
                oDados = DBReports.CarregaDTReport514(Filtro, oRelatorio)
            Case eDecisoes.rMediaTempoTotalMissaoTransporte
                oDados = DBReports.CarregaDTReport515(Filtro, oRelatorio)
            Case eDecisoes.rMediaResposta
                oDados = DBReports.CarregaDTReport516(Filtro, oRelatorio)
            Case eDecisoes.dcRegulacoesTranporte
                oDados = DBReports.CarregaDTReport410(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorIncidenteLocalTransporte
                oDados = DBReports.CarregaDTReport411(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorTipoTransporte
                oDados = DBReports.CarregaDTReport412(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorMotivoTransporte
                oDados = DBReports.CarregaDTReport413(Filtro, oRelatorio)
            Case eDecisoes.rAPHsPorCausaAfeccaoTransporte
                oDados = DBReports.CarregaDTReport415(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorDemandadaTransporte
                oDados = DBReports.CarregaDTReport416(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorDestinoTransporte
                oDados = DBReports.CarregaDTReport417(Filtro, oRelatorio)
            Case eDecisoes.rMissoesPorTipoClienteTransporte
                oDados = DBReports.CarregaDTReport418(Filtro, oRelatorio)
            Case eDecisoes.rBPASCNES
                oDados = DBReports.CarregaDTReport600(Filtro, oRelatorio)
            Case eDecisoes.rProducaoMedicosReguladores
                oDados = DBReports.CarregaDTReport601(Filtro, oRelatorio)
        End Select
        Return oDados


    End Function
    ''' <summary>
    ''' Esta funçao serve para verificar se a consulta é feita em O2 para O3
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="oRelatorio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaDTVerificaMigracao(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        ' Forwards straight to the data layer, with the same arguments and result.
        Return DBReports.CarregaDTVerificaMigracao(Filtro, oRelatorio)
    End Function

    ''' <summary>
    ''' Each CarregaDTReport function forwards its arguments unchanged to the DBReports function of
    ''' the same number and returns its table. This lets a caller load one report directly without
    ''' going through ExecutaRelatorio.
    ''' </summary>
    Public Shared Function CarregaDTReport101(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport101(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport102(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport102(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport103(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport103(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport104(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport104(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport105(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport105(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport106(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport106(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport107(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport107(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport108(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport108(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport210(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport210(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport211(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport211(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport212(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport212(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport213(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport213(Filtro, oRelatorio)
    End Function

    ''' <summary>
    ''' 214 appears in no list, in neither conversion function, and in no ExecutaRelatorio case.
    ''' This function is its only entry point in this class.
    ''' </summary>
    Public Shared Function CarregaDTReport214(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport214(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport215(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport215(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport216(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport216(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport217(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport217(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport218(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport218(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport219(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport219(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport220(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport220(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport221(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport221(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport222(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport222(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport223(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport223(Filtro, oRelatorio)
    End Function

    ''' <summary>
    ''' ExecutaRelatorio has no Case for 224, 225 or 226, so within this class these three load only
    ''' through their own functions.
    ''' </summary>
    Public Shared Function CarregaDTReport224(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport224(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport225(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport225(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport226(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport226(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' 227 is also reached from ExecutaRelatorio by its numeric case, so both paths call the same
    ''' DBReports function.
    ''' </summary>
    Public Shared Function CarregaDTReport227(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport227(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport410(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport410(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport411(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport411(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport412(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport412(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport413(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport413(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' 414 has no list item, title or dispatch case here and is loaded only through this function.
    ''' </summary>
    Public Shared Function CarregaDTReport414(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport414(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport415(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport415(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport416(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport416(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport417(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport417(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport418(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport418(Filtro, oRelatorio)
    End Function

    Public Shared Function CarregaDTReport510(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport510(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport511(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport511(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport512(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport512(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport513(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport513(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport514(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport514(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport515(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport515(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport516(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport516(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport600(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport600(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' This is the only loader here that takes the filter alone, without a Relatorio.
    ''' </summary>
    Public Shared Function CarregaBuscaCNES(ByVal Filtro As FiltroReports) As DataTable
        Return DBReports.CarregaBuscaCNES(Filtro)
    End Function
    Public Shared Function CarregaDTReport601(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport601(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport901(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport901(Filtro, oRelatorio)
    End Function
    Public Shared Function CarregaDTReport602(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport602(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' 902 has no list item, title or enum case in this class and is loaded only through this
    ''' function.
    ''' </summary>
    Public Shared Function CarregaDTReport902(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport902(Filtro, oRelatorio)
    End Function

End Class
