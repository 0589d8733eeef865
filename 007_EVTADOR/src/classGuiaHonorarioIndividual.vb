' Observação: Para gerar o código de classe gerenciado, execute o comando 'xsd' com a opção '/c'.
' Observação: Para gerar o código Visual Basic, execute o comando 'xsd' com a opção '/vb'.

#Region "Partial Classes"

''' <summary>
''' Top-level honorário guide object for XmlSerializer. Each child object property is written as an
''' element only when it is not Nothing, in the order the properties are declared.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaHonorarioIndividual
    Private identificacaoGuiaHonorarioIndividualField As ct_cabecalhoGuia

    ''' <summary>
    ''' Kept as text, so the guide number is written exactly as assigned, leading zeros included;
    ''' Nothing omits it.
    ''' </summary>
    Private numeroGuiaPrincipalField As String

    Private dadosBeneficiarioField As ct_beneficiario

    Private contratadoField As ct_contratado

    ''' <summary>
    ''' Typed as the ct_contratado subclass below, so besides the contractor fields it carries the
    ''' executing professional, the position and the accommodation.
    ''' </summary>
    Private contratadoExecutanteField As ct_guiaHonorarioIndividualContratadoExecutante

    ''' <summary>
    ''' Typed as the ct_procedimentosRealizados subclass below, which adds a grand total after the
    ''' inherited procedure list.
    ''' </summary>
    Private procedimentosExamesRealizadosField As ct_guiaHonorarioIndividualProcedimentosExamesRealizados

    Private observacaoField As String

    Public Property identificacaoGuiaHonorarioIndividual() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaHonorarioIndividualField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoGuiaHonorarioIndividualField = value
        End Set
    End Property

    Public Property numeroGuiaPrincipal() As String
        Get
            Return Me.numeroGuiaPrincipalField
        End Get
        Set(ByVal value As String)
            Me.numeroGuiaPrincipalField = value
        End Set
    End Property

    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set(ByVal value As ct_beneficiario)
            Me.dadosBeneficiarioField = value
        End Set
    End Property

    Public Property contratado() As ct_contratado
        Get
            Return Me.contratadoField
        End Get
        Set(ByVal value As ct_contratado)
            Me.contratadoField = value
        End Set
    End Property

    Public Property contratadoExecutante() As ct_guiaHonorarioIndividualContratadoExecutante
        Get
            Return Me.contratadoExecutanteField
        End Get
        Set(ByVal value As ct_guiaHonorarioIndividualContratadoExecutante)
            Me.contratadoExecutanteField = value
        End Set
    End Property

    Public Property procedimentosExamesRealizados() As ct_guiaHonorarioIndividualProcedimentosExamesRealizados
        Get
            Return Me.procedimentosExamesRealizadosField
        End Get
        Set(ByVal value As ct_guiaHonorarioIndividualProcedimentosExamesRealizados)
            Me.procedimentosExamesRealizadosField = value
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
''' Anonymous type written inside the contratadoExecutante element. The members inherited from
''' ct_contratado come first, then identificacaoProfissional, posicaoProfissional and, when its flag
''' is set, tipoAcomodacao.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaHonorarioIndividualContratadoExecutante
    Inherits ct_contratado

    Private identificacaoProfissionalField As ct_profissionalExecutante

    ''' <summary>
    ''' Has no Specified flag, so posicaoProfissional is always written and holds the enum's default
    ''' when never assigned.
    ''' </summary>
    Private posicaoProfissionalField As st_posicaoProfissao

    Private tipoAcomodacaoField As st_tipoAcomodacao

    Private tipoAcomodacaoFieldSpecified As Boolean

    Public Property identificacaoProfissional() As ct_profissionalExecutante
        Get
            Return Me.identificacaoProfissionalField
        End Get
        Set(ByVal value As ct_profissionalExecutante)
            Me.identificacaoProfissionalField = value
        End Set
    End Property

    Public Property posicaoProfissional() As st_posicaoProfissao
        Get
            Return Me.posicaoProfissionalField
        End Get
        Set(ByVal value As st_posicaoProfissao)
            Me.posicaoProfissionalField = value
        End Set
    End Property

    Public Property tipoAcomodacao() As st_tipoAcomodacao
        Get
            Return Me.tipoAcomodacaoField
        End Get
        Set(ByVal value As st_tipoAcomodacao)
            Me.tipoAcomodacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Must be True for tipoAcomodacao to be written, and XmlSerializer sets it to True when it
    ''' reads XML that contains the element.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property tipoAcomodacaoSpecified() As Boolean
        Get
            Return Me.tipoAcomodacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.tipoAcomodacaoFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Extends the generic performed-procedure list, so the XML holds the repeated
''' procedimentoRealizado elements first and totalGeralHonorario last. For example, two items plus
''' totalGeralHonorario 350.00 with its flag True give two procedimentoRealizado elements followed
''' by one totalGeralHonorario.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaHonorarioIndividualProcedimentosExamesRealizados
    Inherits ct_procedimentosRealizados

    ''' <summary>
    ''' The total is stored as assigned and nothing here sums the procedimentoRealizado values. It
    ''' is written only when totalGeralHonorarioSpecified is True, so an unflagged 0 never reaches
    ''' the XML.
    ''' </summary>
    Private totalGeralHonorarioField As Decimal

    Private totalGeralHonorarioFieldSpecified As Boolean

    Public Property totalGeralHonorario() As Decimal
        Get
            Return Me.totalGeralHonorarioField
        End Get
        Set(ByVal value As Decimal)
            Me.totalGeralHonorarioField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property totalGeralHonorarioSpecified() As Boolean
        Get
            Return Me.totalGeralHonorarioFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalGeralHonorarioFieldSpecified = value
        End Set
    End Property
End Class


#End Region
