' Defines data classes that XmlSerializer maps to and from XML in the schema namespace set on each
' type. The messages covered are eligibility replies, authorization situations for medical and
' dental procedures, batch and protocol status, and the payer identification they share. The
' classes hold no logic: each public property reads or writes one private field, and the
' serializer does the work by reflecting over the attributes. Larger types nest smaller ones: a
' batch status holds guias, whose details hold procedure arrays, and authorizations hold requested
' items with their denial reasons. Optional value-type elements are paired with an XmlIgnore'd
' Specified flag, which the serializer checks before writing and sets when it reads the element.
Imports System.Xml.Serialization

''' <summary>
''' Wraps a schema choice between two forms of payer identification. Exactly one child element is
''' written, and the serializer picks it from the runtime type held in Item. DebuggerStepThrough
''' makes the debugger skip over these trivial accessors, and Serializable lets the private fields,
''' Specified flags included, travel through runtime serialization as well.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_identificacaoFontePagadora
    
    ''' <summary>
    ''' Typed Object because the two payer forms share no common base type here. It holds whichever
    ''' form was read from XML or assigned by code.
    ''' </summary>
    Private itemField As Object
    
    ''' <summary>
    ''' The serializer maps the element name to the runtime type. An EntidadeNaoRegulada instance is
    ''' written as entidadeNaoRegulada and an OperadoraRegulada instance as operadoraRegulada, and
    ''' reading reverses this. The setter accepts any object, but any other type makes serialization
    ''' fail; Nothing writes no child at all.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("entidadeNaoRegulada", GetType(EVTADOR.ct_identificacaoFontePagadoraEntidadeNaoRegulada)),  _
     System.Xml.Serialization.XmlElementAttribute("operadoraRegulada", GetType(EVTADOR.ct_identificacaoFontePagadoraOperadoraRegulada))>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(ByVal value As Object)
            Me.itemField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Anonymous type: it has no schema type name of its own and appears only as the
''' entidadeNaoRegulada child of the payer choice.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_identificacaoFontePagadoraEntidadeNaoRegulada
    
    ''' <summary>
    ''' Plain string with no DataType, so the text is written exactly as assigned. Nothing in this
    ''' class checks the format of the identifier.
    ''' </summary>
    Private cNPJField As String
    
    ''' <summary>
    ''' Nothing omits the element, while an empty string writes an empty element.
    ''' </summary>
    Private nomeOperadoraEntidadeField As String
    
    Public Property CNPJ() As String
        Get
            Return Me.cNPJField
        End Get
        Set(ByVal value As String)
            Me.cNPJField = value
        End Set
    End Property
    
    Public Property nomeOperadoraEntidade() As String
        Get
            Return Me.nomeOperadoraEntidadeField
        End Get
        Set(ByVal value As String)
            Me.nomeOperadoraEntidadeField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Anonymous type for the operadoraRegulada choice. Unlike the unregulated form it also carries
''' registroANS, and its elements follow declaration order: registroANS, CNPJ, nomeOperadora.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_identificacaoFontePagadoraOperadoraRegulada
    
    ''' <summary>
    ''' Kept as text, so leading zeros survive; nothing here checks length or digits.
    ''' </summary>
    Private registroANSField As String
    
    Private cNPJField As String
    
    Private nomeOperadoraField As String
    
    Public Property registroANS() As String
        Get
            Return Me.registroANSField
        End Get
        Set(ByVal value As String)
            Me.registroANSField = value
        End Set
    End Property
    
    Public Property CNPJ() As String
        Get
            Return Me.cNPJField
        End Get
        Set(ByVal value As String)
            Me.cNPJField = value
        End Set
    End Property
    
    Public Property nomeOperadora() As String
        Get
            Return Me.nomeOperadoraField
        End Get
        Set(ByVal value As String)
            Me.nomeOperadoraField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Cancellation receipt data for one guide. It inherits the guide header from ct_cabecalhoGuia, and
