' Observação: Para gerar o código de classe gerenciado, execute o comando 'xsd' com a opção '/c'.
' Observação: Para gerar o código Visual Basic, execute o comando 'xsd' com a opção '/vb'.

#Region "Partial Classes"

''' <summary>
''' Beneficiary data for the dental guide. It extends ct_beneficiario, so the base beneficiary
''' elements are written first, followed by nomeEmpresa, numeroTelefone and nomeTitular, each
''' omitted when Nothing.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologiaDadosBeneficiario
    Inherits ct_beneficiario

    Private nomeEmpresaField As String

    ''' <summary>
    ''' Kept as text, so separators and leading zeros in the phone number are written as given.
    ''' </summary>
    Private numeroTelefoneField As String

    Private nomeTitularField As String

    Public Property nomeEmpresa() As String
        Get
            Return Me.nomeEmpresaField
        End Get
        Set(ByVal value As String)
            Me.nomeEmpresaField = value
        End Set
    End Property

    Public Property numeroTelefone() As String
        Get
            Return Me.numeroTelefoneField
        End Get
        Set(ByVal value As String)
            Me.numeroTelefoneField = value
        End Set
    End Property

    Public Property nomeTitular() As String
        Get
            Return Me.nomeTitularField
        End Get
        Set(ByVal value As String)
            Me.nomeTitularField = value
        End Set
    End Property
End Class

''' <summary>
''' Groups two separate parts of the dental guide: the contracted provider and the executing
''' professional. Each is written as its own child element when it is not Nothing.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologiaDadosContratadoExecutante

    ''' <summary>
    ''' Typed as the ct_contratado subclass below, which adds the professional council to the base
    ''' contractor data.
    ''' </summary>
    Private dadosContratadoField As ct_guiaOdontologiaDadosContratadoExecutanteDadosContratado

    Private dadosExecutanteField As ct_profissionalExecutante

    Public Property dadosContratado() As ct_guiaOdontologiaDadosContratadoExecutanteDadosContratado
        Get
            Return Me.dadosContratadoField
        End Get
        Set(ByVal value As ct_guiaOdontologiaDadosContratadoExecutanteDadosContratado)
            Me.dadosContratadoField = value
        End Set
    End Property

    Public Property dadosExecutante() As ct_profissionalExecutante
        Get
            Return Me.dadosExecutanteField
        End Get
        Set(ByVal value As ct_profissionalExecutante)
            Me.dadosExecutanteField = value
        End Set
    End Property
End Class

''' <summary>
''' The inherited ct_contratado elements are written before conselhoProfissional.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologiaDadosContratadoExecutanteDadosContratado
    Inherits ct_contratado

    Private conselhoProfissionalField As ct_conselhoProfissional

    Public Property conselhoProfissional() As ct_conselhoProfissional
        Get
            Return Me.conselhoProfissionalField
        End Get
        Set(ByVal value As ct_conselhoProfissional)
            Me.conselhoProfissionalField = value
        End Set
    End Property
End Class

''' <summary>
''' Dental procedure list with its totals. The items come first as repeated elements, then the three
''' totals, each gated by its own Specified flag.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologiaProcedimentosExecutados

    Private procedimentoExecutadoField() As ct_guiaOdontologiaProcedimentosExecutadosProcedimentoExecutado

    ''' <summary>
    ''' The totals are held as assigned. This class does not compute them from
    ''' procedimentoExecutado, so adding or changing an item leaves them as they were.
    ''' </summary>
    Private quantidadeTotalUSField As Decimal

    Private quantidadeTotalUSFieldSpecified As Boolean

    Private valorTotalField As Decimal

    Private valorTotalFieldSpecified As Boolean

    Private totalFranquiaCoparticipacaoField As Decimal

    Private totalFranquiaCoparticipacaoFieldSpecified As Boolean

    ''' <summary>
    ''' Each array entry becomes a procedimentoExecutado element directly under this one, with no
    ''' wrapper; a Nothing or empty array writes no items.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("procedimentoExecutado")> _
    Public Property procedimentoExecutado() As ct_guiaOdontologiaProcedimentosExecutadosProcedimentoExecutado()
        Get
            Return Me.procedimentoExecutadoField
        End Get
        Set(ByVal value As ct_guiaOdontologiaProcedimentosExecutadosProcedimentoExecutado())
            Me.procedimentoExecutadoField = value
        End Set
    End Property

    Public Property quantidadeTotalUS() As Decimal
        Get
            Return Me.quantidadeTotalUSField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeTotalUSField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes quantidadeTotalUS only when this is True; a total of 12 with the flag
    ''' False is left out. On reading, the flag turns True when the element appears, and valorTotal
    ''' and totalFranquiaCoparticipacao follow the same rule with their own flags.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property quantidadeTotalUSSpecified() As Boolean
        Get
            Return Me.quantidadeTotalUSFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantidadeTotalUSFieldSpecified = value
        End Set
    End Property

    Public Property valorTotal() As Decimal
        Get
            Return Me.valorTotalField
        End Get
        Set(ByVal value As Decimal)
            Me.valorTotalField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorTotalFieldSpecified = value
        End Set
    End Property

    Public Property totalFranquiaCoparticipacao() As Decimal
        Get
            Return Me.totalFranquiaCoparticipacaoField
        End Get
        Set(ByVal value As Decimal)
            Me.totalFranquiaCoparticipacaoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property totalFranquiaCoparticipacaoSpecified() As Boolean
        Get
            Return Me.totalFranquiaCoparticipacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalFranquiaCoparticipacaoFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Each procedure extends ct_procedimentoOdontologia, so the base procedure elements are written
''' before dataRealizacao.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaOdontologiaProcedimentosExecutadosProcedimentoExecutado
    Inherits ct_procedimentoOdontologia

    Private dataRealizacaoField As Date

    ''' <summary>
    ''' Written as xs:date, which drops the time of day. It has no Specified flag, so an unassigned
    ''' date still goes out as the year-0001 default.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataRealizacao() As Date
        Get
            Return Me.dataRealizacaoField
        End Get
        Set(ByVal value As Date)
            Me.dataRealizacaoField = value
        End Set
    End Property
End Class

#End Region
