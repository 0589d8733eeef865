' Models an SP/SADT claim form as a graph of objects for XmlSerializer. The header, authorization,
' beneficiary, requester and executing provider come first, followed by the clinical data, the
' procedures performed, other expenses, materials used, totals and a note. Reference-type children
' are written only when non-null, and the three enum values are always written.
' dataHoraAtendimento is the only value with a Specified switch. It is one of the types
' ct_guiasGuiaFaturamento.Items accepts, under the guiaSP_SADT element name.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_guiaSP_SADT

    ''' <summary>
    ''' Shares the ct_cabecalhoGuia type with ct_guiaConsulta.identificacaoGuia, but is written
    ''' under the element name identificacaoGuiaSADTSP.
    ''' </summary>
    Private identificacaoGuiaSADTSPField As ct_cabecalhoGuia

    ''' <summary>
    ''' Plain text; a Nothing value leaves numeroGuiaPrincipal out of the output.
    ''' </summary>
    Private numeroGuiaPrincipalField As String

    Private dadosAutorizacaoField As ct_autorizacaoGuia

    Private dadosBeneficiarioField As ct_beneficiario

    Private dadosSolicitanteField As ct_solicitante

    ''' <summary>
    ''' Typed as ct_guiaSP_SADTPrestadorExecutante, which is a ct_contratado plus a
    ''' profissionalExecutanteCompl child, so the inherited contractor elements are written first.
    ''' </summary>
    Private prestadorExecutanteField As ct_guiaSP_SADTPrestadorExecutante

    Private indicacaoClinicaField As String

    ''' <summary>
    ''' This enum has no Specified flag, so it is always serialized, holding its zero value if never
    ''' set. The same holds for tipoSaida and tipoAtendimento.
    ''' </summary>
    Private caraterAtendimentoField As st_eletivaEmergencia

    ''' <summary>
    ''' Written with both date and time, because no DataType narrows it, unlike the date-only fields
    ''' in ct_atendimentoConsulta.
    ''' </summary>
    Private dataHoraAtendimentoField As Date

    ''' <summary>
    ''' dataHoraAtendimento is written only when this is True. For example, setting a time without
    ''' setting this flag produces a form with no dataHoraAtendimento element.
    ''' </summary>
    Private dataHoraAtendimentoFieldSpecified As Boolean

    ''' <summary>
    ''' Uses plain ct_diagnosticoAtendimento here, while ct_guiaConsulta uses its subclass that adds
    ''' secondary diagnoses.
    ''' </summary>
    Private diagnosticoAtendimentoField As ct_diagnosticoAtendimento

    Private tipoSaidaField As st_tipoSaidaGuiaSADT

    Private tipoAtendimentoField As st_tipoAtendimento

    ''' <summary>
    ''' Serialized as a procedimentosRealizados wrapper with one procedimentos element per entry.
    ''' IsNullable False on the items means Nothing entries are skipped rather than written as nil.
    ''' </summary>
    Private procedimentosRealizadosField() As ct_procedimentoRealizadoEquipeProcedimentos

    Private outrasDespesasField As ct_outrasDespesas

    ''' <summary>
    ''' Optional block of materials used. When set, it carries its own identificacaoOPM list and
    ''' optional total.
    ''' </summary>
    Private oPMUtilizadaField As ct_OPMUtilizada

    ''' <summary>
    ''' Nothing leaves out the whole totals block. No code here relates it to the procedure or OPM
    ''' values.
    ''' </summary>
    Private valorTotalField As ct_valorTotalServicos

    Private observacaoField As String

    '''<remarks/>
    Public Property identificacaoGuiaSADTSP() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaSADTSPField
        End Get
        Set
            Me.identificacaoGuiaSADTSPField = value
        End Set
    End Property

    '''<remarks/>
    Public Property numeroGuiaPrincipal() As String
        Get
            Return Me.numeroGuiaPrincipalField
        End Get
        Set
            Me.numeroGuiaPrincipalField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dadosAutorizacao() As ct_autorizacaoGuia
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set
            Me.dadosAutorizacaoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set
            Me.dadosBeneficiarioField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dadosSolicitante() As ct_solicitante
        Get
            Return Me.dadosSolicitanteField
        End Get
        Set
            Me.dadosSolicitanteField = value
        End Set
    End Property

    '''<remarks/>
    Public Property prestadorExecutante() As ct_guiaSP_SADTPrestadorExecutante
        Get
            Return Me.prestadorExecutanteField
        End Get
        Set
            Me.prestadorExecutanteField = value
        End Set
    End Property

    '''<remarks/>
    Public Property indicacaoClinica() As String
        Get
            Return Me.indicacaoClinicaField
        End Get
        Set
            Me.indicacaoClinicaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property caraterAtendimento() As st_eletivaEmergencia
        Get
            Return Me.caraterAtendimentoField
        End Get
        Set
            Me.caraterAtendimentoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dataHoraAtendimento() As Date
        Get
            Return Me.dataHoraAtendimentoField
        End Get
        Set
            Me.dataHoraAtendimentoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property dataHoraAtendimentoSpecified() As Boolean
        Get
            Return Me.dataHoraAtendimentoFieldSpecified
        End Get
        Set
            Me.dataHoraAtendimentoFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property diagnosticoAtendimento() As ct_diagnosticoAtendimento
        Get
            Return Me.diagnosticoAtendimentoField
        End Get
        Set
            Me.diagnosticoAtendimentoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property tipoSaida() As st_tipoSaidaGuiaSADT
        Get
            Return Me.tipoSaidaField
        End Get
        Set
            Me.tipoSaidaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property tipoAtendimento() As st_tipoAtendimento
        Get
            Return Me.tipoAtendimentoField
        End Get
        Set
            Me.tipoAtendimentoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentos", IsNullable:=False)>
    Public Property procedimentosRealizados() As ct_procedimentoRealizadoEquipeProcedimentos()
        Get
            Return Me.procedimentosRealizadosField
        End Get
        Set
            Me.procedimentosRealizadosField = value
        End Set
    End Property

    '''<remarks/>
    Public Property outrasDespesas() As ct_outrasDespesas
        Get
            Return Me.outrasDespesasField
        End Get
        Set
            Me.outrasDespesasField = value
        End Set
    End Property

    '''<remarks/>
    Public Property OPMUtilizada() As ct_OPMUtilizada
        Get
            Return Me.oPMUtilizadaField
        End Get
        Set
            Me.oPMUtilizadaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property valorTotal() As ct_valorTotalServicos
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property

    '''<remarks/>
    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set
            Me.observacaoField = value
        End Set
    End Property
End Class