''' the serializer writes those inherited elements before statusCancelamento and observacao.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_reciboCancelaGuiaDadosGuia
    Inherits ct_cabecalhoGuia
    
    ''' <summary>
    ''' Enum field with no Specified partner, so the element is always written. A fresh instance
    ''' sends whatever the enum's zero value is.
    ''' </summary>
    Private statusCancelamentoField As st_statusCancelamento
    
    ''' <summary>
    ''' Nothing omits observacao entirely, while an empty string writes an empty element.
    ''' </summary>
    Private observacaoField As String
    
    Public Property statusCancelamento() As st_statusCancelamento
        Get
            Return Me.statusCancelamentoField
        End Get
        Set(ByVal value As st_statusCancelamento)
            Me.statusCancelamentoField = value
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
''' Eligibility reply made of the payer, the beneficiary, a yes/no answer and a denial reason.
''' Nothing in the class ties the reason to the answer, so code that fills it must keep the two
''' consistent.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_retornoElegibilidade
    
    ''' <summary>
    ''' Reuses the payer choice wrapper, so one of the two payer forms is nested inside
    ''' dadosOperadora.
    ''' </summary>
    Private dadosOperadoraField As ct_identificacaoFontePagadora
    
    Private dadosBeneficiarioField As ct_beneficiario
    
    ''' <summary>
    ''' Boolean with no Specified flag, so it is always serialized. An instance that was never set
    ''' sends false instead of leaving the answer out.
    ''' </summary>
    Private respostaSolicitacaoField As Boolean
    
    ''' <summary>
    ''' Nothing omits motivoNegacao. Setting respostaSolicitacao to True does not clear it.
    ''' </summary>
    Private motivoNegacaoField As ct_motivoGlosa
    
    Public Property dadosOperadora() As ct_identificacaoFontePagadora
        Get
            Return Me.dadosOperadoraField
        End Get
        Set(ByVal value As ct_identificacaoFontePagadora)
            Me.dadosOperadoraField = value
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
    
    Public Property respostaSolicitacao() As Boolean
        Get
            Return Me.respostaSolicitacaoField
        End Get
        Set(ByVal value As Boolean)
            Me.respostaSolicitacaoField = value
        End Set
    End Property
    
    Public Property motivoNegacao() As ct_motivoGlosa
        Get
            Return Me.motivoNegacaoField
        End Get
        Set(ByVal value As ct_motivoGlosa)
            Me.motivoNegacaoField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Holder for repeated authorization entries that adds no wrapper element of its own around them.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoAutorizacao
    
    Private dadosAutorizacaoField() As ct_situacaoAutorizacaoDadosAutorizacao
    
    ''' <summary>
    ''' XmlElement on an array means no wrapper: each entry becomes a sibling dadosAutorizacao
    ''' element directly inside this type. Three entries give three elements in array order, and
    ''' Nothing or an empty array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("dadosAutorizacao")>  _
    Public Property dadosAutorizacao() As ct_situacaoAutorizacaoDadosAutorizacao()
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set(ByVal value As ct_situacaoAutorizacaoDadosAutorizacao())
            Me.dadosAutorizacaoField = value
        End Set
    End Property
    
End Class

''' <summary>
''' One authorization entry. The ct_autorizacaoProcedimento elements come first through inheritance,
''' followed by the dental totals and then the authorized daily-extension block.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoAutorizacaoDadosAutorizacao
    Inherits ct_autorizacaoProcedimento
    
    ''' <summary>
    ''' Reference to an anonymous totals type; Nothing omits the totalOdonto element.
    ''' </summary>
    Private totalOdontoField As ct_situacaoAutorizacaoDadosAutorizacaoTotalOdonto
    
    ''' <summary>
    ''' No XmlElement renames this property, so its odd ct_ prefix is also the element name written
    ''' to the XML.
    ''' </summary>
    Private ct_diariaProrrogacaoAutorizadaField As ct_situacaoAutorizacaoDadosAutorizacaoCt_diariaProrrogacaoAutorizada
    
    Public Property totalOdonto() As ct_situacaoAutorizacaoDadosAutorizacaoTotalOdonto
        Get
            Return Me.totalOdontoField
        End Get
        Set(ByVal value As ct_situacaoAutorizacaoDadosAutorizacaoTotalOdonto)
            Me.totalOdontoField = value
        End Set
    End Property
    
    Public Property ct_diariaProrrogacaoAutorizada() As ct_situacaoAutorizacaoDadosAutorizacaoCt_diariaProrrogacaoAutorizada
        Get
            Return Me.ct_diariaProrrogacaoAutorizadaField
        End Get
        Set(ByVal value As ct_situacaoAutorizacaoDadosAutorizacaoCt_diariaProrrogacaoAutorizada)
            Me.ct_diariaProrrogacaoAutorizadaField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Dental totals nested in an authorization entry. It has the same shape as
