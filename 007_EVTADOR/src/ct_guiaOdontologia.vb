' Observação: Para gerar o código de classe gerenciado, execute o comando 'xsd' com a opção '/c'.
' Observação: Para gerar o código Visual Basic, execute o comando 'xsd' com a opção '/vb'.

#Region "Partial Classes"

''' <summary>
''' Root object of the dental guide for XmlSerializer. Each part is a separate object, and any part
''' left as Nothing produces no element.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologia
    Private cabecalhoGuiaField As ct_cabecalhoGuiaOdonto

    ''' <summary>
    ''' Uses the dental beneficiary subclass, so the extra company, phone and holder fields are
    ''' written after the base beneficiary data.
    ''' </summary>
    Private dadosBeneficiarioField As ct_guiaOdontologiaDadosBeneficiario

    Private dadosContratadoExecutanteField As ct_guiaOdontologiaDadosContratadoExecutante

    ''' <summary>
    ''' Carries both the procedure items and their totals, which are set independently of each
    ''' other.
    ''' </summary>
    Private procedimentosExecutadosField As ct_guiaOdontologiaProcedimentosExecutados

    Private outrasDespesasField As ct_outrasDespesas

    Private dadosAtendimentoField As ct_atendimentoOdontologia

    Private tipoFaturamentoField As st_tipoFaturamento

    Private tipoFaturamentoFieldSpecified As Boolean

    Private observacaoField As String

    Public Property cabecalhoGuia() As ct_cabecalhoGuiaOdonto
        Get
            Return Me.cabecalhoGuiaField
        End Get
        Set(ByVal value As ct_cabecalhoGuiaOdonto)
            Me.cabecalhoGuiaField = value
        End Set
    End Property

    Public Property dadosBeneficiario() As ct_guiaOdontologiaDadosBeneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set(ByVal value As ct_guiaOdontologiaDadosBeneficiario)
            Me.dadosBeneficiarioField = value
        End Set
    End Property

    Public Property dadosContratadoExecutante() As ct_guiaOdontologiaDadosContratadoExecutante
        Get
            Return Me.dadosContratadoExecutanteField
        End Get
        Set(ByVal value As ct_guiaOdontologiaDadosContratadoExecutante)
            Me.dadosContratadoExecutanteField = value
        End Set
    End Property

    Public Property procedimentosExecutados() As ct_guiaOdontologiaProcedimentosExecutados
        Get
            Return Me.procedimentosExecutadosField
        End Get
        Set(ByVal value As ct_guiaOdontologiaProcedimentosExecutados)
            Me.procedimentosExecutadosField = value
        End Set
    End Property

    Public Property outrasDespesas() As ct_outrasDespesas
        Get
            Return Me.outrasDespesasField
        End Get
        Set(ByVal value As ct_outrasDespesas)
            Me.outrasDespesasField = value
        End Set
    End Property

    Public Property dadosAtendimento() As ct_atendimentoOdontologia
        Get
            Return Me.dadosAtendimentoField
        End Get
        Set(ByVal value As ct_atendimentoOdontologia)
            Me.dadosAtendimentoField = value
        End Set
    End Property

    Public Property tipoFaturamento() As st_tipoFaturamento
        Get
            Return Me.tipoFaturamentoField
        End Get
        Set(ByVal value As st_tipoFaturamento)
            Me.tipoFaturamentoField = value
        End Set
    End Property

    ''' <summary>
    ''' Here tipoFaturamento is optional and appears only when this flag is True. In
    ''' ct_guiaResumoInternacao the same member has no flag and is always written.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property tipoFaturamentoSpecified() As Boolean
        Get
            Return Me.tipoFaturamentoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.tipoFaturamentoFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Leaving observacao as Nothing drops the element, while "" still emits an empty one.
    ''' </summary>
    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set(ByVal value As String)
            Me.observacaoField = value
        End Set
    End Property
End Class

#End Region
