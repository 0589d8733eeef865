Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization



<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_outrasDespesas
    
    Private despesaField() As ct_outrasDespesasDespesa
    
    Private totalGeralOutrasDespesasField As Decimal
    
    Private totalGeralOutrasDespesasFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute("despesa")>  _
    Public Property despesa() As ct_outrasDespesasDespesa()
        Get
            Return Me.despesaField
        End Get
        Set
            Me.despesaField = value
        End Set
    End Property
    
    Public Property totalGeralOutrasDespesas() As Decimal
        Get
            Return Me.totalGeralOutrasDespesasField
        End Get
        Set
            Me.totalGeralOutrasDespesasField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalGeralOutrasDespesasSpecified() As Boolean
        Get
            Return Me.totalGeralOutrasDespesasFieldSpecified
        End Get
        Set
            Me.totalGeralOutrasDespesasFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_outrasDespesasDespesa
    
    Private identificadorDespesaField As ct_tabela
    
    Private tipoDespesaField As st_outrasDespesas
    
    Private dataRealizacaoField As Date
    
    Private horaInicialField As Date
    
    Private horaInicialFieldSpecified As Boolean
    
    Private horaFinalField As Date
    
    Private horaFinalFieldSpecified As Boolean
    
    Private reducaoAcrescimoField As Decimal
    
    Private reducaoAcrescimoFieldSpecified As Boolean
    
    Private quantidadeField As Decimal
    
    Private valorUnitarioField As Decimal
    
    Private valorUnitarioFieldSpecified As Boolean
    
    Private valorTotalField As Decimal
    
    Private valorTotalFieldSpecified As Boolean
    
    Public Property identificadorDespesa() As ct_tabela
        Get
            Return Me.identificadorDespesaField
        End Get
        Set
            Me.identificadorDespesaField = value
        End Set
    End Property
    
    Public Property tipoDespesa() As st_outrasDespesas
        Get
            Return Me.tipoDespesaField
        End Get
        Set
            Me.tipoDespesaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataRealizacao() As Date
        Get
            Return Me.dataRealizacaoField
        End Get
        Set
            Me.dataRealizacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicial() As Date
        Get
            Return Me.horaInicialField
        End Get
        Set
            Me.horaInicialField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="horaInicial")>  _
    Public Property horaInicialString() As String
        Get
            If Not Me.horaInicialFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(Me.horaInicial)
        End Get
        Set
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicialSpecified() As Boolean
        Get
            Return Me.horaInicialFieldSpecified
        End Get
        Set
            Me.horaInicialFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFinal() As Date
        Get
            Return Me.horaFinalField
        End Get
        Set
            Me.horaFinalField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="horaFinal")>  _
    Public Property horaFinalString() As String
        Get
            If Not Me.horaFinalFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(Me.horaFinal)
        End Get
        Set
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFinalSpecified() As Boolean
        Get
            Return Me.horaFinalFieldSpecified
        End Get
        Set
            Me.horaFinalFieldSpecified = value
        End Set
    End Property
    
    Public Property reducaoAcrescimo() As Decimal
        Get
            Return Me.reducaoAcrescimoField
        End Get
        Set
            Me.reducaoAcrescimoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property reducaoAcrescimoSpecified() As Boolean
        Get
            Return Me.reducaoAcrescimoFieldSpecified
        End Get
        Set
            Me.reducaoAcrescimoFieldSpecified = value
        End Set
    End Property
    
    Public Property quantidade() As Decimal
        Get
            Return Me.quantidadeField
        End Get
        Set
            Me.quantidadeField = value
        End Set
    End Property
    
    Public Property valorUnitario() As Decimal
        Get
            Return Me.valorUnitarioField
        End Get
        Set
            Me.valorUnitarioField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorUnitarioSpecified() As Boolean
        Get
            Return Me.valorUnitarioFieldSpecified
        End Get
        Set
            Me.valorUnitarioFieldSpecified = value
        End Set
    End Property
    
    Public Property valorTotal() As Decimal
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set
            Me.valorTotalFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_atendimentoOdontologia
    
    Private dataTerminoTratamentoField As Date
    
    Private dataTerminoTratamentoFieldSpecified As Boolean
    
    Private tipoAtendimentoField As st_atendimentoOdonto
    
    Private tipoAtendimentoFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataTerminoTratamento() As Date
        Get
            Return Me.dataTerminoTratamentoField
        End Get
        Set
            Me.dataTerminoTratamentoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property dataTerminoTratamentoSpecified() As Boolean
        Get
            Return Me.dataTerminoTratamentoFieldSpecified
        End Get
        Set
            Me.dataTerminoTratamentoFieldSpecified = value
        End Set
    End Property
    
    Public Property tipoAtendimento() As st_atendimentoOdonto
        Get
            Return Me.tipoAtendimentoField
        End Get
        Set
            Me.tipoAtendimentoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoAtendimentoSpecified() As Boolean
        Get
            Return Me.tipoAtendimentoFieldSpecified
        End Get
        Set
            Me.tipoAtendimentoFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaHonorarioIndividualReapresentacao
    
    Private identificacaoGuiaHonorarioIndividualField As ct_cabecalhoGuia
    
    Private numeroGuiaPrincipalField As String
    
    Private dadosBeneficiarioField As ct_beneficiario
    
    Private contratadoField As ct_contratado
    
    Private contratadoExecutanteField As ct_guiaHonorarioIndividualReapresentacaoContratadoExecutante
    
    Private procedimentosExamesRealizadosField As ct_guiaHonorarioIndividualReapresentacaoProcedimentosExamesRealizados
    
    Private observacaoField As String
    
    Public Property identificacaoGuiaHonorarioIndividual() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaHonorarioIndividualField
        End Get
        Set
            Me.identificacaoGuiaHonorarioIndividualField = value
        End Set
    End Property
    
    Public Property numeroGuiaPrincipal() As String
        Get
            Return Me.numeroGuiaPrincipalField
        End Get
        Set
            Me.numeroGuiaPrincipalField = value
        End Set
    End Property
    
    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set
            Me.dadosBeneficiarioField = value
        End Set
    End Property
    
    Public Property contratado() As ct_contratado
        Get
            Return Me.contratadoField
        End Get
        Set
            Me.contratadoField = value
        End Set
    End Property
    
    Public Property contratadoExecutante() As ct_guiaHonorarioIndividualReapresentacaoContratadoExecutante
        Get
            Return Me.contratadoExecutanteField
        End Get
        Set
            Me.contratadoExecutanteField = value
        End Set
    End Property
    
    Public Property procedimentosExamesRealizados() As ct_guiaHonorarioIndividualReapresentacaoProcedimentosExamesRealizados
        Get
            Return Me.procedimentosExamesRealizadosField
        End Get
        Set
            Me.procedimentosExamesRealizadosField = value
        End Set
    End Property
    
    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set
            Me.observacaoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaHonorarioIndividualReapresentacaoContratadoExecutante
    Inherits ct_contratado
    
    Private identificacaoProfissionalField As ct_profissionalExecutante
    
    Private posicaoProfissionalField As st_posicaoProfissao
    
    Private tipoAcomodacaoField As st_tipoAcomodacao
    
    Private tipoAcomodacaoFieldSpecified As Boolean
    
    Public Property identificacaoProfissional() As ct_profissionalExecutante
        Get
            Return Me.identificacaoProfissionalField
        End Get
        Set
            Me.identificacaoProfissionalField = value
        End Set
    End Property
    
    Public Property posicaoProfissional() As st_posicaoProfissao
        Get
            Return Me.posicaoProfissionalField
        End Get
        Set
            Me.posicaoProfissionalField = value
        End Set
    End Property
    
    Public Property tipoAcomodacao() As st_tipoAcomodacao
        Get
            Return Me.tipoAcomodacaoField
        End Get
        Set
            Me.tipoAcomodacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoAcomodacaoSpecified() As Boolean
        Get
            Return Me.tipoAcomodacaoFieldSpecified
        End Get
        Set
            Me.tipoAcomodacaoFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaHonorarioIndividualReapresentacaoProcedimentosExamesRealizados
    Inherits ct_procedimentoRevisao
    
    Private totalGeralHonorarioField As Decimal
    
    Private totalGeralHonorarioFieldSpecified As Boolean
    
    Public Property totalGeralHonorario() As Decimal
        Get
            Return Me.totalGeralHonorarioField
        End Get
        Set
            Me.totalGeralHonorarioField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalGeralHonorarioSpecified() As Boolean
        Get
            Return Me.totalGeralHonorarioFieldSpecified
        End Get
        Set
            Me.totalGeralHonorarioFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_procedimentoRevisao
    
    Private procedimentosRevisaoField() As ct_procedimentoRevisaoProcedimentosRevisao
    
    <System.Xml.Serialization.XmlElementAttribute("procedimentosRevisao")>  _
    Public Property procedimentosRevisao() As ct_procedimentoRevisaoProcedimentosRevisao()
        Get
            Return Me.procedimentosRevisaoField
        End Get
        Set
            Me.procedimentosRevisaoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_procedimentoRevisaoProcedimentosRevisao
    
    Private dataField As Date
    
    Private horaInicioField As Date
    
    Private horaInicioFieldSpecified As Boolean
    
    Private horaFimField As Date
    
    Private horaFimFieldSpecified As Boolean
    
    Private procedimentoField As ct_tabela
    
    Private quantidadeRealizadaField As Decimal
    
    Private viaAcessoField As st_viaDeAcesso
    
    Private viaAcessoFieldSpecified As Boolean
    
    Private tecnicaUtilizadaField As st_tecnicaUtilizada
    
    Private tecnicaUtilizadaFieldSpecified As Boolean
    
    Private reducaoAcrescimoField As Decimal
    
    Private reducaoAcrescimoFieldSpecified As Boolean
    
    Private valorField As System.Nullable(Of Decimal)
    
    Private valorFieldSpecified As Boolean
    
    Private valorTotalField As System.Nullable(Of Decimal)
    
    Private valorTotalFieldSpecified As Boolean
    
    Private justificativaRevisaoField As String
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property data() As Date
        Get
            Return Me.dataField
        End Get
        Set
            Me.dataField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicio() As Date
        Get
            Return Me.horaInicioField
        End Get
        Set
            Me.horaInicioField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="horaInicio")>  _
    Public Property horaInicioString() As String
        Get
            If Not Me.horaInicioFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(Me.horaInicio)
        End Get
        Set
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicioSpecified() As Boolean
        Get
            Return Me.horaInicioFieldSpecified
        End Get
        Set
            Me.horaInicioFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFim() As Date
        Get
            Return Me.horaFimField
        End Get
        Set
            Me.horaFimField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="horaFim")>  _
    Public Property horaFimString() As String
        Get
            If Not Me.horaFimFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(Me.horaFim)
        End Get
        Set
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFimSpecified() As Boolean
        Get
            Return Me.horaFimFieldSpecified
        End Get
        Set
            Me.horaFimFieldSpecified = value
        End Set
    End Property
    
    Public Property procedimento() As ct_tabela
        Get
            Return Me.procedimentoField
        End Get
        Set
            Me.procedimentoField = value
        End Set
    End Property
    
    Public Property quantidadeRealizada() As Decimal
        Get
            Return Me.quantidadeRealizadaField
        End Get
        Set
            Me.quantidadeRealizadaField = value
        End Set
    End Property
    
    Public Property viaAcesso() As st_viaDeAcesso
        Get
            Return Me.viaAcessoField
        End Get
        Set
            Me.viaAcessoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property viaAcessoSpecified() As Boolean
        Get
            Return Me.viaAcessoFieldSpecified
        End Get
        Set
            Me.viaAcessoFieldSpecified = value
        End Set
    End Property
    
    Public Property tecnicaUtilizada() As st_tecnicaUtilizada
        Get
            Return Me.tecnicaUtilizadaField
        End Get
        Set
            Me.tecnicaUtilizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tecnicaUtilizadaSpecified() As Boolean
        Get
            Return Me.tecnicaUtilizadaFieldSpecified
        End Get
        Set
            Me.tecnicaUtilizadaFieldSpecified = value
        End Set
    End Property
    
    Public Property reducaoAcrescimo() As Decimal
        Get
            Return Me.reducaoAcrescimoField
        End Get
        Set
            Me.reducaoAcrescimoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property reducaoAcrescimoSpecified() As Boolean
        Get
            Return Me.reducaoAcrescimoFieldSpecified
        End Get
        Set
            Me.reducaoAcrescimoFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property valor() As System.Nullable(Of Decimal)
        Get
            Return Me.valorField
        End Get
        Set
            Me.valorField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorSpecified() As Boolean
        Get
            Return Me.valorFieldSpecified
        End Get
        Set
            Me.valorFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property valorTotal() As System.Nullable(Of Decimal)
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set
            Me.valorTotalFieldSpecified = value
        End Set
    End Property
    
    Public Property justificativaRevisao() As String
        Get
            Return Me.justificativaRevisaoField
        End Get
        Set
            Me.justificativaRevisaoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaResumoInternacaoReapresentacao
    
    Private identificacaoGuiaInternacaoField As ct_cabecalhoGuia
    
    Private numeroGuiaSolicitacaoField As String
    
    Private dadosBeneficiarioField As ct_beneficiario
    
    Private identificacaoExecutanteField As ct_contratado
    
    Private dadosAutorizacaoField As ct_autorizacaoGuia
    
    Private caraterInternacaoField As st_eletivaEmergencia
    
    Private acomodacaoField As st_tipoAcomodacao
    
    Private dataHoraInternacaoField As Date
    
    Private dataHoraSaidaInternacaoField As Date
    
    Private dataHoraSaidaInternacaoFieldSpecified As Boolean
    
    Private tipoInternacaoField As st_tipoInternacao
    
    Private regimeInternacaoField As st_regimeInternacao
    
    Private internacaoObstetricaField As ct_internacaoObstetrica
    
    Private obitoNeonatalField As ct_obitoNeonatal
    
    Private diagnosticosSaidaInternacaoField As ct_diagnosticoSaidaInternacao
    
    Private procedimentosRealizadosField() As ct_procedimentoRevisaoProcedimentosRevisao
    
    Private oPMUtilizadasField As ct_OPMUtilizadasRevisao
    
    Private outrasDespesasField As ct_outrasDespesasRevisao
    
    Private tipoFaturamentoField As st_tipoFaturamento
    
    Private valorTotalField As ct_valorTotalServicos
    
    Private observacaoField As String
    
    Public Property identificacaoGuiaInternacao() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaInternacaoField
        End Get
        Set
            Me.identificacaoGuiaInternacaoField = value
        End Set
    End Property
    
    Public Property numeroGuiaSolicitacao() As String
        Get
            Return Me.numeroGuiaSolicitacaoField
        End Get
        Set
            Me.numeroGuiaSolicitacaoField = value
        End Set
    End Property
    
    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set
            Me.dadosBeneficiarioField = value
        End Set
    End Property
    
    Public Property identificacaoExecutante() As ct_contratado
        Get
            Return Me.identificacaoExecutanteField
        End Get
        Set
            Me.identificacaoExecutanteField = value
        End Set
    End Property
    
    Public Property dadosAutorizacao() As ct_autorizacaoGuia
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set
            Me.dadosAutorizacaoField = value
        End Set
    End Property
    
    Public Property caraterInternacao() As st_eletivaEmergencia
        Get
            Return Me.caraterInternacaoField
        End Get
        Set
            Me.caraterInternacaoField = value
        End Set
    End Property
    
    Public Property acomodacao() As st_tipoAcomodacao
        Get
            Return Me.acomodacaoField
        End Get
        Set
            Me.acomodacaoField = value
        End Set
    End Property
    
    Public Property dataHoraInternacao() As Date
        Get
            Return Me.dataHoraInternacaoField
        End Get
        Set
            Me.dataHoraInternacaoField = value
        End Set
    End Property
    
    Public Property dataHoraSaidaInternacao() As Date
        Get
            Return Me.dataHoraSaidaInternacaoField
        End Get
        Set
            Me.dataHoraSaidaInternacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property dataHoraSaidaInternacaoSpecified() As Boolean
        Get
            Return Me.dataHoraSaidaInternacaoFieldSpecified
        End Get
        Set
            Me.dataHoraSaidaInternacaoFieldSpecified = value
        End Set
    End Property
    
    Public Property tipoInternacao() As st_tipoInternacao
        Get
            Return Me.tipoInternacaoField
        End Get
        Set
            Me.tipoInternacaoField = value
        End Set
    End Property
    
    Public Property regimeInternacao() As st_regimeInternacao
        Get
            Return Me.regimeInternacaoField
        End Get
        Set
            Me.regimeInternacaoField = value
        End Set
    End Property
    
    Public Property internacaoObstetrica() As ct_internacaoObstetrica
        Get
            Return Me.internacaoObstetricaField
        End Get
        Set
            Me.internacaoObstetricaField = value
        End Set
    End Property
    
    Public Property obitoNeonatal() As ct_obitoNeonatal
        Get
            Return Me.obitoNeonatalField
        End Get
        Set
            Me.obitoNeonatalField = value
        End Set
    End Property
    
    Public Property diagnosticosSaidaInternacao() As ct_diagnosticoSaidaInternacao
        Get
            Return Me.diagnosticosSaidaInternacaoField
        End Get
        Set
            Me.diagnosticosSaidaInternacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentosRevisao", IsNullable:=false)>  _
    Public Property procedimentosRealizados() As ct_procedimentoRevisaoProcedimentosRevisao()
        Get
            Return Me.procedimentosRealizadosField
        End Get
        Set
            Me.procedimentosRealizadosField = value
        End Set
    End Property
    
    Public Property OPMUtilizadas() As ct_OPMUtilizadasRevisao
        Get
            Return Me.oPMUtilizadasField
        End Get
        Set
            Me.oPMUtilizadasField = value
        End Set
    End Property
    
    Public Property outrasDespesas() As ct_outrasDespesasRevisao
        Get
            Return Me.outrasDespesasField
        End Get
        Set
            Me.outrasDespesasField = value
        End Set
    End Property
    
    Public Property tipoFaturamento() As st_tipoFaturamento
        Get
            Return Me.tipoFaturamentoField
        End Get
        Set
            Me.tipoFaturamentoField = value
        End Set
    End Property
    
    Public Property valorTotal() As ct_valorTotalServicos
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property
    
    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set
            Me.observacaoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ct_autorizacaoGuiaInternacao)),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_autorizacaoGuia
    
    Private dataAutorizacaoField As Date
    
    Private dataAutorizacaoFieldSpecified As Boolean
    
    Private senhaAutorizacaoField As String
    
    Private validadeSenhaField As Date
    
    Private validadeSenhaFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataAutorizacao() As Date
        Get
            Return Me.dataAutorizacaoField
        End Get
        Set
            Me.dataAutorizacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property dataAutorizacaoSpecified() As Boolean
        Get
            Return Me.dataAutorizacaoFieldSpecified
        End Get
        Set
            Me.dataAutorizacaoFieldSpecified = value
        End Set
    End Property
    
    Public Property senhaAutorizacao() As String
        Get
            Return Me.senhaAutorizacaoField
        End Get
        Set
            Me.senhaAutorizacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property validadeSenha() As Date
        Get
            Return Me.validadeSenhaField
        End Get
        Set
            Me.validadeSenhaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property validadeSenhaSpecified() As Boolean
        Get
            Return Me.validadeSenhaFieldSpecified
        End Get
        Set
            Me.validadeSenhaFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_autorizacaoGuiaInternacao
    Inherits ct_autorizacaoGuia
    
    Private diasAutorizadoField As String
    
    Private dataProvavelAdmisHospField As Date
    
    Private dataProvavelAdmisHospFieldSpecified As Boolean
    
    Private tipoAcomodacaoField As st_tipoAcomodacao
    
    Private tipoAcomodacaoFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property diasAutorizado() As String
        Get
            Return Me.diasAutorizadoField
        End Get
        Set
            Me.diasAutorizadoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataProvavelAdmisHosp() As Date
        Get
            Return Me.dataProvavelAdmisHospField
        End Get
        Set
            Me.dataProvavelAdmisHospField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property dataProvavelAdmisHospSpecified() As Boolean
        Get
            Return Me.dataProvavelAdmisHospFieldSpecified
        End Get
        Set
            Me.dataProvavelAdmisHospFieldSpecified = value
        End Set
    End Property
    
    Public Property tipoAcomodacao() As st_tipoAcomodacao
        Get
            Return Me.tipoAcomodacaoField
        End Get
        Set
            Me.tipoAcomodacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoAcomodacaoSpecified() As Boolean
        Get
            Return Me.tipoAcomodacaoFieldSpecified
        End Get
        Set
            Me.tipoAcomodacaoFieldSpecified = value
        End Set
    End Property
End Class