''' ct_autorizacaoProcedimentoOdontoTotalOdonto but is a separate type, so an instance of one cannot
''' be assigned where the other is expected.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoAutorizacaoDadosAutorizacaoTotalOdonto
    
    ''' <summary>
    ''' Decimal cannot be Nothing, so whether the element is present is tracked by the companion
    ''' flag below.
    ''' </summary>
    Private totalvalorField As Decimal
    
    ''' <summary>
    ''' The serializer writes totalvalor only when this flag is True, and sets it True when it reads
    ''' the element. For example, totalvalor = 150.00 with the flag False sends no totalvalor
    ''' element at all, because assigning the value never raises the flag.
    ''' </summary>
    Private totalvalorFieldSpecified As Boolean
    
    Private totalFranquiaCoparticipacaoField As Decimal
    
    Private totalFranquiaCoparticipacaoFieldSpecified As Boolean
    
    Private totalquantidadeUSField As Decimal
    
    Private totalquantidadeUSFieldSpecified As Boolean
    
    Public Property totalvalor() As Decimal
        Get
            Return Me.totalvalorField
        End Get
        Set(ByVal value As Decimal)
            Me.totalvalorField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnore keeps the flag out of the XML itself. The serializer still pairs it with
    ''' totalvalor through the Specified suffix on the property name.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalvalorSpecified() As Boolean
        Get
            Return Me.totalvalorFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalvalorFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' Same value-and-flag pairing as totalvalor. A total of 0 that must be sent still needs its
    ''' flag set, since 0 with the flag False is simply omitted.
    ''' </summary>
    Public Property totalFranquiaCoparticipacao() As Decimal
        Get
            Return Me.totalFranquiaCoparticipacaoField
        End Get
        Set(ByVal value As Decimal)
            Me.totalFranquiaCoparticipacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalFranquiaCoparticipacaoSpecified() As Boolean
        Get
            Return Me.totalFranquiaCoparticipacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalFranquiaCoparticipacaoFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' Presence depends only on totalquantidadeUSSpecified, so a value of 12 with the flag False is
    ''' dropped when writing.
    ''' </summary>
    Public Property totalquantidadeUS() As Decimal
        Get
            Return Me.totalquantidadeUSField
        End Get
        Set(ByVal value As Decimal)
            Me.totalquantidadeUSField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalquantidadeUSSpecified() As Boolean
        Get
            Return Me.totalquantidadeUSFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalquantidadeUSFieldSpecified = value
        End Set
    End Property
    
End Class

''' <summary>
''' Authorized daily extension. It inherits the requested-extension elements from
''' ct_diariaProrrogacao and appends the authorized accommodation, the authorized quantity and one
''' denial reason.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoAutorizacaoDadosAutorizacaoCt_diariaProrrogacaoAutorizada
    Inherits ct_diariaProrrogacao
    
    ''' <summary>
    ''' Enum with a Specified partner. Leaving tipoAcomodacaoAutorizadaSpecified False omits the
    ''' element, which keeps "not decided" apart from the enum's zero value.
    ''' </summary>
    Private tipoAcomodacaoAutorizadaField As st_tipoAcomodacao
    
    Private tipoAcomodacaoAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' Optional decimal. For example, quantidadeAutorizada = 5 reaches the XML only once
    ''' quantidadeAutorizadaSpecified is True.
    ''' </summary>
    Private quantidadeAutorizadaField As Decimal
    
    Private quantidadeAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' A single reason, unlike the arrays of reasons used on whole authorizations and on items;
    ''' Nothing omits it.
    ''' </summary>
    Private motivoGlosaField As ct_motivoGlosa
    
    Public Property tipoAcomodacaoAutorizada() As st_tipoAcomodacao
        Get
            Return Me.tipoAcomodacaoAutorizadaField
        End Get
        Set(ByVal value As st_tipoAcomodacao)
            Me.tipoAcomodacaoAutorizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoAcomodacaoAutorizadaSpecified() As Boolean
        Get
            Return Me.tipoAcomodacaoAutorizadaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.tipoAcomodacaoAutorizadaFieldSpecified = value
        End Set
    End Property
    
    Public Property quantidadeAutorizada() As Decimal
        Get
            Return Me.quantidadeAutorizadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeAutorizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeAutorizadaSpecified() As Boolean
        Get
            Return Me.quantidadeAutorizadaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantidadeAutorizadaFieldSpecified = value
        End Set
    End Property
    
    Public Property motivoGlosa() As ct_motivoGlosa
        Get
            Return Me.motivoGlosaField
        End Get
        Set(ByVal value As ct_motivoGlosa)
            Me.motivoGlosaField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Authorization of a guide's procedures: header, overall status, denial reasons, beneficiary,
