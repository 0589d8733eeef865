' Keeps the catalogue of reports that a user can pick, converts between each report's numbered
' title and its eReports value, and sends report requests to the DBReports loaders. The
' CarregaLista methods fill a list control with items that pair a title such as "101-…" with its
' code. Texto2Valor turns a chosen title into an eReports value, and Valor2Texto does the reverse.
' ExecutaRelatorio reads the eReports value from Relatorio.Tipo and calls the matching DBReports
' loader, which returns a DataTable. The CarregaDT wrappers let a caller reach a single loader
' directly. The only state is one shared DataTable behind CallRelatorio.
Imports System.Data
Imports SAPHPBO
Imports SAPHPBO.Enumeradores

''' <summary>
'''  Classe que contém os procedimentos relacionados a conexão com o banco de dados,
''' para carga dos Relatórios.
''' </summary>
Public Class BOReports
    ''' <summary>
    ''' The one piece of state in the class. Because it is Shared, every caller in the process reads
    ''' and writes the same DataTable.
    ''' </summary>
    Private Shared _callRelatorio As DataTable

    ''' <summary>
    ''' A Shared property that takes a parameter, so callers write it with an argument, for example
    ''' BOReports.CallRelatorio(filtro) = tabela. The getter and setter both use the single field
    ''' above.
    ''' </summary>
    Public Shared Property CallRelatorio(ByVal consulta As FiltroReports) As DataTable
        Get
            ' Returns whatever DataTable was last stored, or Nothing if no value has been set yet.
            Return _callRelatorio
        End Get
        Set(ByVal value As DataTable)
            ' Replaces the stored table for all callers. The previous reference is simply dropped.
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
        ' becomes an eReports value. Items appear in the order they are added.
        oList.Items.Add(New SyleNia.ListItem("101-Ligações Recebidas Por Classificação", 101))
        oList.Items.Add(New SyleNia.ListItem("102-Ligações Recebidas Por Hora e Ramal", 102))
        oList.Items.Add(New SyleNia.ListItem("103-Ligações Recebidas Por Hora Perfil Tarm", 103))
        oList.Items.Add(New SyleNia.ListItem("104-Ligações Recebidas Tempo Médio Tarm", 104))
        ' The title is written with a lowercase "recebidas" and "tempo médio". The Case in
        ' Texto2Valor spells it the same way, so changing the capitalisation here alone would
        ' break the conversion back to an eReports value.
        oList.Items.Add(New SyleNia.ListItem("108-Ligações recebidas - tempo médio espera por hora perfil TARM", 108))

    End Sub
    ''' <summary>
    ''' Carrega os Relatórios da Regulação
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaRegulacoes(ByRef oList)
        ' Fills the list with eight regulation-related entries. They are not in numeric order: 105
        ' to 107 come first, then 210, 221, 224, 226 and 410. Clearing first lets the list be
        ' refilled without duplicate entries.
        oList.Items.Clear()
        ' The title ends with a space after "MR". The same text, trailing space included, appears
        ' in Valor2Texto and Texto2Valor, so all three copies must be kept identical.
        oList.Items.Add(New SyleNia.ListItem("105-Ligações Recebidas Tempo Médio MR ", 105))
        oList.Items.Add(New SyleNia.ListItem("106-Ligações Recebidas Tempo Espera Fila Regulação", 106))
        oList.Items.Add(New SyleNia.ListItem("107-Ligações Recebidas Por Hora Perfil MR", 107))
        oList.Items.Add(New SyleNia.ListItem("210-Regulações Socorro por Tipo de Decisão", 210))
        oList.Items.Add(New SyleNia.ListItem("221-Regulações por Observações Classificadas", 221))
        ' This entry and the 226 entry have titles in Valor2Texto and Texto2Valor, so a selection
        ' of either one converts to an eReports value like the others.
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
        ' Builds a seventeen-entry list in three groups, separated by blank lines: rescue missions
        ' (211–225), APH rescue breakdowns (215–223) and mission timing (510–516).
        oList.Items.Clear()


        ' Entry 225 is listed right after 213 because it joins the demanded missions (212) and
        ' support missions (213) into one entry.
        oList.Items.Add(New SyleNia.ListItem("211-Missões Socorro por Incidente Local", 211))
        oList.Items.Add(New SyleNia.ListItem("212-Missões Socorro Demandadas", 212))
        oList.Items.Add(New SyleNia.ListItem("213-Missões Socorro Demandadas em Apoio", 213))
        oList.Items.Add(New SyleNia.ListItem("225-Missões Socorro Demandadas e em Apoio", 225))

        ' Entry 222, "APH's Socorro por Origem", is not in this group. It appears only in the full
        ' CarregaLista.
        oList.Items.Add(New SyleNia.ListItem("215-APH's Socorro por Tipo e Afecção", 215))
        oList.Items.Add(New SyleNia.ListItem("216-APH's Socorro por Tipo, Afecção e Sexo", 216))
        oList.Items.Add(New SyleNia.ListItem("217-APH's Socorro por Tipo, Afecção e Faixa Etária", 217))
        oList.Items.Add(New SyleNia.ListItem("218-APH's Socorro por Gravidade", 218))
        oList.Items.Add(New SyleNia.ListItem("219-APH's Socorro por Decisão de Destino", 219))
        oList.Items.Add(New SyleNia.ListItem("220-APH's Socorro por Destino", 220))
        oList.Items.Add(New SyleNia.ListItem("223-APH's por Tipo de Cliente", 223))

        ' The timing group skips 515, which is offered in the secondary list instead, and keeps
        ' 516.
        oList.Items.Add(New SyleNia.ListItem("510-Tempo Médio Acionamento", 510))
        oList.Items.Add(New SyleNia.ListItem("511-Tempo Médio Partida", 511))
        oList.Items.Add(New SyleNia.ListItem("512-Tempo Médio Chegada no Local", 512))
        oList.Items.Add(New SyleNia.ListItem("513-Chegada no Local por Faixa", 513))
        oList.Items.Add(New SyleNia.ListItem("514-Tempo Médio Total da Missão", 514))
        ' 516 also appears in CarregaListaAPHsSecundarios with the same title and value, so both
        ' lists lead to the same eReports member.
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))

    End Sub
    ''' <summary>
    ''' Carrega os Relatórios da Missão APH's Secundários
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaListaAPHsSecundarios(ByRef oList)
        ' Builds a nine-entry list: transport missions and APHs (411–418), then the transport
        ' total-time and response-time entries.
        oList.Items.Clear()

        ' The transport codes skip 414. No title anywhere in this class carries that number, so
        ' the CarregaDTReport414 wrapper can be reached only by a direct call.
        oList.Items.Add(New SyleNia.ListItem("411-Missões Transporte por Incidente Local", 411))
        oList.Items.Add(New SyleNia.ListItem("412-APH's Transporte por Tipo", 412))
        oList.Items.Add(New SyleNia.ListItem("413-APH's Transporte por Motivo", 413))
        oList.Items.Add(New SyleNia.ListItem("415-APH's Transporte por Causa e Afecção", 415))
        oList.Items.Add(New SyleNia.ListItem("416-Missões Transporte Demandadas", 416))
        oList.Items.Add(New SyleNia.ListItem("417-Missões Transporte por Destino", 417))
        oList.Items.Add(New SyleNia.ListItem("418-Missões Transporte por Tipo de Cliente", 418))

        ' After the numeric prefix, this title reads the same as the 514 entry ("Tempo Médio Total
        ' da Missão"). Only the "515-" versus "514-" prefix lets Texto2Valor tell the transport
        ' total apart from the rescue total.
        oList.Items.Add(New SyleNia.ListItem("515-Tempo Médio Total da Missão", 515))
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))

    End Sub
    ''' <summary>
    ''' Carrega todos os Relatórios
    ''' </summary>
    ''' <param name="oList"></param>
    ''' <remarks></remarks>
    Public Shared Sub CarregaLista(ByRef oList)
        ' Builds the full 41-entry catalogue. It holds every title from the four category lists
        ' once (516 included only once), plus 222, 602 and 901, which no category list offers.
        ' Titles 600 and 601 exist in Valor2Texto but are not added here.
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem("101-Ligações Recebidas Por Classificação", 101))
        oList.Items.Add(New SyleNia.ListItem("102-Ligações Recebidas Por Hora e Ramal", 102))
        oList.Items.Add(New SyleNia.ListItem("103-Ligações Recebidas Por Hora Perfil Tarm", 103))
        oList.Items.Add(New SyleNia.ListItem("104-Ligações Recebidas Tempo Médio Tarm", 104))
        oList.Items.Add(New SyleNia.ListItem("105-Ligações Recebidas Tempo Médio MR ", 105))
        oList.Items.Add(New SyleNia.ListItem("106-Ligações Recebidas Tempo Espera Fila Regulação", 106))
        oList.Items.Add(New SyleNia.ListItem("107-Ligações Recebidas Por Hora Perfil MR", 107))
        oList.Items.Add(New SyleNia.ListItem("108-Ligações recebidas - tempo médio espera por hora perfil TARM", 108))
        oList.Items.Add(New SyleNia.ListItem("210-Regulações Socorro por Tipo de Decisão", 210))
        ' 226 is placed right after 210 rather than in numeric order, so it sits next to the other
        ' rescue-by-decision entry. Items appear in the order they are added.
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
        ' 224 is placed after the APH entries instead of with the other 22x regulation codes.
        ' Moving it changes only the display order, not the mapping.
        oList.Items.Add(New SyleNia.ListItem("224-Todas as Regulações", 224))
        oList.Items.Add(New SyleNia.ListItem("510-Tempo Médio Acionamento", 510))
        oList.Items.Add(New SyleNia.ListItem("511-Tempo Médio Partida", 511))
        oList.Items.Add(New SyleNia.ListItem("512-Tempo Médio Chegada no Local", 512))
        oList.Items.Add(New SyleNia.ListItem("513-Chegada no Local por Faixa", 513))
        oList.Items.Add(New SyleNia.ListItem("514-Tempo Médio Total da Missão", 514))

        ' The transport block starts here, after the timing entries 510–514, so 515 and 516 follow
        ' the transport codes rather than 514.
        oList.Items.Add(New SyleNia.ListItem("411-Missões Transporte por Incidente Local", 411))
        oList.Items.Add(New SyleNia.ListItem("412-APH's Transporte por Tipo", 412))
        oList.Items.Add(New SyleNia.ListItem("413-APH's Transporte por Motivo", 413))
        oList.Items.Add(New SyleNia.ListItem("415-APH's Transporte por Causa e Afecção", 415))
        oList.Items.Add(New SyleNia.ListItem("416-Missões Transporte Demandadas", 416))
        oList.Items.Add(New SyleNia.ListItem("417-Missões Transporte por Destino", 417))
        oList.Items.Add(New SyleNia.ListItem("418-Missões Transporte por Tipo de Cliente", 418))
        oList.Items.Add(New SyleNia.ListItem("515-Tempo Médio Total da Missão", 515))
        oList.Items.Add(New SyleNia.ListItem("516-Tempo Médio Resposta", 516))
        ' These two entries exist only in this full list. Their titles match the Valor2Texto and
        ' Texto2Valor cases for CHAMADOS_SAPH_US and MAPA_EPIDEMIOLOGICO.
        oList.Items.Add(New SyleNia.ListItem("602-Chamados SAPH US", 602))
        oList.Items.Add(New SyleNia.ListItem("901-Mapa Epidemiológico", 901))


    End Sub
    ''' <summary>
    ''' Mostra a descrição do enumerador segundo o valor passado por parâmetro
    ''' </summary>
    ''' <param name="Valor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Valor2Texto(ByVal Valor As eReports) As String
        ' Starts as an empty string, so any eReports value that has no Case below is returned as
        ' String.Empty rather than raising an error. Callers that show the result should allow for
        ' an empty title.
        Dim ret As String = String.Empty

        ' Matches on the enum member's value. Each title here must equal, character for character,
        ' the title used in the list methods and in Texto2Valor, so that
        ' Texto2Valor(Valor2Texto(x)) gives back x.
        Select Case Valor
            Case eReports.LIGACOES_Recebidas_Por_Classificacao
                ' For example, LIGACOES_Recebidas_Por_Classificacao gives "101-Ligações Recebidas
                ' Por Classificação". That is the text of the first item in
                ' CarregaListaSolicitacoes and CarregaLista.
                ret = "101-Ligações Recebidas Por Classificação"
            Case eReports.LIGACOES_Recebidas_Por_Hora_Ramal
                ret = "102-Ligações Recebidas Por Hora e Ramal"
            Case eReports.LIGACOES_Recebidas_Por_Hora_Perfil_Tarm
                ret = "103-Ligações Recebidas Por Hora Perfil Tarm"
            Case eReports.LIGACOES_Tempo_Medio_Tarm
                ret = "104-Ligações Recebidas Tempo Médio Tarm"
            Case eReports.LIGACOES_Tempo_Medio_MR
                ' Keeps the trailing space after "MR" so the text matches the list item and the
                ' Case in Texto2Valor exactly.
                ret = "105-Ligações Recebidas Tempo Médio MR "
            Case eReports.LIGACOES_Tempo_Espera_Fila_Regulacao
                ret = "106-Ligações Recebidas Tempo Espera Fila Regulação"
            Case eReports.LIGACOES_Recebidas_Por_Hora_Perfil_MR
                ret = "107-Ligações Recebidas Por Hora Perfil MR"
            Case eReports.LIGACOES_Recebidas_Tempo_Medio_Hora_Tarm
                ' Keeps the lowercase spelling used by the list item, so the round trip through
                ' Texto2Valor still matches.
                ret = "108-Ligações recebidas - tempo médio espera por hora perfil TARM"
            Case eReports.SOCORRO_TIPO_DECISAO
                ret = "210-Regulações Socorro por Tipo de Decisão"
            Case eReports.REGULACOES_OBSERVACOES_CLASSIFICADAS
                ret = "221-Regulações por Observações Classificadas"
            Case eReports.TRANSPORTE_TIPO_DECISAO
                ret = "410-Regulações Transporte por Tipo de Decisão"
            Case eReports.SOCORRO_INCIDENTE_LOCAL
                ret = "211-Missões Socorro por Incidente Local"
            Case eReports.SOCORRO_MISSOES_DEMANDADAS
                ret = "212-Missões Socorro Demandadas"
            Case eReports.SOCORRO_MISSOES_EM_APOIO
                ret = "213-Missões Socorro Demandadas em Apoio"
            Case eReports.SOCORRO_MISSOES_DEMANDADAS_E_APOIO
                ret = "225-Missões Socorro Demandadas e em Apoio"
            Case eReports.SOCORRO_CAUSA_TS_E_AFECCAO
                ret = "215-APH's Socorro por Tipo e Afecção"
            Case eReports.SOCORRO_CAUSA_TS_E_AFECCAO_SEXO
                ret = "216-APH's Socorro por Tipo, Afecção e Sexo"
            Case eReports.SOCORRO_CAUSA_IDADE
                ret = "217-APH's Socorro por Tipo, Afecção e Faixa Etária"
            Case eReports.SOCORRO_GRAVIDADE
                ret = "218-APH's Socorro por Gravidade"
            Case eReports.SOCORRO_DECISAO_DESTINO_PACIENTES
                ret = "219-APH's Socorro por Decisão de Destino"
            Case eReports.SOCORRO_DESTINO_PACIENTES
                ret = "220-APH's Socorro por Destino"
            Case eReports.SOCORRO_POR_TIPO_CLIENTE
                ret = "223-APH's por Tipo de Cliente"
            Case eReports.SOCORRO_TODAS_REGULACOES
                ret = "224-Todas as Regulações"
            Case eReports.SOCORRO_TIPO_DECISAO_HORA
                ret = "226-Regulações Socorro por Tipo de Decisão e Hora"
            Case eReports.MISSOES_TEMPO_MEDIO_ACIONAMENTO
                ret = "510-Tempo Médio Acionamento"
            Case eReports.MISSOES_TEMPO_MEDIO_PARTIDA
                ret = "511-Tempo Médio Partida"
            Case eReports.MISSOES_TEMPO_MEDIO_CHEGADA_LOCAL
                ret = "512-Tempo Médio Chegada no Local"
            Case eReports.MISSOES_TEMPO_MEDIO_NO_DESTINO
                ' The text for MISSOES_TEMPO_MEDIO_NO_DESTINO reads "Chegada no Local por Faixa".
                ' The lists and Texto2Valor match on this text, not on the member name.
                ret = "513-Chegada no Local por Faixa"
            Case eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_SOCORRO
                ' 514 and 515 differ only in their prefix. The rescue total uses "514-".
                ret = "514-Tempo Médio Total da Missão"
            Case eReports.TRANSPORTE_INCIDENTE_LOCAL
                ret = "411-Missões Transporte por Incidente Local"
            Case eReports.TRANSPORTE_TIPO_TRANSPORTE
                ret = "412-APH's Transporte por Tipo"
            Case eReports.TRANSPORTE_MOTIVO_TRANSPORTE
                ret = "413-APH's Transporte por Motivo"
            Case eReports.TRANSPORTE_CAUSA_TS_E_AFECCAO
                ret = "415-APH's Transporte por Causa e Afecção"
            Case eReports.TRANSPORTE_MISSOES_DEMANDADAS
                ret = "416-Missões Transporte Demandadas"
            Case eReports.TRANSPORTE_MISSOES_PORDESTINO
                ret = "417-Missões Transporte por Destino"
            Case eReports.TRANSPORTE_POR_TIPO_CLIENTE
                ret = "418-Missões Transporte por Tipo de Cliente"
            Case eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_TRANSPORTE
                ' The transport total uses "515-". Apart from the prefix it is the same text as
                ' the 514 title above.
                ret = "515-Tempo Médio Total da Missão"
            Case eReports.MISSOES_TEMPO_MEDIO_RESPOSTA
                ret = "516-Tempo Médio Resposta"
            Case eReports.RELATORIO_SCNES
                ' 600 and 601 get titles here even though no list method adds them. Texto2Valor
                ' still maps these titles back to RELATORIO_SCNES and PRODUCAO_MR.
                ret = "600-BPA SCNES"
            Case eReports.PRODUCAO_MR
                ret = "601-Produção Médicos Reguladores"
            Case eReports.CHAMADOS_SAPH_US
                ret = "602-Chamados SAPH US"
            Case eReports.MAPA_EPIDEMIOLOGICO
                ret = "901-Mapa Epidemiológico"
        End Select
        ' Returns the matched title, or String.Empty when no Case matched.
        Return ret


    End Function
    ''' <summary>
    ''' Mostra o valor do enumerador segundo o texto passado por parâmetro
    ''' </summary>
    ''' <param name="Valor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eReports
        ' ret is never assigned for text that matches no Case, so it keeps the zero value of
        ' eReports. Callers cannot tell that apart from a real member whose value is zero.
        Dim ret As eReports

        ' A string Select Case compares the whole text. Under the default Option Compare Binary,
        ' that comparison is case- and accent-sensitive, so "108-Ligações Recebidas…" with a
        ' capital R would not match the 108 Case.
        Select Case Valor
            Case "101-Ligações Recebidas Por Classificação"
                ret = eReports.LIGACOES_Recebidas_Por_Classificacao
            Case "102-Ligações Recebidas Por Hora e Ramal"
                ret = eReports.LIGACOES_Recebidas_Por_Hora_Ramal
            Case "103-Ligações Recebidas Por Hora Perfil Tarm"
                ret = eReports.LIGACOES_Recebidas_Por_Hora_Perfil_Tarm
            Case "104-Ligações Recebidas Tempo Médio Tarm"
                ret = eReports.LIGACOES_Tempo_Medio_Tarm
            ' Matches only when the trailing space after "MR" is present, as in the list item.
            Case "105-Ligações Recebidas Tempo Médio MR "
                ret = eReports.LIGACOES_Tempo_Medio_MR
            Case "106-Ligações Recebidas Tempo Espera Fila Regulação"
                ret = eReports.LIGACOES_Tempo_Espera_Fila_Regulacao
            Case "107-Ligações Recebidas Por Hora Perfil MR"
                ret = eReports.LIGACOES_Recebidas_Por_Hora_Perfil_MR
            Case "108-Ligações recebidas - tempo médio espera por hora perfil TARM"
                ret = eReports.LIGACOES_Recebidas_Tempo_Medio_Hora_Tarm
            Case "210-Regulações Socorro por Tipo de Decisão"
                ret = eReports.SOCORRO_TIPO_DECISAO
            Case "221-Regulações por Observações Classificadas"
                ret = eReports.REGULACOES_OBSERVACOES_CLASSIFICADAS
            Case "410-Regulações Transporte por Tipo de Decisão"
                ret = eReports.TRANSPORTE_TIPO_DECISAO
            Case "211-Missões Socorro por Incidente Local"
                ret = eReports.SOCORRO_INCIDENTE_LOCAL
            Case "212-Missões Socorro Demandadas"
                ret = eReports.SOCORRO_MISSOES_DEMANDADAS
            Case "213-Missões Socorro Demandadas em Apoio"
                ret = eReports.SOCORRO_MISSOES_EM_APOIO
            Case "225-Missões Socorro Demandadas e em Apoio"
                ret = eReports.SOCORRO_MISSOES_DEMANDADAS_E_APOIO
            Case "215-APH's Socorro por Tipo e Afecção"
                ret = eReports.SOCORRO_CAUSA_TS_E_AFECCAO
            Case "216-APH's Socorro por Tipo, Afecção e Sexo"
                ret = eReports.SOCORRO_CAUSA_TS_E_AFECCAO_SEXO
            Case "217-APH's Socorro por Tipo, Afecção e Faixa Etária"
                ret = eReports.SOCORRO_CAUSA_IDADE
            Case "218-APH's Socorro por Gravidade"
                ret = eReports.SOCORRO_GRAVIDADE
            Case "219-APH's Socorro por Decisão de Destino"
                ret = eReports.SOCORRO_DECISAO_DESTINO_PACIENTES
            Case "220-APH's Socorro por Destino"
                ret = eReports.SOCORRO_DESTINO_PACIENTES
            ' This Case maps the 222 title, which only CarregaLista offers, to
            ' SOCORRO_ORIGEM_PACIENTES.
            Case "222-APH's Socorro por Origem"
                ret = eReports.SOCORRO_ORIGEM_PACIENTES
            Case "223-APH's por Tipo de Cliente"
                ret = eReports.SOCORRO_POR_TIPO_CLIENTE
            Case "224-Todas as Regulações"
                ret = eReports.SOCORRO_TODAS_REGULACOES
            Case "226-Regulações Socorro por Tipo de Decisão e Hora"
                ret = eReports.SOCORRO_TIPO_DECISAO_HORA
            Case "510-Tempo Médio Acionamento"
                ret = eReports.MISSOES_TEMPO_MEDIO_ACIONAMENTO
            Case "511-Tempo Médio Partida"
                ret = eReports.MISSOES_TEMPO_MEDIO_PARTIDA
            Case "512-Tempo Médio Chegada no Local"
                ret = eReports.MISSOES_TEMPO_MEDIO_CHEGADA_LOCAL
            Case "513-Chegada no Local por Faixa"
                ret = eReports.MISSOES_TEMPO_MEDIO_NO_DESTINO
            ' "514-Tempo Médio Total da Missão" resolves to the rescue total. The "515-" title
            ' further down resolves to the transport total.
            Case "514-Tempo Médio Total da Missão"
                ret = eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_SOCORRO
            Case "411-Missões Transporte por Incidente Local"
                ret = eReports.TRANSPORTE_INCIDENTE_LOCAL
            Case "412-APH's Transporte por Tipo"
                ret = eReports.TRANSPORTE_TIPO_TRANSPORTE
            Case "413-APH's Transporte por Motivo"
                ret = eReports.TRANSPORTE_MOTIVO_TRANSPORTE
            Case "415-APH's Transporte por Causa e Afecção"
                ret = eReports.TRANSPORTE_CAUSA_TS_E_AFECCAO
            Case "416-Missões Transporte Demandadas"
                ret = eReports.TRANSPORTE_MISSOES_DEMANDADAS
            Case "417-Missões Transporte por Destino"
                ret = eReports.TRANSPORTE_MISSOES_PORDESTINO
            Case "418-Missões Transporte por Tipo de Cliente"
                ret = eReports.TRANSPORTE_POR_TIPO_CLIENTE
            Case "515-Tempo Médio Total da Missão"
                ret = eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_TRANSPORTE
            Case "516-Tempo Médio Resposta"
                ret = eReports.MISSOES_TEMPO_MEDIO_RESPOSTA
            ' The 600 and 601 titles are accepted here even though no list shows them, so text
            ' built by Valor2Texto for those reports converts back.
            Case "600-BPA SCNES"
                ret = eReports.RELATORIO_SCNES
            Case "601-Produção Médicos Reguladores"
                ret = eReports.PRODUCAO_MR
            Case "602-Chamados SAPH US"
                ret = eReports.CHAMADOS_SAPH_US
            Case "901-Mapa Epidemiológico"
                ret = eReports.MAPA_EPIDEMIOLOGICO
        End Select
        ' Returns the matched member, or the default zero value of eReports when no Case matched.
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

        ' Starts as Nothing, so when Tipo matches no Case the method returns Nothing rather than
        ' an empty table, and callers must check before using the result.
        oDados = Nothing

        ' Reads Tipo from oRelatorio, so oRelatorio must not be Nothing, or this line throws a
        ' NullReferenceException. Only the first matching Case runs.
        Select Case oRelatorio.Tipo
            Case eReports.LIGACOES_Recebidas_Por_Classificacao
                ' Each branch passes both the filter and the same Relatorio object to the
                ' DBReports loader and keeps the table it returns without changing it.
                oDados = DBReports.CarregaDTReport101(Filtro, oRelatorio)
            Case eReports.LIGACOES_Recebidas_Por_Hora_Ramal
                oDados = DBReports.CarregaDTReport102(Filtro, oRelatorio)
            Case eReports.LIGACOES_Recebidas_Por_Hora_Perfil_Tarm
                oDados = DBReports.CarregaDTReport103(Filtro, oRelatorio)
            Case eReports.LIGACOES_Tempo_Medio_Tarm
                oDados = DBReports.CarregaDTReport104(Filtro, oRelatorio)
            Case eReports.LIGACOES_Tempo_Medio_MR
                oDados = DBReports.CarregaDTReport105(Filtro, oRelatorio)
            Case eReports.LIGACOES_Tempo_Espera_Fila_Regulacao
                oDados = DBReports.CarregaDTReport106(Filtro, oRelatorio)
            Case eReports.LIGACOES_Recebidas_Por_Hora_Perfil_MR
                oDados = DBReports.CarregaDTReport107(Filtro, oRelatorio)
            Case eReports.LIGACOES_Recebidas_Tempo_Medio_Hora_Tarm
                oDados = DBReports.CarregaDTReport108(Filtro, oRelatorio)
            Case eReports.SOCORRO_TIPO_DECISAO
                oDados = DBReports.CarregaDTReport210(Filtro, oRelatorio)
            Case eReports.SOCORRO_INCIDENTE_LOCAL
                oDados = DBReports.CarregaDTReport211(Filtro, oRelatorio)
            Case eReports.SOCORRO_MISSOES_DEMANDADAS
                oDados = DBReports.CarregaDTReport212(Filtro, oRelatorio)
            Case eReports.SOCORRO_MISSOES_EM_APOIO
                oDados = DBReports.CarregaDTReport213(Filtro, oRelatorio)
            Case eReports.SOCORRO_CAUSA_TS_E_AFECCAO
                oDados = DBReports.CarregaDTReport215(Filtro, oRelatorio)
            Case eReports.SOCORRO_CAUSA_TS_E_AFECCAO_SEXO
                oDados = DBReports.CarregaDTReport216(Filtro, oRelatorio)
            Case eReports.SOCORRO_CAUSA_IDADE
                oDados = DBReports.CarregaDTReport217(Filtro, oRelatorio)
            Case eReports.SOCORRO_GRAVIDADE
                oDados = DBReports.CarregaDTReport218(Filtro, oRelatorio)
            Case eReports.SOCORRO_DECISAO_DESTINO_PACIENTES
                oDados = DBReports.CarregaDTReport219(Filtro, oRelatorio)
            Case eReports.SOCORRO_DESTINO_PACIENTES
                oDados = DBReports.CarregaDTReport220(Filtro, oRelatorio)
            Case eReports.REGULACOES_OBSERVACOES_CLASSIFICADAS
                oDados = DBReports.CarregaDTReport221(Filtro, oRelatorio)
            Case eReports.SOCORRO_ORIGEM_PACIENTES
                ' SOCORRO_ORIGEM_PACIENTES is dispatched here to CarregaDTReport222, the report
                ' that CarregaLista offers under the 222 title.
                oDados = DBReports.CarregaDTReport222(Filtro, oRelatorio)
            Case eReports.SOCORRO_POR_TIPO_CLIENTE
                oDados = DBReports.CarregaDTReport223(Filtro, oRelatorio)
            ' This case is written as the number 227, not as an enum member, so it is compared
            ' with Tipo's underlying value. Renumbering eReports will not move this case along
            ' with it.
            Case 227
                oDados = DBReports.CarregaDTReport227(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_ACIONAMENTO
                oDados = DBReports.CarregaDTReport510(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_PARTIDA
                oDados = DBReports.CarregaDTReport511(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_CHEGADA_LOCAL
                oDados = DBReports.CarregaDTReport512(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_NO_DESTINO
                oDados = DBReports.CarregaDTReport513(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_SOCORRO
                oDados = DBReports.CarregaDTReport514(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_TOTAL_MISSAO_TRANSPORTE
                oDados = DBReports.CarregaDTReport515(Filtro, oRelatorio)
            Case eReports.MISSOES_TEMPO_MEDIO_RESPOSTA
                oDados = DBReports.CarregaDTReport516(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_TIPO_DECISAO
                oDados = DBReports.CarregaDTReport410(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_INCIDENTE_LOCAL
                oDados = DBReports.CarregaDTReport411(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_TIPO_TRANSPORTE
                oDados = DBReports.CarregaDTReport412(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_MOTIVO_TRANSPORTE
                oDados = DBReports.CarregaDTReport413(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_CAUSA_TS_E_AFECCAO
                oDados = DBReports.CarregaDTReport415(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_MISSOES_DEMANDADAS
                oDados = DBReports.CarregaDTReport416(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_MISSOES_PORDESTINO
                oDados = DBReports.CarregaDTReport417(Filtro, oRelatorio)
            Case eReports.TRANSPORTE_POR_TIPO_CLIENTE
                oDados = DBReports.CarregaDTReport418(Filtro, oRelatorio)
            ' 600 and 601 are dispatched here even though the list methods do not offer them, so a
            ' Relatorio with either Tipo still loads data.
            Case eReports.RELATORIO_SCNES
                oDados = DBReports.CarregaDTReport600(Filtro, oRelatorio)
            Case eReports.PRODUCAO_MR
                oDados = DBReports.CarregaDTReport601(Filtro, oRelatorio)
        End Select
        ' Returns the loader's table, or Nothing when no Case matched. Any exception from a loader
        ' is not caught here and passes to the caller.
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
        ' Forwards both arguments unchanged to the DBReports method of the same name and returns
        ' its table as is.
        Return DBReports.CarregaDTVerificaMigracao(Filtro, oRelatorio)
    End Function

    ''' <summary>
    ''' This and each wrapper below forward the filter and report object unchanged to the DBReports
    ''' method of the same name and return its DataTable directly. None of them has a Try block, so
    ''' exceptions from the data layer reach the caller.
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
    ''' No list title and no Case in Texto2Valor or ExecutaRelatorio carries 214, so this loader is
    ''' reached only through this direct call.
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
    ''' Wraps the same loader that ExecutaRelatorio reaches through its literal Case 227, so callers
    ''' can use it without an eReports member.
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
    ''' Like 214, code 414 has no title and no dispatch Case, so this wrapper is the only way to
    ''' reach its loader from this class.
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
    ''' Unlike the report wrappers, this one takes only the filter and passes no Relatorio to the
    ''' data layer.
    ''' </summary>
    Public Shared Function CarregaBuscaCNES(ByVal Filtro As FiltroReports) As DataTable
        Return DBReports.CarregaBuscaCNES(Filtro)
    End Function
    Public Shared Function CarregaDTReport601(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport601(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' The 901 title is offered only by CarregaLista. This wrapper calls the DBReports loader for
    ''' that code directly.
    ''' </summary>
    Public Shared Function CarregaDTReport901(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport901(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' The 602 title is also offered only by CarregaLista. This wrapper calls its DBReports loader
    ''' directly.
    ''' </summary>
    Public Shared Function CarregaDTReport602(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport602(Filtro, oRelatorio)
    End Function
    ''' <summary>
    ''' No list title, enum mapping or dispatch Case uses 902, so this loader is reached only
    ''' through this direct call.
    ''' </summary>
    Public Shared Function CarregaDTReport902(ByVal Filtro As FiltroReports, ByVal oRelatorio As Relatorio) As DataTable
        Return DBReports.CarregaDTReport902(Filtro, oRelatorio)
    End Function

End Class
