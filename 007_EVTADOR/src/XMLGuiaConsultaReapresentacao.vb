' Defines the consultation re-presentation guide as objects that XmlSerializer reads and writes in
' the TISS schema namespace. The outer class holds each part of the guide as a child object. Its
' hipoteseDiagnostica part is the nested class below, which extends ct_diagnosticoAtendimento and
' adds a list of secondary diagnoses. Nothing here validates or computes values: a caller fills
' the properties, and the serializer turns each one that is not Nothing into an element.
#Region "Partial Classes"

''' <summary>
''' Every property is a plain read/write pair with no checks. None is marked IsNullable, so a
''' property left as Nothing is omitted from the XML. identificacaoGuia, beneficiario and the rest
''' appear only once they are assigned.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaConsultaReapresentacao

    Private identificacaoGuiaField As ct_cabecalhoGuia

    Private beneficiarioField As ct_beneficiario

    Private dadosContratadoField As ct_contratado

    Private profissionalExecutanteField As ct_identificacaoProfissional

    Private hipoteseDiagnosticaField As ct_guiaConsultaReapresentacaoHipoteseDiagnostica

    Private dadosAtendimentoField As ct_atendimentoConsultaReapr

    ''' <summary>
    ''' A Nothing observacao writes no element, while an empty string writes an empty observacao
    ''' element.
    ''' </summary>
    Private observacaoField As String

    Public Property identificacaoGuia() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoGuiaField = value
        End Set
    End Property

    Public Property beneficiario() As ct_beneficiario
        Get
            Return Me.beneficiarioField
        End Get
        Set(ByVal value As ct_beneficiario)
            Me.beneficiarioField = value
        End Set
    End Property

    Public Property dadosContratado() As ct_contratado
        Get
            Return Me.dadosContratadoField
        End Get
        Set(ByVal value As ct_contratado)
            Me.dadosContratadoField = value
        End Set
    End Property

    Public Property profissionalExecutante() As ct_identificacaoProfissional
        Get
            Return Me.profissionalExecutanteField
        End Get
        Set(ByVal value As ct_identificacaoProfissional)
            Me.profissionalExecutanteField = value
        End Set
    End Property

    Public Property hipoteseDiagnostica() As ct_guiaConsultaReapresentacaoHipoteseDiagnostica
        Get
            Return Me.hipoteseDiagnosticaField
        End Get
        Set(ByVal value As ct_guiaConsultaReapresentacaoHipoteseDiagnostica)
            Me.hipoteseDiagnosticaField = value
        End Set
    End Property

    Public Property dadosAtendimento() As ct_atendimentoConsultaReapr
        Get
            Return Me.dadosAtendimentoField
        End Get
        Set(ByVal value As ct_atendimentoConsultaReapr)
            Me.dadosAtendimentoField = value
        End Set
    End Property

    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set(ByVal value As String)
            Me.observacaoField = value
        End Set
    End Property
End Class

''' <summary>
''' Has no type name of its own (AnonymousType) and is serialized as the content of the
''' hipoteseDiagnostica element. The members inherited from ct_diagnosticoAtendimento are written
''' before diagnosticoSecundario.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaConsultaReapresentacaoHipoteseDiagnostica
    Inherits ct_diagnosticoAtendimento

    Private diagnosticoSecundarioField() As ct_diagnostico

    ''' <summary>
    ''' Written as a diagnosticoSecundario wrapper element with one CID child per array entry; for
    ''' example, two ct_diagnostico entries give two CID children. A Nothing array writes no
    ''' wrapper, while an empty array writes an empty one. IsNullable:=False means Nothing entries
    ''' are skipped rather than written as nil.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("CID", IsNullable:=False)> _
    Public Property diagnosticoSecundario() As ct_diagnostico()
        Get
            Return Me.diagnosticoSecundarioField
        End Get
        Set(ByVal value As ct_diagnostico())
            Me.diagnosticoSecundarioField = value
        End Set
    End Property
End Class

#End Region