''' authorized provider, admission data and item list. ct_situacaoAutorizacaoDadosAutorizacao
''' extends this class, so these members are serialized ahead of that subclass's own.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_autorizacaoProcedimento
    
    Private identificacaoAutorizacaoField As ct_cabecalhoGuia
    
    ''' <summary>
    ''' When the element is absent on read, the field stays at the enum's zero value. Readers
    ''' therefore need to check statusSolicitacaoSpecified before trusting it.
    ''' </summary>
    Private statusSolicitacaoField As st_statusSolicitacao
    
    ''' <summary>
    ''' The serializer writes statusSolicitacao only while this flag is True.
    ''' </summary>
    Private statusSolicitacaoFieldSpecified As Boolean
    
    ''' <summary>
    ''' Array of reasons serialized under the motivoNegativa wrapper shown on the property.
    ''' </summary>
    Private motivoNegativaField() As ct_motivoGlosa
    
    Private beneficiarioField As ct_beneficiario
    
    Private prestadorAutorizadoField As ct_contratado
    
    Private dadosAutorizacaoField As ct_autorizacaoGuiaInternacao
    
    Private procedimentosField() As ct_itemSolicitacao
    
    Public Property identificacaoAutorizacao() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoAutorizacaoField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoAutorizacaoField = value
        End Set
    End Property
    
    Public Property statusSolicitacao() As st_statusSolicitacao
        Get
            Return Me.statusSolicitacaoField
        End Get
        Set(ByVal value As st_statusSolicitacao)
            Me.statusSolicitacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property statusSolicitacaoSpecified() As Boolean
        Get
            Return Me.statusSolicitacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.statusSolicitacaoFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlArrayItem on an array property produces a wrapper element named motivoNegativa, with one
    ''' motivoGlosa child per entry and the items not marked nillable. Nothing omits the wrapper,
    ''' while an empty array writes an empty wrapper element.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("motivoGlosa", IsNullable:=false)>  _
    Public Property motivoNegativa() As ct_motivoGlosa()
        Get
            Return Me.motivoNegativaField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.motivoNegativaField = value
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
    
    Public Property prestadorAutorizado() As ct_contratado
        Get
            Return Me.prestadorAutorizadoField
        End Get
        Set(ByVal value As ct_contratado)
            Me.prestadorAutorizadoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Reference type; Nothing omits the dadosAutorizacao element of this class.
    ''' </summary>
    Public Property dadosAutorizacao() As ct_autorizacaoGuiaInternacao
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set(ByVal value As ct_autorizacaoGuiaInternacao)
            Me.dadosAutorizacaoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Produces a procedimentos wrapper with one procedimento child per ct_itemSolicitacao, kept in
    ''' array order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimento", IsNullable:=false)>  _
    Public Property procedimentos() As ct_itemSolicitacao()
        Get
            Return Me.procedimentosField
        End Get
        Set(ByVal value As ct_itemSolicitacao())
            Me.procedimentosField = value
        End Set
    End Property
    
End Class

