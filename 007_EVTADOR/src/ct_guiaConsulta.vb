' Models a consultation claim form as a tree of nested objects, which XmlSerializer turns into one
' element per non-null property. It combines a header, the beneficiary, the contracted provider,
' the executing professional, the diagnostic hypothesis, the service data and a free-text note.
' Each child is a reference type, so any child left Nothing is simply absent from the output. It
' is one of the types ct_guiasGuiaFaturamento.Items accepts, under the guiaConsulta element name.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_guiaConsulta

    Private identificacaoGuiaField As ct_cabecalhoGuia

    Private beneficiarioField As ct_beneficiario

    ''' <summary>
    ''' Uses the base ct_contratado directly, whereas ct_guiaSP_SADT uses its subclass
    ''' ct_guiaSP_SADTPrestadorExecutante for the provider.
    ''' </summary>
    Private dadosContratadoField As ct_contratado

    Private profissionalExecutanteField As ct_identificacaoProfissional

    ''' <summary>
    ''' Typed as ct_guiaConsultaHipoteseDiagnostica, which adds a list of secondary CID entries on
    ''' top of ct_diagnosticoAtendimento.
    ''' </summary>
    Private hipoteseDiagnosticaField As ct_guiaConsultaHipoteseDiagnostica

    Private dadosAtendimentoField As ct_guiaConsultaDadosAtendimento

    Private observacaoField As String

    '''<remarks/>
    Public Property identificacaoGuia() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaField
        End Get
        Set
            Me.identificacaoGuiaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property beneficiario() As ct_beneficiario
        Get
            Return Me.beneficiarioField
        End Get
        Set
            Me.beneficiarioField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dadosContratado() As ct_contratado
        Get
            Return Me.dadosContratadoField
        End Get
        Set
            Me.dadosContratadoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property profissionalExecutante() As ct_identificacaoProfissional
        Get
            Return Me.profissionalExecutanteField
        End Get
        Set
            Me.profissionalExecutanteField = value
        End Set
    End Property

    '''<remarks/>
    Public Property hipoteseDiagnostica() As ct_guiaConsultaHipoteseDiagnostica
        Get
            Return Me.hipoteseDiagnosticaField
        End Get
        Set
            Me.hipoteseDiagnosticaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property dadosAtendimento() As ct_guiaConsultaDadosAtendimento
        Get
            Return Me.dadosAtendimentoField
        End Get
        Set
            Me.dadosAtendimentoField = value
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
