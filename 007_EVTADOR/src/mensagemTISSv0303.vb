' Maps a message envelope and the building blocks it shares to XML through
' System.Xml.Serialization. An XmlSerializer built for mensagemTISS, the only type here marked as
' a document root, walks cabecalho, Item and epilogo and descends through the nested classes. It
' writes each public read/write property as an element in the schema namespace, in the order the
' properties are declared. Apart from horaRegistroTransacaoString, every property is a plain
' get/set over a private field, so attributes alone decide what reaches the XML. Three patterns
' recur: Object-typed Item properties whose element name follows the value's runtime type, String
' Item properties paired with an ItemElementName enum, and xxxSpecified flags that gate optional
' Date members, so callers must set each partner together with its value.
Imports System.Xml.Serialization
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IsNullable:=false)>  _
Partial Public Class mensagemTISS
    
    ''' <summary>
    ''' Written first, as the cabecalho element, because the serializer emits members in declaration
    ''' order; moving a property changes the order of the output.
    ''' </summary>
    Private cabecalhoField As cabecalhoTransacao
    
    ''' <summary>
    ''' Holds the message body as an Object; what may be stored here and how it maps to an element
    ''' is governed by the attributes on Item.
    ''' </summary>
    Private itemField As Object
    
    ''' <summary>
    ''' Written after the body; left Nothing, the epilogo element is omitted.
    ''' </summary>
    Private epilogoField As mensagemTISSEpilogo
    
    Public Property cabecalho() As cabecalhoTransacao
        Get
            Return Me.cabecalhoField
        End Get
        Set
            Me.cabecalhoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The runtime type of the stored object picks the element name: a
    ''' mensagemTISSOperadoraParaPrestador is written as operadoraParaPrestador and a
    ''' mensagemTISSPrestadorParaOperadora as prestadorParaOperadora, and reading either element
    ''' back creates the matching class. An object of any other type makes XmlSerializer throw when
    ''' serializing, and Nothing leaves the element out.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("operadoraParaPrestador", GetType(mensagemTISSOperadoraParaPrestador)),  _
     System.Xml.Serialization.XmlElementAttribute("prestadorParaOperadora", GetType(mensagemTISSPrestadorParaOperadora))>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
    
    Public Property epilogo() As mensagemTISSEpilogo
        Get
            Return Me.epilogoField
        End Get
        Set
            Me.epilogoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class cabecalhoTransacao

    ''' <summary>
    ''' Groups the transaction type, sequence number and registration day and hour that the header
    ''' carries.
    ''' </summary>
    Private identificacaoTransacaoField As cabecalhoTransacaoIdentificacaoTransacao

    ''' <summary>
    ''' Optional block of the header; a Nothing reference is simply not written.
    ''' </summary>
    Private falhaNegocioField As cabecalhoTransacaoFalhaNegocio

    Private origemField As cabecalhoTransacaoOrigem

    Private destinoField As cabecalhoTransacaoDestino

    Private versaoPadraoField As st_versao

    Private identificacaoSoftwareGeradorField As ct_identificacaoSoftwareGerador

    ''' <summary>
    ''' The six header properties below are written in exactly this order, so reordering them alters
    ''' the XML produced.
    ''' </summary>
    Public Property identificacaoTransacao() As cabecalhoTransacaoIdentificacaoTransacao
        Get
            Return Me.identificacaoTransacaoField
        End Get
        Set
            Me.identificacaoTransacaoField = value
        End Set
    End Property

    Public Property falhaNegocio() As cabecalhoTransacaoFalhaNegocio
        Get
            Return Me.falhaNegocioField
        End Get
        Set
            Me.falhaNegocioField = value
        End Set
    End Property

    Public Property origem() As cabecalhoTransacaoOrigem
        Get
            Return Me.origemField
        End Get
        Set
            Me.origemField = value
        End Set
    End Property

    Public Property destino() As cabecalhoTransacaoDestino
        Get
            Return Me.destinoField
        End Get
        Set
            Me.destinoField = value
        End Set
    End Property

    Public Property versaoPadrao() As st_versao
        Get
            Return Me.versaoPadraoField
        End Get
        Set
            Me.versaoPadraoField = value
        End Set
    End Property

    Public Property identificacaoSoftwareGerador() As ct_identificacaoSoftwareGerador
        Get
            Return Me.identificacaoSoftwareGeradorField
        End Get
        Set
            Me.identificacaoSoftwareGeradorField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class cabecalhoTransacaoIdentificacaoTransacao

    Private tipoTransacaoField As st_tipoTransacao

    ''' <summary>
    ''' Kept as text because it maps to the schema integer type, which has no fixed range; an
    ''' Integer or Long could not hold every value the type allows.
    ''' </summary>
    Private sequencialTransacaoField As String

    Private dataRegistroTransacaoField As Date

    ''' <summary>
    ''' Date and DateTime are the same type in Visual Basic, so this field matches the Date
    ''' property; its value reaches the XML only through the text built by
    ''' horaRegistroTransacaoString.
    ''' </summary>
    Private horaRegistroTransacaoField As DateTime

    Public Property tipoTransacao() As st_tipoTransacao
        Get
            Return Me.tipoTransacaoField
        End Get
        Set
            Me.tipoTransacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' The integer data type tells the serializer to treat this string as a schema integer rather
    ''' than as a plain string.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property sequencialTransacao() As String
        Get
            Return Me.sequencialTransacaoField
        End Get
        Set
            Me.sequencialTransacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' The date data type makes the serializer write only the calendar day, dropping any time part
    ''' the Date holds; the hour travels in a separate element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataRegistroTransacao() As Date
        Get
            Return Me.dataRegistroTransacaoField
        End Get
        Set
            Me.dataRegistroTransacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Kept out of the XML so that the element named horaRegistroTransacao comes from
    ''' horaRegistroTransacaoString alone; two members may not map to the same element name.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaRegistroTransacao() As Date
        Get
            Return Me.horaRegistroTransacaoField
        End Get
        Set
            Me.horaRegistroTransacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the horaRegistroTransacao element as text, so its format is the one
    ''' FormatadorXML.FormatoHora produces rather than the serializer's own dateTime rendering of a
    ''' Date.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Elementname:="horaRegistroTransacao")> _
    Public Property horaRegistroTransacaoString() As String
        Get
            ' Formatted on every read, so the text always reflects the current
            ' horaRegistroTransacao. The setter must exist because XmlSerializer only handles
            ' public read/write properties, but it stores nothing, so only writing carries the
            ' hour; reading a message leaves horaRegistroTransacao at its default.
            Return FormatadorXML.FormatoHora(horaRegistroTransacao)
        End Get
        Set(value As String)
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_comunicacaoBeneficiario

    Private beneficiarioField As ct_beneficiario

    Private dataEventoField As Date

    Private tipoEventoField As st_tipoEvento

    ''' <summary>
    ''' Stores a boxed st_motivoSaida or st_tipoInternacao; the attributes on Item say which element
    ''' each one becomes.
    ''' </summary>
    Private itemField As Object

    Public Property beneficiario() As ct_beneficiario
        Get
            Return Me.beneficiarioField
        End Get
        Set(value As ct_beneficiario)
            Me.beneficiarioField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a calendar day only; any time of day in the value is dropped.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEvento() As Date
        Get
            Return Me.dataEventoField
        End Get
        Set(value As DateTime)
            ' The setter takes DateTime while the property is Date; both names denote the same
            ' type, so no conversion happens.
            Me.dataEventoField = value
        End Set
    End Property

    Public Property tipoEvento() As st_tipoEvento
        Get
            Return Me.tipoEventoField
        End Get
        Set(value As st_tipoEvento)
            Me.tipoEventoField = value
        End Set
    End Property

    ''' <summary>
    ''' The two alternatives are distinct types, so the runtime type of the boxed value alone picks
    ''' motivoSaida or tipoInternacao and no ItemElementName selector is needed, unlike the
    ''' all-String choices elsewhere. Nothing leaves the element out.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("motivoSaida", GetType(st_motivoSaida)), _
     System.Xml.Serialization.XmlElementAttribute("tipoInternacao", GetType(st_tipoInternacao))> _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(value As Object)
            Me.itemField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_beneficiario

    Private numeroCarteiraField As String

    Private nomeBeneficiarioField As String

    Private nomePlanoField As String

    ''' <summary>
    ''' On its own, a value never assigned is DateTime.MinValue; whether it is written at all
    ''' depends on validadeCarteiraFieldSpecified.
    ''' </summary>
    Private validadeCarteiraField As DateTime

    ''' <summary>
    ''' Read by the serializer through validadeCarteiraSpecified: while False, validadeCarteira is
    ''' left out of the XML, and on reading it becomes True when the element is present.
    ''' </summary>
    Private validadeCarteiraFieldSpecified As Boolean

    Private numeroCNSField As String

    Private identificadorBeneficiarioField() As Byte

    Public Property numeroCarteira() As String
        Get
            Return Me.numeroCarteiraField
        End Get
        Set
            Me.numeroCarteiraField = value
        End Set
    End Property

    Public Property nomeBeneficiario() As String
        Get
            Return Me.nomeBeneficiarioField
        End Get
        Set
            Me.nomeBeneficiarioField = value
        End Set
    End Property

    Public Property nomePlano() As String
        Get
            Return Me.nomePlanoField
        End Get
        Set
            Me.nomePlanoField = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not touch validadeCarteiraSpecified, so a caller that wants the date
    ''' written must set both; only the day is written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property validadeCarteira() As DateTime
        Get
            Return Me.validadeCarteiraField
        End Get
        Set
            Me.validadeCarteiraField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML; the serializer links it to validadeCarteira
    ''' by the member name followed by Specified.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property validadeCarteiraSpecified() As Boolean
        Get
            Return Me.validadeCarteiraFieldSpecified
        End Get
        Set
            Me.validadeCarteiraFieldSpecified = value
        End Set
    End Property

    Public Property numeroCNS() As String
        Get
            Return Me.numeroCNSField
        End Get
        Set
            Me.numeroCNSField = value
        End Set
    End Property

    ''' <summary>
    ''' The byte array is written as base64 text and decoded back to bytes on reading; Nothing omits
    ''' the element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>
    Public Property identificadorBeneficiario() As Byte()
        Get
            Return Me.identificadorBeneficiarioField
        End Get
        Set(ByVal value As Byte())
            Me.identificadorBeneficiarioField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_cancelaGuia

    Private dadosPrestadorField As ct_contratado

    Private tipoGuiaField As st_tipoGuia

    ''' <summary>
    ''' Each array entry becomes one dadosGuia element inside the guia wrapper.
    ''' </summary>
    Private guiaField() As ct_cabecalhoGuia

    Private observacaoField As String

    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set(value As ct_contratado)
            Me.dadosPrestadorField = value
        End Set
    End Property

    Public Property tipoGuia() As st_tipoGuia
        Get
            Return Me.tipoGuiaField
        End Get
        Set(value As st_tipoGuia)
            Me.tipoGuiaField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as a wrapper element guia with one dadosGuia child per entry. A Nothing array
    ''' omits the wrapper, an empty array writes the wrapper with no children, and IsNullable False
    ''' keeps Nothing entries from being written as nil elements.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("dadosGuia", IsNullable:=False)> _
    Public Property guia() As ct_cabecalhoGuia()
        Get
            Return Me.guiaField
        End Get
        Set
            Me.guiaField = value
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

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_contratado

    ''' <summary>
    ''' Uses ct_identificacaoPrestadorExecutante, whose alternatives are CNPJ, CPF and
    ''' codigoPrestadorNaOperadora; ct_contratadoSolicitante has the same shape but identifies
    ''' through ct_identificacaoPrestador instead.
    ''' </summary>
    Private identificacaoField As ct_identificacaoPrestadorExecutante

    Private nomeContratadoField As String

    Private enderecoContratadoField As ct_endereco

    Private numeroCNESField As String

    ''' <summary>
    ''' The four members are written in this order: identificacao, nomeContratado,
    ''' enderecoContratado, numeroCNES; any Nothing member is omitted.
    ''' </summary>
    Public Property identificacao() As ct_identificacaoPrestadorExecutante
        Get
            Return Me.identificacaoField
        End Get
        Set(value As ct_identificacaoPrestadorExecutante)
            Me.identificacaoField = value
        End Set
    End Property

    Public Property nomeContratado() As String
        Get
            Return Me.nomeContratadoField
        End Get
        Set(value As String)
            Me.nomeContratadoField = value
        End Set
    End Property

    Public Property enderecoContratado() As ct_endereco
        Get
            Return Me.enderecoContratadoField
        End Get
        Set(value As ct_endereco)
            Me.enderecoContratadoField = value
        End Set
    End Property

    Public Property numeroCNES() As String
        Get
            Return Me.numeroCNESField
        End Get
        Set(value As String)
            Me.numeroCNESField = value
        End Set
    End Property


End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_identificacaoPrestadorExecutante

    ''' <summary>
    ''' All the alternatives are String, so ItemElementName, not the value, names the element: set
    ''' the two together.
    ''' </summary>
    Private itemField As String

    ''' <summary>
    ''' Names the element Item is written under; on reading, the serializer fills it from the
    ''' element it found. Never assigned, it keeps the enum's zero value, so an Item set without it
    ''' goes out under whichever name that value denotes.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType

    ''' <summary>
    ''' Element names are case-sensitive in XML: the CPF alternative here is in capitals, while
    ''' ct_identificacaoPrestador uses lowercase cpf, so the two identification types are not
    ''' interchangeable.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("CNPJ", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("CPF", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("codigoPrestadorNaOperadora", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As String
        Get
            Return Me.itemField
        End Get
        Set(value As String)
            Me.itemField = value
        End Set
    End Property

    ''' <summary>
    ''' Kept out of the XML; it only steers how Item is named.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType
        Get
            Return Me.itemElementNameField
        End Get
        Set(value As ItemChoiceType)
            Me.itemElementNameField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_endereco

    Private tipoLogradouroField As st_tipoLogradouro

    Private logradouroField As String

    Private numeroField As String

    Private complementoField As String

    Private codigoIBGEMunicipioField As String

    Private municipioField As String

    Private codigoUFField As st_UF

    Private cepField As String

    Public Property tipoLogradouro() As st_tipoLogradouro
        Get
            Return Me.tipoLogradouroField
        End Get
        Set(value As st_tipoLogradouro)
            Me.tipoLogradouroField = value
        End Set
    End Property

    Public Property logradouro() As String
        Get
            Return Me.logradouroField
        End Get
        Set(value As String)
            Me.logradouroField = value
        End Set
    End Property

    Public Property numero() As String
        Get
            Return Me.numeroField
        End Get
        Set(value As String)
            Me.numeroField = value
        End Set
    End Property

    ''' <summary>
    ''' IsNullable True makes a Nothing complemento appear as an empty element marked xsi:nil,
    ''' whereas the other Nothing strings in this class are left out entirely.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)>
    Public Property complemento() As String
        Get
            Return Me.complementoField
        End Get
        Set(value As String)
            Me.complementoField = value
        End Set
    End Property

    Public Property codigoIBGEMunicipio() As String
        Get
            Return Me.codigoIBGEMunicipioField
        End Get
        Set(value As String)
            Me.codigoIBGEMunicipioField = value
        End Set
    End Property

    Public Property municipio() As String
        Get
            Return Me.municipioField
        End Get
        Set(value As String)
            Me.municipioField = value
        End Set
    End Property

    Public Property codigoUF() As st_UF
        Get
            Return Me.codigoUFField
        End Get
        Set(value As st_UF)
            Me.codigoUFField = value
        End Set
    End Property

    Public Property cep() As String
        Get
            Return Me.cepField
        End Get
        Set(value As String)
            Me.cepField = value
        End Set
    End Property

    
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_cabecalhoGuia

    Private identificacaoFontePagadoraField As ct_cabecalhoGuiaIdentificacaoFontePagadora

    ''' <summary>
    ''' No Specified partner exists, so the issue day is always written, as DateTime.MinValue's day
    ''' if never assigned; ct_cabecalhoSolicitacao makes the same member optional.
    ''' </summary>
    Private dataEmissaoGuiaField As Date

    Private numeroGuiaPrestadorField As String

    Private numeroGuiaOperadoraField As String

    Public Property identificacaoFontePagadora() As ct_cabecalhoGuiaIdentificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set(value As ct_cabecalhoGuiaIdentificacaoFontePagadora)
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property

    ''' <summary>
    ''' Only the calendar day reaches the XML; the time part is dropped.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEmissaoGuia() As Date
        Get
            Return Me.dataEmissaoGuiaField
        End Get
        Set(value As Date)
            Me.dataEmissaoGuiaField = value
        End Set
    End Property

    ''' <summary>
    ''' Here numeroGuiaPrestador precedes numeroGuiaOperadora, the reverse of
    ''' ct_cabecalhoSolicitacao; since the serializer follows declaration order, swapping one header
    ''' for the other changes the element order.
    ''' </summary>
    Public Property numeroGuiaPrestador() As String
        Get
            Return Me.numeroGuiaPrestadorField
        End Get
        Set(value As String)
            Me.numeroGuiaPrestadorField = value
        End Set
    End Property

    Public Property numeroGuiaOperadora() As String
        Get
            Return Me.numeroGuiaOperadoraField
        End Get
        Set(value As String)
            Me.numeroGuiaOperadoraField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_cabecalhoGuiaIdentificacaoFontePagadora

    ''' <summary>
    ''' All the alternatives are String, so ItemElementName, not the value, names the element: set
    ''' the two together.
    ''' </summary>
    Private itemField As String

    ''' <summary>
    ''' Chooses between cnpjFontePagadora and registroANS for Item; reading sets it from whichever
    ''' element appears.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType4

    ''' <summary>
    ''' Both alternatives are String, so Item's type cannot distinguish them and the choice
    ''' identifier supplies the element name instead.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("cnpjFontePagadora", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("registroANS", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As String
        Get
            Return Me.itemField
        End Get
        Set(value As String)
            Me.itemField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType4
        Get
            Return Me.itemElementNameField
        End Get
        Set(value As ItemChoiceType4)
            Me.itemElementNameField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_solicitaElegibilidade

    Private dadosPrestadorField As ct_contratado

    Private dadosBeneficiarioField As ct_beneficiario

    ''' <summary>
    ''' Writes dadosPrestador and then dadosBeneficiario; a Nothing member is omitted.
    ''' </summary>
    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set(value As ct_contratado)
            Me.dadosPrestadorField = value
        End Set
    End Property

    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set(value As ct_beneficiario)
            Me.dadosBeneficiarioField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_solicitaStatusAutorizacao

    ''' <summary>
    ''' Each entry combines a full solicitation header with the requesting professional and the
    ''' beneficiary, through the derived type ct_solicitaStatusAutorizacaoIdentificacaoSolicitacao.
    ''' </summary>
    Private identificacaoAutorizacaoField() As ct_solicitaStatusAutorizacaoIdentificacaoSolicitacao

    Private dataSolicitaStatusField As Date

    ''' <summary>
    ''' Serialized as a wrapper identificacaoAutorizacao holding one identificacaoSolicitacao
    ''' element per entry; a Nothing array omits the wrapper and an empty one writes it with no
    ''' children.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("identificacaoSolicitacao", IsNullable:=False)> _
    Public Property identificacaoAutorizacao() As ct_solicitaStatusAutorizacaoIdentificacaoSolicitacao()
        Get
            Return Me.identificacaoAutorizacaoField
        End Get
        Set(value As ct_solicitaStatusAutorizacaoIdentificacaoSolicitacao())
            Me.identificacaoAutorizacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' No DataType is given, so unlike the date-typed members this one is written as a full
    ''' dateTime, time of day included.
    ''' </summary>
    Public Property dataSolicitaStatus() As Date
        Get
            Return Me.dataSolicitaStatusField
        End Get
        Set(value As Date)
            Me.dataSolicitaStatusField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_solicitaStatusAutorizacaoIdentificacaoSolicitacao
    Inherits ct_cabecalhoSolicitacao

    ''' <summary>
    ''' The inherited ct_cabecalhoSolicitacao members are written first, then
    ''' profissionalSolicitante and identificacaoBeneficiario, because the serializer places
    ''' base-class elements before derived ones.
    ''' </summary>
    Private profissionalSolicitanteField As ct_contratadoSolicitante

    Private identificacaoBeneficiarioField As ct_beneficiario

    Public Property profissionalSolicitante() As ct_contratadoSolicitante
        Get
            Return Me.profissionalSolicitanteField
        End Get
        Set(value As ct_contratadoSolicitante)
            Me.profissionalSolicitanteField = value
        End Set
    End Property

    Public Property identificacaoBeneficiario() As ct_beneficiario
        Get
            Return Me.identificacaoBeneficiarioField
        End Get
        Set(value As ct_beneficiario)
            Me.identificacaoBeneficiarioField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_contratadoSolicitante

    ''' <summary>
    ''' Uses ct_identificacaoPrestador, which adds conselhoProfissional as an identification choice;
    ''' otherwise this class matches ct_contratado element for element.
    ''' </summary>
    Private identificacaoField As ct_identificacaoPrestador

    Private nomeContratadoField As String

    Private enderecoContratadoField As ct_endereco

    Private numeroCNESField As String

    Public Property identificacao() As ct_identificacaoPrestador
        Get
            Return Me.identificacaoField
        End Get
        Set(value As ct_identificacaoPrestador)
            Me.identificacaoField = value
        End Set
    End Property

    Public Property nomeContratado() As String
        Get
            Return Me.nomeContratadoField
        End Get
        Set(value As String)
            Me.nomeContratadoField = value
        End Set
    End Property

    Public Property enderecoContratado() As ct_endereco
        Get
            Return Me.enderecoContratadoField
        End Get
        Set(value As ct_endereco)
            Me.enderecoContratadoField = value
        End Set
    End Property

    Public Property numeroCNES() As String
        Get
            Return Me.numeroCNESField
        End Get
        Set(value As String)
            Me.numeroCNESField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_solicitante

    Private contratadoField As ct_contratadoSolicitante

    Private profissionalField As ct_identificacaoProfissional

    ''' <summary>
    ''' contratado is written before profissional, and either one left Nothing is omitted.
    ''' </summary>
    Public Property contratado() As ct_contratadoSolicitante
        Get
            Return Me.contratadoField
        End Get
        Set(value As ct_contratadoSolicitante)
            Me.contratadoField = value
        End Set
    End Property

    Public Property profissional() As ct_identificacaoProfissional
        Get
            Return Me.profissionalField
        End Get
        Set(value As ct_identificacaoProfissional)
            Me.profissionalField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_identificacaoPrestador

    ''' <summary>
    ''' Holds a String for CNPJ, codigoPrestadorNaOperadora or cpf, or a ct_conselhoProfissional
    ''' object; the property is Object because one alternative is not a String.
    ''' </summary>
    Private itemField As Object

    ''' <summary>
    ''' Still needed although conselhoProfissional has a type of its own, because three alternatives
    ''' share String and only this selector tells them apart.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType5

    ''' <summary>
    ''' ItemElementName must agree with the runtime type of Item: naming conselhoProfissional while
    ''' Item holds a String, or naming a String element while it holds a ct_conselhoProfissional,
    ''' makes serialization fail.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("CNPJ", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("codigoPrestadorNaOperadora", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("conselhoProfissional", GetType(ct_conselhoProfissional)), _
     System.Xml.Serialization.XmlElementAttribute("cpf", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(value As Object)
            Me.itemField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType5
        Get
            Return Me.itemElementNameField
        End Get
        Set(value As ItemChoiceType5)
            Me.itemElementNameField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_conselhoProfissional

    Private siglaConselhoField As st_conselhoProfissional

    Private numeroConselhoField As String

    Private ufConselhoField As st_UF

    ''' <summary>
    ''' Written in declaration order: siglaConselho, numeroConselho, ufConselho.
    ''' </summary>
    Public Property siglaConselho() As st_conselhoProfissional
        Get
            Return Me.siglaConselhoField
        End Get
        Set(value As st_conselhoProfissional)
            Me.siglaConselhoField = value
        End Set
    End Property

    Public Property numeroConselho() As String
        Get
            Return Me.numeroConselhoField
        End Get
        Set(value As String)
            Me.numeroConselhoField = value
        End Set
    End Property

    Public Property ufConselho() As st_UF
        Get
            Return Me.ufConselhoField
        End Get
        Set(value As st_UF)
            Me.ufConselhoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_identificacaoProfissional

    Private nomeProfissionalField As String

    Private conselhoProfissionalField As ct_conselhoProfissional

    ''' <summary>
    ''' Written only when cbosSpecified is True.
    ''' </summary>
    Private cbosField As st_CBOS

    ''' <summary>
    ''' Set True by the serializer when a cbos element is read; the cbos setter leaves it alone, so
    ''' assigning cbos by itself does not get the value written.
    ''' </summary>
    Private cbosFieldSpecified As Boolean

    Public Property nomeProfissional() As String
        Get
            Return Me.nomeProfissionalField
        End Get
        Set(value As String)
            Me.nomeProfissionalField = value
        End Set
    End Property

    Public Property conselhoProfissional() As ct_conselhoProfissional
        Get
            Return Me.conselhoProfissionalField
        End Get
        Set(value As ct_conselhoProfissional)
            Me.conselhoProfissionalField = value
        End Set
    End Property

    Public Property cbos() As st_CBOS
        Get
            Return Me.cbosField
        End Get
        Set(value As st_CBOS)
            Me.cbosField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag out of the XML; the serializer pairs it with cbos by the Specified
    ''' suffix.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property cbosSpecified() As Boolean
        Get
            Return Me.cbosFieldSpecified
        End Get
        Set(value As Boolean)
            Me.cbosFieldSpecified = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_cabecalhoSolicitacao

    Private identificacaoFontePagadoraField As ct_cabecalhoSolicitacaoIdentificacaoFontePagadora

    Private dataEmissaoGuiaField As Date

    ''' <summary>
    ''' Gates dataEmissaoGuia the way validadeCarteiraFieldSpecified gates validadeCarteira, making
    ''' the issue day optional in this header while ct_cabecalhoGuia always writes it.
    ''' </summary>
    Private dataEmissaoGuiaFieldSpecified As Boolean

    Private numeroGuiaOperadoraField As String

    Private numeroGuiaPrestadorField As String

    Public Property identificacaoFontePagadora() As ct_cabecalhoSolicitacaoIdentificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set(value As ct_cabecalhoSolicitacaoIdentificacaoFontePagadora)
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property

    ''' <summary>
    ''' Only the calendar day is written, and only when dataEmissaoGuiaSpecified is True; assigning
    ''' the date does not set that flag.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEmissaoGuia() As Date
        Get
            Return Me.dataEmissaoGuiaField
        End Get
        Set(value As Date)
            Me.dataEmissaoGuiaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property dataEmissaoGuiaSpecified() As Boolean
        Get
            Return Me.dataEmissaoGuiaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.dataEmissaoGuiaFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' numeroGuiaOperadora comes before numeroGuiaPrestador in this class, the reverse of
    ''' ct_cabecalhoGuia.
    ''' </summary>
    Public Property numeroGuiaOperadora() As String
        Get
            Return Me.numeroGuiaOperadoraField
        End Get
        Set(value As String)
            Me.numeroGuiaOperadoraField = value
        End Set
    End Property

    Public Property numeroGuiaPrestador() As String
        Get
            Return Me.numeroGuiaPrestadorField
        End Get
        Set(value As String)
            Me.numeroGuiaPrestadorField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_guiaSolicitacaoProrrogacao

    ''' <summary>
    ''' Two separate ct_cabecalhoGuia headers; identificacaoProrrogacao is written before
    ''' identificacaoGuiaReferencia, and each is omitted when Nothing.
    ''' </summary>
    Private identificacaoProrrogacaoField As ct_cabecalhoGuia

    Private identificacaoGuiaReferenciaField As ct_cabecalhoGuia

    Private dadosBeneficiarioField As ct_beneficiario

    Private dadosSolicitanteField As ct_solicitante

    Private indicacaoClinicaField As String

    Private responsavelAutorizacaoField As String

    ''' <summary>
    ''' Each entry becomes one procedimentoSolicitado element inside the
    ''' procedimentosExamesSolicitados wrapper.
    ''' </summary>
    Private procedimentosExamesSolicitadosField() As ct_procedimentosSolicitadosProcedimentoSolicitado

    Private diariasField As ct_diariaProrrogacao

    Private oPMsSolicitadasField() As ct_OPMSolicitadasOPMSolicitada

    Private observacaoField As String

    Public Property identificacaoProrrogacao() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoProrrogacaoField
        End Get
        Set(value As ct_cabecalhoGuia)
            Me.identificacaoProrrogacaoField = value
        End Set
    End Property

    Public Property identificacaoGuiaReferencia() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaReferenciaField
        End Get
        Set(value As ct_cabecalhoGuia)
            Me.identificacaoGuiaReferenciaField = value
        End Set
    End Property

    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set(value As ct_beneficiario)
            Me.dadosBeneficiarioField = value
        End Set
    End Property

    Public Property dadosSolicitante() As ct_solicitante
        Get
            Return Me.dadosSolicitanteField
        End Get
        Set(value As ct_solicitante)
            Me.dadosSolicitanteField = value
        End Set
    End Property

    Public Property indicacaoClinica() As String
        Get
            Return Me.indicacaoClinicaField
        End Get
        Set(value As String)
            Me.indicacaoClinicaField = value
        End Set
    End Property

    Public Property responsavelAutorizacao() As String
        Get
            Return Me.responsavelAutorizacaoField
        End Get
        Set(value As String)
            Me.responsavelAutorizacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Same wrapper rules as guia in ct_cancelaGuia: Nothing omits procedimentosExamesSolicitados,
    ''' an empty array writes it with no children, and Nothing entries are not written as nil
    ''' elements.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentoSolicitado", IsNullable:=False)> _
    Public Property procedimentosExamesSolicitados() As ct_procedimentosSolicitadosProcedimentoSolicitado()
        Get
            Return Me.procedimentosExamesSolicitadosField
        End Get
        Set(value As ct_procedimentosSolicitadosProcedimentoSolicitado())
            Me.procedimentosExamesSolicitadosField = value
        End Set
    End Property

    Public Property diarias() As ct_diariaProrrogacao
        Get
            Return Me.diariasField
        End Get
        Set(value As ct_diariaProrrogacao)
            Me.diariasField = value
        End Set
    End Property

    ''' <summary>
    ''' The element name comes from the property, OPMsSolicitadas with a capital O, not from the
    ''' backing field; each entry is written as an OPMSolicitada child.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("OPMSolicitada", IsNullable:=False)> _
    Public Property OPMsSolicitadas() As ct_OPMSolicitadasOPMSolicitada()
        Get
            Return Me.oPMsSolicitadasField
        End Get
        Set(value As ct_OPMSolicitadasOPMSolicitada())
            Me.oPMsSolicitadasField = value
        End Set
    End Property

    ''' <summary>
    ''' Written last, after the OPM list, following declaration order.
    ''' </summary>
    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set(value As String)
            Me.observacaoField = value
        End Set
    End Property
End Class