''' <summary>
''' One requested procedure, carrying the requested and authorized quantities, a per-item status,
''' denial reasons and a note. The batch status details also use it for analysed procedures.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_itemSolicitacao
    
    Private identificacaoProcedimentosField As ct_tabela
    
    ''' <summary>
    ''' Required decimal: with no Specified flag it is always written, and it defaults to 0.
    ''' </summary>
    Private quantidadeSolicitadaField As Decimal
    
    Private quantidadeAutorizadaField As Decimal
    
    ''' <summary>
    ''' The authorized quantity is optional, unlike the requested one. For example,
    ''' quantidadeSolicitada = 3 and quantidadeAutorizada = 2 write both only when this flag is
    ''' True; otherwise only the requested 3 appears.
    ''' </summary>
    Private quantidadeAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' No Specified flag, so every item carries a status even when the authorization's overall
    ''' statusSolicitacao is omitted.
    ''' </summary>
    Private statusSolicitacaoProcedimentoField As st_statusSolicitacao
    
    Private glosasField() As ct_motivoGlosa
    
    Private observacaoField As String
    
    Public Property identificacaoProcedimentos() As ct_tabela
        Get
            Return Me.identificacaoProcedimentosField
        End Get
        Set(ByVal value As ct_tabela)
            Me.identificacaoProcedimentosField = value
        End Set
    End Property
    
    Public Property quantidadeSolicitada() As Decimal
        Get
            Return Me.quantidadeSolicitadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeSolicitadaField = value
        End Set
    End Property
    
    Public Property quantidadeAutorizada() As Decimal
        Get
            Return Me.quantidadeAutorizadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeAutorizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeAutorizadaSpecified() As Boolean
        Get
            Return Me.quantidadeAutorizadaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantidadeAutorizadaFieldSpecified = value
        End Set
    End Property
    
    Public Property statusSolicitacaoProcedimento() As st_statusSolicitacao
        Get
            Return Me.statusSolicitacaoProcedimentoField
        End Get
        Set(ByVal value As st_statusSolicitacao)
            Me.statusSolicitacaoProcedimentoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Item-level reasons use the same motivoGlosa wrapper pattern as motivoNegativa. In this class
    ''' glosas comes after the status element.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("motivoGlosa", IsNullable:=false)>  _
    Public Property glosas() As ct_motivoGlosa()
        Get
            Return Me.glosasField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.glosasField = value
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
''' Dental counterpart of ct_autorizacaoProcedimento, declared separately rather than inherited. It
''' repeats the same leading members, types its items as ct_itemSolicitacaoOdonto and adds a
''' trailing totalOdonto block, so an edit to one class does not carry over to the other.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_autorizacaoProcedimentoOdonto
    
    Private identificacaoAutorizacaoField As ct_cabecalhoGuia
    
    Private statusSolicitacaoField As st_statusSolicitacao
    
    Private statusSolicitacaoFieldSpecified As Boolean
    
    Private motivoNegativaField() As ct_motivoGlosa
    
    Private beneficiarioField As ct_beneficiario
    
    Private prestadorAutorizadoField As ct_contratado
    
    Private dadosAutorizacaoField As ct_autorizacaoGuiaInternacao
    
    ''' <summary>
    ''' Written under the procedimentos wrapper, one procedimento child per dental item.
    ''' </summary>
    Private procedimentosField() As ct_itemSolicitacaoOdonto
    
    ''' <summary>
    ''' Last element of the dental authorization. Its anonymous type mirrors the totals nested in
    ''' ct_situacaoAutorizacaoDadosAutorizacao.
    ''' </summary>
    Private totalOdontoField As ct_autorizacaoProcedimentoOdontoTotalOdonto
    
    Public Property identificacaoAutorizacao() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoAutorizacaoField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoAutorizacaoField = value
        End Set
    End Property
    
    Public Property statusSolicitacao() As st_statusSolicitacao
        Get
            Return Me.statusSolicitacaoField
        End Get
        Set(ByVal value As st_statusSolicitacao)
            Me.statusSolicitacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property statusSolicitacaoSpecified() As Boolean
        Get
            Return Me.statusSolicitacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.statusSolicitacaoFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("motivoGlosa", IsNullable:=false)>  _
    Public Property motivoNegativa() As ct_motivoGlosa()
        Get
            Return Me.motivoNegativaField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.motivoNegativaField = value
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
    
    Public Property prestadorAutorizado() As ct_contratado
        Get
            Return Me.prestadorAutorizadoField
        End Get
        Set(ByVal value As ct_contratado)
            Me.prestadorAutorizadoField = value
        End Set
    End Property
    
    Public Property dadosAutorizacao() As ct_autorizacaoGuiaInternacao
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set(ByVal value As ct_autorizacaoGuiaInternacao)
            Me.dadosAutorizacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimento", IsNullable:=false)>  _
    Public Property procedimentos() As ct_itemSolicitacaoOdonto()
        Get
            Return Me.procedimentosField
        End Get
        Set(ByVal value As ct_itemSolicitacaoOdonto())
            Me.procedimentosField = value
        End Set
    End Property
    
    Public Property totalOdonto() As ct_autorizacaoProcedimentoOdontoTotalOdonto
        Get
            Return Me.totalOdontoField
        End Get
        Set(ByVal value As ct_autorizacaoProcedimentoOdontoTotalOdonto)
            Me.totalOdontoField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Dental requested item. It places tooth or region and face between the procedure identification
