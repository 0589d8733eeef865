''' <summary>
''' Builds a patient's vital-sign history from stored assessments, either as a DataTable for a
''' viewer login or as a list of EscoreUS objects. Both builders make two passes. First, each
''' vital-sign assessment is read item by item into the ten measures through RespostaInt and
''' RespostaDecimal. Then each initial assessment adds an entry only when it has an observation
''' text. Entries run newest first within each pass, but the observation entries are appended after
''' all vital-sign entries rather than merged by time; PossuiSinaisVitais tells the two kinds apart
''' on the list side.
''' </summary>
Public Class EscoreUS

    Public Property CodEscore As Integer?
    Public Property CodPaciente As Integer?
    Public Property CodUsuario As Integer?
    Public Property Datahora As DateTime?
    Public Property Descricao As String
    Public Property Etp As Integer?
    Public Property Etr As Decimal?
    Public Property Fc As Integer?
    Public Property Fr As Integer?
    Public Property Glasgow As Integer?
    Public Property Hgt As Integer?
    Public Property PaDias As Integer?
    Public Property PaSist As Integer?
    Public Property SatO2 As Integer?
    Public Property Tax As Single?
    Public Property Tstamp As Integer?

    ''' <summary>
    ''' Returns the integer answer of the first item whose CodQuestao matches. With no As clause the
    ''' result is Object, so by default a missing or empty answer becomes DBNull.Value for storing
    ''' in a DataRow, while usarDBNull False returns the nullable itself. Example: with no item for
    ''' the question, FirstOrDefault gives Nothing, which then becomes DBNull.Value or stays
    ''' Nothing.
    ''' </summary>
    Shared Function RespostaInt(respostas As List(Of BOAvaliacaoItem), questao As SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais, Optional usarDBNull As Boolean = True)
        ' Only the first matching item counts; a later duplicate for the same question is ignored
        ' even if the first one has no value.
        Dim resultado = respostas.Where(Function(x) x.CodQuestao = questao).Select(Function(x) x.ValorInt).FirstOrDefault()
        If (usarDBNull) Then
            If resultado.HasValue Then
                Return resultado.Value
            Else
                Return DBNull.Value
            End If
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Decimal counterpart of RespostaInt, reading ValorDecimal with the same first-match and
    ''' DBNull rules.
    ''' </summary>
    Shared Function RespostaDecimal(respostas As List(Of BOAvaliacaoItem), questao As SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais, Optional usarDBNull As Boolean = True)
        Dim resultado = respostas.Where(Function(x) x.CodQuestao = questao).Select(Function(x) x.ValorDecimal).FirstOrDefault()
        If (usarDBNull) Then
            If resultado.HasValue Then
                Return resultado.Value
            Else
                Return DBNull.Value
            End If
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Checks the viewer credentials first and returns Nothing, not an empty table, when they are
    ''' rejected; otherwise every query below reads the production database.
    ''' </summary>
    Public Shared Function CarregaDTViewer(Usuario As String, Senha As String, CodPaciente As Integer) As DataTable
        If BOUsuario.ValidaUsuarioViewer(Usuario, Senha) Is Nothing Then Return Nothing

        ' Column types mirror the EscoreUS properties, with ETR as Decimal and TAX as Single.
        Dim dt As DataTable = New DataTable()
        dt.Columns.Add("COD_LOCAL", GetType(Integer))
        dt.Columns.Add("COD_PACIENTE", GetType(Integer))
        dt.Columns.Add("COD_USUARIO", GetType(Integer))
        dt.Columns.Add("DATAHORA", GetType(DateTime))
        dt.Columns.Add("DESCRICAO", GetType(String))
        dt.Columns.Add("ETP", GetType(Integer))
        dt.Columns.Add("ETR", GetType(Decimal))
        dt.Columns.Add("FC", GetType(Integer))
        dt.Columns.Add("FR", GetType(Integer))
        dt.Columns.Add("GLASGOW", GetType(Integer))
        dt.Columns.Add("HGT", GetType(Integer))
        dt.Columns.Add("PA_DIAS", GetType(Integer))
        dt.Columns.Add("PA_SIST", GetType(Integer))
        dt.Columns.Add("SAT_O2", GetType(Integer))
        dt.Columns.Add("TAX", GetType(Single))
        dt.Columns.Add("TSTAMP", GetType(Integer))

        ' Sorted by Datahora descending, so the newest vital-sign assessment becomes the first
        ' row.
        For Each avaliacao In BOAvaliacao.CarregaArray(New FiltroAvaliacao() With {
                                                           .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais,
                                                           .CodPaciente = CodPaciente}, Nothing, Nothing, eDatabases.Producao).OrderByDescending(Function(x) x.Datahora.Value)
            ' All items of the assessment are loaded once and then searched in memory for each of
            ' the ten measures.
            Dim items As List(Of BOAvaliacaoItem) = BOAvaliacaoItem.CarregaArray(New FiltroAvaliacaoItem() With {
                                                                                     .CodAvaliacao = avaliacao.CodAvaliacao},
                                                                                 Nothing, Nothing, eDatabases.Producao).ToList()
            Dim dr As DataRow = dt.NewRow

            dr("COD_PACIENTE") = CodPaciente
            dr("COD_USUARIO") = avaliacao.CodAvaliacao
            dr("DATAHORA") = avaliacao.Datahora

            ' Each measure uses the default DBNull form because a DataRow column cannot take a
            ' Nothing value; an absent measure leaves its cell DBNull.
            dr("ETP") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETP_EscoreTraumaPadronizado)
            dr("ETR") = RespostaDecimal(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETR)
            dr("FC") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FC_FrequenciaCardiaca)
            dr("FR") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FR_FrequenciaRespiratoria)
            dr("GLASGOW") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Glasgow)
            dr("HGT") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.HGT_Hemoglicoteste)
            dr("PA_DIAS") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica)
            dr("PA_SIST") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica)
            dr("SAT_O2") = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.SAT_SaturacaoOximetria)
            dr("TAX") = RespostaDecimal(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.TAX_TemperaturaAxilar)
            ' DESCRICAO is empty rather than DBNull for vital-sign rows, which sets them apart
            ' from the observation rows added below.
            dr("DESCRICAO") = String.Empty

            dt.Rows.Add(dr)
        Next

        For Each avaliacao In BOAvaliacao.CarregaArray(New FiltroAvaliacao() With {
                                                           .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.Inicial,
                                                           .CodPaciente = CodPaciente}, Nothing, Nothing, eDatabases.Producao).OrderByDescending(Function(x) x.Datahora.Value)
            Dim item As BOAvaliacaoItem = New BOAvaliacaoItem

            ' CarregaAK1 looks up the observation item of this assessment. An initial assessment
            ' without one adds no row, and the measure columns of an observation row stay DBNull.
            If item.CarregaAK1(avaliacao.CodAvaliacao, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Observacao, Nothing) Then
                Dim dr As DataRow = dt.NewRow

                dr("COD_PACIENTE") = CodPaciente
                dr("COD_USUARIO") = avaliacao.CodAvaliacao
                dr("DATAHORA") = avaliacao.Datahora
                dr("DESCRICAO") = item.ValorTexto

                dt.Rows.Add(dr)
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' True when any of the ten measures has a value, so entries built from observations alone
    ''' return False; Descricao and the identifying fields are not considered.
    ''' </summary>
    Function PossuiSinaisVitais() As Boolean
        Return (Etp.HasValue OrElse Etr.HasValue OrElse Fc.HasValue OrElse Fr.HasValue OrElse Glasgow.HasValue OrElse Hgt.HasValue OrElse PaDias.HasValue OrElse PaSist.HasValue OrElse SatO2.HasValue OrElse Tax.HasValue)
    End Function

    ''' <summary>
    ''' Runs the same two passes as CarregaDTViewer but with no credential check, producing EscoreUS
    ''' objects whose absent measures stay Nothing instead of DBNull.
    ''' </summary>
    Public Shared Function CarregaList(CodPaciente As Integer) As List(Of EscoreUS)
        Dim list As List(Of EscoreUS) = New List(Of EscoreUS)

        For Each avaliacao In BOAvaliacao.CarregaArray(New FiltroAvaliacao() With {
                                                           .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.SinaisVitais,
                                                           .CodPaciente = CodPaciente}, Nothing, Nothing, eDatabases.Producao).OrderByDescending(Function(x) x.Datahora.Value)
            Dim items As List(Of BOAvaliacaoItem) = BOAvaliacaoItem.CarregaArray(New FiltroAvaliacaoItem() With {
                                                                                     .CodAvaliacao = avaliacao.CodAvaliacao},
                                                                                 Nothing, Nothing, eDatabases.Producao).ToList()
            Dim escore As EscoreUS = New EscoreUS()
            Dim valor As Decimal?

            escore.CodPaciente = CodPaciente
            escore.CodUsuario = avaliacao.CodAvaliacao
            escore.Datahora = avaliacao.Datahora

            ' usarDBNull False keeps the nullable, so an absent measure leaves the property
            ' Nothing.
            escore.Etp = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETP_EscoreTraumaPadronizado, False)
            ' valor holds the decimal answers. ETR is copied as Decimal, while TAX below is
            ' converted to Single, so a temperature such as 36.5 is stored as a Single.
            valor = RespostaDecimal(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.ETR, False)
            If valor.HasValue Then escore.Etr = valor.Value
            escore.Fc = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FC_FrequenciaCardiaca, False)
            escore.Fr = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.FR_FrequenciaRespiratoria, False)
            escore.Glasgow = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Glasgow, False)
            escore.Hgt = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.HGT_Hemoglicoteste, False)
            escore.PaDias = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAD_PressaoArterialDiastolica, False)
            escore.PaSist = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.PAS_PressaoArterialSistolica, False)
            escore.SatO2 = RespostaInt(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.SAT_SaturacaoOximetria, False)
            valor = RespostaDecimal(items, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.TAX_TemperaturaAxilar, False)
            If valor.HasValue Then escore.Tax = Convert.ToSingle(valor.Value)
            escore.Descricao = String.Empty

            list.Add(escore)
        Next

        For Each avaliacao In BOAvaliacao.CarregaArray(New FiltroAvaliacao() With {
                                                           .Tipo = SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipo.Inicial,
                                                           .CodPaciente = CodPaciente}, Nothing, Nothing, eDatabases.Producao).OrderByDescending(Function(x) x.Datahora.Value)
            Dim item As BOAvaliacaoItem = New BOAvaliacaoItem

            ' Only initial assessments with an observation produce an entry, and it carries just
            ' the patient, code, time and observation text.
            If item.CarregaAK1(avaliacao.CodAvaliacao, SAPHPBO.Enumeradores.BoletimAPH.eQuestoesEspeciais.Observacao, Nothing) Then
                Dim escore As EscoreUS

                escore = New EscoreUS()
                escore.CodPaciente = CodPaciente
                escore.CodUsuario = avaliacao.CodAvaliacao
                escore.Datahora = avaliacao.Datahora
                escore.Descricao = item.ValorTexto

                list.Add(escore)
            End If
        Next

        Return list
    End Function
End Class