''' and the quantities.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_itemSolicitacaoOdonto
    
    Private identificacaoProcedimentosField As ct_tabela
    
    Private denteRegiaoField As ct_denteRegiao
    
    ''' <summary>
    ''' Plain string with no format constraint applied in this class; Nothing omits the face
    ''' element.
    ''' </summary>
    Private faceField As String
    
    ''' <summary>
    ''' Always written with no Specified flag, just like the medical item's requested quantity.
    ''' </summary>
    Private quantidadeSolicitadaField As Decimal
    
    Private quantidadeAutorizadaField As Decimal
    
    Private quantidadeAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' Here glosas comes before statusSolicitacaoProcedimento, the reverse of ct_itemSolicitacao,
    ''' so medical and dental items write these two elements in different orders.
    ''' </summary>
    Private glosasField() As ct_motivoGlosa
    
    Private statusSolicitacaoProcedimentoField As st_statusSolicitacao
    
    Private observacaoField As String
    
    Public Property identificacaoProcedimentos() As ct_tabela
        Get
            Return Me.identificacaoProcedimentosField
        End Get
        Set(ByVal value As ct_tabela)
            Me.identificacaoProcedimentosField = value
        End Set
    End Property
    
    Public Property denteRegiao() As ct_denteRegiao
        Get
            Return Me.denteRegiaoField
        End Get
        Set(ByVal value As ct_denteRegiao)
            Me.denteRegiaoField = value
        End Set
    End Property
    
    Public Property face() As String
        Get
            Return Me.faceField
        End Get
        Set(ByVal value As String)
            Me.faceField = value
        End Set
    End Property
    
    Public Property quantidadeSolicitada() As Decimal
        Get
            Return Me.quantidadeSolicitadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeSolicitadaField = value
        End Set
    End Property
    
    Public Property quantidadeAutorizada() As Decimal
        Get
            Return Me.quantidadeAutorizadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeAutorizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeAutorizadaSpecified() As Boolean
        Get
            Return Me.quantidadeAutorizadaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantidadeAutorizadaFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' Same motivoGlosa wrapper pattern as the medical item, only placed earlier in the element
    ''' sequence.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("motivoGlosa", IsNullable:=false)>  _
    Public Property glosas() As ct_motivoGlosa()
        Get
            Return Me.glosasField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.glosasField = value
        End Set
    End Property
    
    Public Property statusSolicitacaoProcedimento() As st_statusSolicitacao
        Get
            Return Me.statusSolicitacaoProcedimentoField
        End Get
        Set(ByVal value As st_statusSolicitacao)
            Me.statusSolicitacaoProcedimentoField = value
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
''' Anonymous totals block for ct_autorizacaoProcedimentoOdonto. Each of its three decimals is sent
''' only while its own Specified flag is True.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_autorizacaoProcedimentoOdontoTotalOdonto
    
    Private totalvalorField As Decimal
    
    ''' <summary>
    ''' Controls whether totalvalor is written and is set when the element is read.
    ''' </summary>
    Private totalvalorFieldSpecified As Boolean
    
    Private totalFranquiaCoparticipacaoField As Decimal
    
    ''' <summary>
    ''' Controls whether totalFranquiaCoparticipacao is written, independently of the other two
    ''' totals.
    ''' </summary>
    Private totalFranquiaCoparticipacaoFieldSpecified As Boolean
    
    Private totalquantidadeUSField As Decimal
    
    ''' <summary>
    ''' Controls whether totalquantidadeUS is written; a value of 0 with this flag True is still
    ''' sent.
    ''' </summary>
    Private totalquantidadeUSFieldSpecified As Boolean
    
    Public Property totalvalor() As Decimal
        Get
            Return Me.totalvalorField
        End Get
        Set(ByVal value As Decimal)
            Me.totalvalorField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalvalorSpecified() As Boolean
        Get
            Return Me.totalvalorFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalvalorFieldSpecified = value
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
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalFranquiaCoparticipacaoSpecified() As Boolean
        Get
            Return Me.totalFranquiaCoparticipacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalFranquiaCoparticipacaoFieldSpecified = value
        End Set
    End Property
    
    Public Property totalquantidadeUS() As Decimal
        Get
            Return Me.totalquantidadeUSField
        End Get
        Set(ByVal value As Decimal)
            Me.totalquantidadeUSField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalquantidadeUSSpecified() As Boolean
        Get
            Return Me.totalquantidadeUSFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.totalquantidadeUSFieldSpecified = value
        End Set
    End Property
    
End Class

''' <summary>
''' Status of one submitted batch: protocol status, identifiers, send date, the processed, released
''' and denied amounts, and the per-guide details.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_statusLote
    
    Private statusProtocoloField As st_statusProtocolo
    
    ''' <summary>
    ''' Governs statusProtocolo only. The separate status field further down has no such flag.
    ''' </summary>
    Private statusProtocoloFieldSpecified As Boolean
    
    Private numeroProtocoloField As String
    
    ''' <summary>
    ''' Mapped as xs:integer but held as a String, so the number is never converted through a
    ''' numeric type and any digit count fits. Nothing in this class checks that the text is all
    ''' digits.
    ''' </summary>
    Private numeroLoteField As String
    
    ''' <summary>
    ''' Non-nullable Date with no Specified flag, so it is always written. An unset value is
    ''' Date.MinValue and goes out as 0001-01-01.
    ''' </summary>
    Private dataEnvioLoteField As Date
    
    Private numeroFaturaField As String
    
    ''' <summary>
    ''' Each of the three amounts has its own flag. For example, valorProcessado = 1000,
    ''' valorLiberado = 800 and valorGlosa = 200 with only the first two flags set writes just the
    ''' processed and released amounts. Nothing here checks that released plus denied equals
    ''' processed.
    ''' </summary>
    Private valorProcessadoField As Decimal
    
    Private valorProcessadoFieldSpecified As Boolean
    
    Private valorLiberadoField As Decimal
    
    Private valorLiberadoFieldSpecified As Boolean
    
    Private valorGlosaField As Decimal
    
    Private valorGlosaFieldSpecified As Boolean
    
    ''' <summary>
    ''' Same enum type as statusProtocolo, but always written because it has no Specified partner.
    ''' </summary>
    Private statusField As st_statusProtocolo
    
    ''' <summary>
    ''' Nothing omits the guias element.
    ''' </summary>
    Private guiasField As ct_statusLoteGuias
    
    Public Property statusProtocolo() As st_statusProtocolo
        Get
            Return Me.statusProtocoloField
        End Get
        Set(ByVal value As st_statusProtocolo)
            Me.statusProtocoloField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property statusProtocoloSpecified() As Boolean
        Get
            Return Me.statusProtocoloFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.statusProtocoloFieldSpecified = value
        End Set
    End Property
    
    Public Property numeroProtocolo() As String
        Get
            Return Me.numeroProtocoloField
        End Get
        Set(ByVal value As String)
            Me.numeroProtocoloField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set(ByVal value As String)
            Me.numeroLoteField = value
        End Set
    End Property
    
    ''' <summary>
    ''' DataType date writes only the year-month-day part. Any time of day on the value is dropped
    ''' when writing, and reading gives midnight.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataEnvioLote() As Date
        Get
            Return Me.dataEnvioLoteField
        End Get
        Set(ByVal value As Date)
            Me.dataEnvioLoteField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Same text-held integer mapping as numeroLote.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property numeroFatura() As String
        Get
            Return Me.numeroFaturaField
        End Get
        Set(ByVal value As String)
            Me.numeroFaturaField = value
        End Set
    End Property
    
    Public Property valorProcessado() As Decimal
        Get
            Return Me.valorProcessadoField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProcessadoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorProcessadoSpecified() As Boolean
        Get
            Return Me.valorProcessadoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorProcessadoFieldSpecified = value
        End Set
    End Property
    
    Public Property valorLiberado() As Decimal
        Get
            Return Me.valorLiberadoField
        End Get
        Set(ByVal value As Decimal)
            Me.valorLiberadoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorLiberadoSpecified() As Boolean
        Get
            Return Me.valorLiberadoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorLiberadoFieldSpecified = value
        End Set
    End Property
    
    Public Property valorGlosa() As Decimal
        Get
            Return Me.valorGlosaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorGlosaSpecified() As Boolean
        Get
            Return Me.valorGlosaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaFieldSpecified = value
        End Set
    End Property
    
    Public Property status() As st_statusProtocolo
        Get
            Return Me.statusField
        End Get
        Set(ByVal value As st_statusProtocolo)
            Me.statusField = value
        End Set
    End Property
    
    Public Property guias() As ct_statusLoteGuias
        Get
            Return Me.guiasField
        End Get
        Set(ByVal value As ct_statusLoteGuias)
            Me.guiasField = value
        End Set
    End Property
    
End Class

''' <summary>
''' List of per-guide details in which medical and dental entries may be mixed in any order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_statusLoteGuias
    
    Private itemsField() As Object
    
    ''' <summary>
    ''' Elements are written in array order, each named from its runtime type: detalheguiaMedica for
    ''' the medical detail and detalheguiaOdonto for the dental one. For example, an array holding
    ''' medical, dental, medical writes three children in that sequence, and any other object type
    ''' makes serialization fail.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("detalheguiaMedica", GetType(EVTADOR.ct_statusLoteGuiasDetalheguiaMedica)),  _
     System.Xml.Serialization.XmlElementAttribute("detalheguiaOdonto", GetType(EVTADOR.ct_statusLoteGuiasDetalheguiaOdonto))>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As Object())
            Me.itemsField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Per-guide detail for a medical guide: its header and the analysed ct_itemSolicitacao entries.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_statusLoteGuiasDetalheguiaMedica
    
    Private identificacaoGuiaField As ct_cabecalhoGuia
    
    Private procedimentosAnalisadosField() As ct_itemSolicitacao
    
    Public Property identificacaoGuia() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoGuiaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Produces a procedimentosAnalisados wrapper with one procedimento child per item; Nothing
    ''' omits the wrapper.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimento", IsNullable:=false)>  _
    Public Property procedimentosAnalisados() As ct_itemSolicitacao()
        Get
            Return Me.procedimentosAnalisadosField
        End Get
        Set(ByVal value As ct_itemSolicitacao())
            Me.procedimentosAnalisadosField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Dental detail with the same layout as the medical one, except that its items are
''' ct_itemSolicitacaoOdonto.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_statusLoteGuiasDetalheguiaOdonto
    
    Private identificacaoGuiaField As ct_cabecalhoGuia
    
    Private procedimentosAnalisadosField() As ct_itemSolicitacaoOdonto
    
    Public Property identificacaoGuia() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoGuiaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Same wrapper naming as the medical detail, so both kinds of detail use procedimento for
    ''' their children.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimento", IsNullable:=false)>  _
    Public Property procedimentosAnalisados() As ct_itemSolicitacaoOdonto()
        Get
            Return Me.procedimentosAnalisadosField
        End Get
        Set(ByVal value As ct_itemSolicitacaoOdonto())
            Me.procedimentosAnalisadosField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Protocol status reply: payer, protocol status, provider, CNES code and the batch it covers.
''' XmlType sets no TypeName, so the schema type name follows the class name, including its capital
''' S.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_StatusProtocolo
    
    ''' <summary>
    ''' Reuses the payer choice wrapper, so one of the two payer forms is nested inside it.
    ''' </summary>
    Private identificacaoFontePagadoraField As ct_identificacaoFontePagadora
    
    Private statusProtocoloField As st_statusProtocolo
    
    ''' <summary>
    ''' The serializer writes statusProtocolo only when this flag is True, and sets it when it reads
    ''' the element.
    ''' </summary>
    Private statusProtocoloFieldSpecified As Boolean
    
    Private dadosPrestadorField As ct_contratado
    
    ''' <summary>
    ''' The field is named cNESPrestadorField, but the serializer takes names from public members,
    ''' so the element is CNESPrestador.
    ''' </summary>
    Private cNESPrestadorField As String
    
    ''' <summary>
    ''' Nothing omits the lote element.
    ''' </summary>
    Private loteField As ct_StatusProtocoloLote
    
    Public Property identificacaoFontePagadora() As ct_identificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set(ByVal value As ct_identificacaoFontePagadora)
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property
    
    Public Property statusProtocolo() As st_statusProtocolo
        Get
            Return Me.statusProtocoloField
        End Get
        Set(ByVal value As st_statusProtocolo)
            Me.statusProtocoloField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property statusProtocoloSpecified() As Boolean
        Get
            Return Me.statusProtocoloFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.statusProtocoloFieldSpecified = value
        End Set
    End Property
    
    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set(ByVal value As ct_contratado)
            Me.dadosPrestadorField = value
        End Set
    End Property
    
    Public Property CNESPrestador() As String
        Get
            Return Me.cNESPrestadorField
        End Get
        Set(ByVal value As String)
            Me.cNESPrestadorField = value
        End Set
    End Property
    
    Public Property lote() As ct_StatusProtocoloLote
        Get
            Return Me.loteField
        End Get
        Set(ByVal value As ct_StatusProtocoloLote)
            Me.loteField = value
        End Set
    End Property
    
End Class
