' Maps a nested object graph to and from XML elements in the schema's target namespace through
' System.Xml.Serialization.XmlSerializer, covering several guide, request, lot and attachment
' documents and the child types they nest. Each property reads and writes one private backing
' field with no logic, so the XML shape is decided only by the attributes and by member
' declaration order, which is also element order. Outer classes hold inner ones by reference, for
' example a lot holds an attachment guide, which holds an attachment, which holds the initial
' situation and its per-tooth array, and the serializer walks that graph top-down. Optional
' value-type elements are paired with an ignored Boolean Specified flag that callers must set
' before a value is written.
Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Serializable allows runtime field serialization, XmlType qualifies the type's elements with the
''' schema namespace, and DebuggerStepThrough makes the debugger step over the accessors. No
''' constructor is declared, so the implicit public parameterless one satisfies XmlSerializer and
''' every field starts at its type default. This pattern repeats for every class here.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_diagnosticoGuia
    
    ''' <summary>
    ''' Reference-type member with no nullability attribute: when it is Nothing the CID element is
    ''' left out of the output, and when the element is absent on read it stays Nothing.
    ''' </summary>
    Private cIDField As ct_diagnostico
    
    ''' <summary>
    ''' Held as Nullable so the value can be written as an explicit nil, while the separate
    ''' Specified flag still decides whether the element appears at all.
    ''' </summary>
    Private tipoDoencaField As System.Nullable(Of st_tipoDoenca)
    
    ''' <summary>
    ''' Backing flag for tipoDoencaSpecified. It starts False, so a newly constructed instance
    ''' writes no tipoDoenca element until a caller sets it.
    ''' </summary>
    Private tipoDoencaFieldSpecified As Boolean
    
    Private tempoReferidoEvolucaoDoencaField As ct_tempoEvolucaoDoenca
    
    Private indicadorAcidenteField As st_indicadorAcidente
    
    Private indicadorAcidenteFieldSpecified As Boolean
    
    Public Property CID() As ct_diagnostico
        Get
            Return Me.cIDField
        End Get
        Set
            Me.cIDField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The serializer checks tipoDoencaSpecified first; when it is True and the value is Nothing
    ''' the element is written with xsi:nil="true", and when it is False the element is omitted
    ''' whatever the value holds.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property tipoDoenca() As System.Nullable(Of st_tipoDoenca)
        Get
            Return Me.tipoDoencaField
        End Get
        Set
            Me.tipoDoencaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Kept out of the XML by XmlIgnore and matched to tipoDoenca by the serializer's name
    ''' convention of member name plus Specified; on deserialization it is set to True whenever the
    ''' element is present in the input.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoDoencaSpecified() As Boolean
        Get
            Return Me.tipoDoencaFieldSpecified
        End Get
        Set
            Me.tipoDoencaFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' IsNullable on a reference type means Nothing is written as an empty element carrying
    ''' xsi:nil="true" instead of being omitted, so this element is always present in the output.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property tempoReferidoEvolucaoDoenca() As ct_tempoEvolucaoDoenca
        Get
            Return Me.tempoReferidoEvolucaoDoencaField
        End Get
        Set
            Me.tempoReferidoEvolucaoDoencaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Enum value types cannot be Nothing; if the caller assigns a value but leaves
    ''' indicadorAcidenteSpecified False, nothing is written, and on read an absent element leaves
    ''' the enum at its zero value.
    ''' </summary>
    Public Property indicadorAcidente() As st_indicadorAcidente
        Get
            Return Me.indicadorAcidenteField
        End Get
        Set
            Me.indicadorAcidenteField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Must be set to True alongside indicadorAcidente for the element to be serialized; reading an
    ''' XML document that contains the element sets it to True.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property indicadorAcidenteSpecified() As Boolean
        Get
            Return Me.indicadorAcidenteFieldSpecified
        End Get
        Set
            Me.indicadorAcidenteFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Both members lack Specified flags: valor is omitted when Nothing, while unidadeTempo, a value
''' type, is written on every serialization even when never assigned.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_tempoEvolucaoDoenca
    
    Private valorField As String
    
    Private unidadeTempoField As st_unidadeTempo
    
    ''' <summary>
    ''' The xs:integer schema type is carried as a String, so values of any length are kept as text
    ''' and the property does no parsing. Under Option Strict an Integer must be converted
    ''' explicitly, for example with ToString, before assignment.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property valor() As String
        Get
            Return Me.valorField
        End Get
        Set
            Me.valorField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Written on every serialization; if never set, the enum's zero value is emitted.
    ''' </summary>
    Public Property unidadeTempo() As st_unidadeTempo
        Get
            Return Me.unidadeTempoField
        End Get
        Set
            Me.unidadeTempoField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_hipoteseDiagnostica
    
    ''' <summary>
    ''' The principal entry reuses ct_diagnosticoGuia and so carries its nullable and
    ''' Specified-controlled members, while the secondary entries below are plain ct_diagnostico
    ''' values.
    ''' </summary>
    Private cIDPrincipalField As ct_diagnosticoGuia
    
    Private diagnosticosSecundariosField() As ct_diagnostico
    
    Public Property CIDPrincipal() As ct_diagnosticoGuia
        Get
            Return Me.cIDPrincipalField
        End Get
        Set
            Me.cIDPrincipalField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlArray with IsNullable makes a Nothing array produce a diagnosticosSecundarios wrapper
    ''' marked xsi:nil, while an empty array produces an empty wrapper. Each entry becomes a child
    ''' named CID; an array of two entries yields one wrapper with two CID children, in array order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("CID", IsNullable:=false)>  _
    Public Property diagnosticosSecundarios() As ct_diagnostico()
        Get
            Return Me.diagnosticosSecundariosField
        End Get
        Set
            Me.diagnosticosSecundariosField = value
        End Set
    End Property
End Class

''' <summary>
''' Declaration order of the members below fixes the order of child elements on write, so inserting
''' or moving a property changes the produced XML.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaSolicInternacao
    
    ''' <summary>
    ''' Reference members such as this one are omitted from the output when Nothing.
    ''' </summary>
    Private identificacaoGuiaSolicitacaoInternacaoField As ct_cabecalhoSolicitacao
    
    Private dadosBeneficiarioField As ct_beneficiario
    
    ''' <summary>
    ''' This and dadosSolicitante share the type ct_solicitante but map to two distinct elements, so
    ''' assigning the same instance to both writes its content twice.
    ''' </summary>
    Private dadosSolicitanteAtendimentoField As ct_solicitante
    
    Private dadosSolicitanteField As ct_solicitante
    
    ''' <summary>
    ''' Typed as the anonymous derived class so the inherited identification members and the extra
    ''' nomePrestador travel together inside one prestadorSolicitado element.
    ''' </summary>
    Private prestadorSolicitadoField As ct_guiaSolicInternacaoPrestadorSolicitado
    
    ''' <summary>
    ''' The three enum fields caraterInternacao, tipoInternacao and regimeInternacao have no
    ''' Specified flag, so each is always serialized, taking the zero value when unassigned.
    ''' </summary>
    Private caraterInternacaoField As st_eletivaEmergencia
    
    Private tipoInternacaoField As st_tipoInternacao
    
    Private indicacaoClinicaField As String
    
    Private regimeInternacaoField As st_regimeInternacao
    
    Private hipotesesDiagnosticasField As ct_hipoteseDiagnostica
    
    ''' <summary>
    ''' Each array element is written as a procedimentoSolicitado child inside a
    ''' procedimentosExamesSolicitados wrapper; a Nothing array omits the wrapper entirely.
    ''' </summary>
    Private procedimentosExamesSolicitadosField() As ct_procedimentosSolicitadosProcedimentoSolicitado
    
    ''' <summary>
    ''' Same wrapping as above with OPMSolicitada children; IsNullable false on the items means
    ''' Nothing entries are not written as nil elements.
    ''' </summary>
    Private oPMsSolicitadasField() As ct_OPMSolicitadasOPMSolicitada
    
    ''' <summary>
    ''' Integer content kept as text, matching the DataType setting on its property.
    ''' </summary>
    Private diasSolicitadosField As String
    
    ''' <summary>
    ''' Date is a value type and cannot be Nothing, so presence in the XML is governed by
    ''' dataProvavelAdmisHospFieldSpecified rather than by the value.
    ''' </summary>
    Private dataProvavelAdmisHospField As Date
    
    Private dataProvavelAdmisHospFieldSpecified As Boolean
    
    Private observacaoField As String
    
    Public Property identificacaoGuiaSolicitacaoInternacao() As ct_cabecalhoSolicitacao
        Get
            Return Me.identificacaoGuiaSolicitacaoInternacaoField
        End Get
        Set
            Me.identificacaoGuiaSolicitacaoInternacaoField = value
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
    
    Public Property dadosSolicitanteAtendimento() As ct_solicitante
        Get
            Return Me.dadosSolicitanteAtendimentoField
        End Get
        Set
            Me.dadosSolicitanteAtendimentoField = value
        End Set
    End Property
    
    Public Property dadosSolicitante() As ct_solicitante
        Get
            Return Me.dadosSolicitanteField
        End Get
        Set
            Me.dadosSolicitanteField = value
        End Set
    End Property
    
    Public Property prestadorSolicitado() As ct_guiaSolicInternacaoPrestadorSolicitado
        Get
            Return Me.prestadorSolicitadoField
        End Get
        Set
            Me.prestadorSolicitadoField = value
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
    
    Public Property tipoInternacao() As st_tipoInternacao
        Get
            Return Me.tipoInternacaoField
        End Get
        Set
            Me.tipoInternacaoField = value
        End Set
    End Property
    
    Public Property indicacaoClinica() As String
        Get
            Return Me.indicacaoClinicaField
        End Get
        Set
            Me.indicacaoClinicaField = value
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
    
    Public Property hipotesesDiagnosticas() As ct_hipoteseDiagnostica
        Get
            Return Me.hipotesesDiagnosticasField
        End Get
        Set
            Me.hipotesesDiagnosticasField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentoSolicitado", IsNullable:=false)>  _
    Public Property procedimentosExamesSolicitados() As ct_procedimentosSolicitadosProcedimentoSolicitado()
        Get
            Return Me.procedimentosExamesSolicitadosField
        End Get
        Set
            Me.procedimentosExamesSolicitadosField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("OPMSolicitada", IsNullable:=false)>  _
    Public Property OPMsSolicitadas() As ct_OPMSolicitadasOPMSolicitada()
        Get
            Return Me.oPMsSolicitadasField
        End Get
        Set
            Me.oPMsSolicitadasField = value
        End Set
    End Property
    
    ''' <summary>
    ''' A Nothing string omits diasSolicitados; a non-numeric string is not rejected by this
    ''' property.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property diasSolicitados() As String
        Get
            Return Me.diasSolicitadosField
        End Get
        Set
            Me.diasSolicitadosField = value
        End Set
    End Property
    
    ''' <summary>
    ''' DataType date writes only the calendar date in the xs:date format, so any time-of-day part
    ''' of the Date is dropped on output and reads back as midnight.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataProvavelAdmisHosp() As Date
        Get
            Return Me.dataProvavelAdmisHospField
        End Get
        Set
            Me.dataProvavelAdmisHospField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Set to True together with dataProvavelAdmisHosp; otherwise the assigned date is silently
    ''' left out of the output.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property dataProvavelAdmisHospSpecified() As Boolean
        Get
            Return Me.dataProvavelAdmisHospFieldSpecified
        End Get
        Set
            Me.dataProvavelAdmisHospFieldSpecified = value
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

''' <summary>
''' AnonymousType means this class has no named schema type and exists only as the inline type of
''' the prestadorSolicitado element. On write the inherited ct_identificacaoPrestador members come
''' first, followed by nomePrestador.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaSolicInternacaoPrestadorSolicitado
    Inherits ct_identificacaoPrestador
    
    Private nomePrestadorField As String
    
    Public Property nomePrestador() As String
        Get
            Return Me.nomePrestadorField
        End Get
        Set
            Me.nomePrestadorField = value
        End Set
    End Property
End Class

''' <summary>
''' Both the date and the protocol list are direct children; the date has no Specified flag and so
''' is always emitted.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_solicitacaoStatusProtocolo
    
    ''' <summary>
    ''' Omitted from the output when Nothing.
    ''' </summary>
    Private dadosPrestadorField As ct_contratado
    
    ''' <summary>
    ''' An unassigned Date holds the type's default value, which is still serialized because no
    ''' Specified flag exists for this element.
    ''' </summary>
    Private dataSolicitacaoField As Date
    
    Private detalheProtocoloField() As String
    
    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set
            Me.dadosPrestadorField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataSolicitacao() As Date
        Get
            Return Me.dataSolicitacaoField
        End Get
        Set
            Me.dataSolicitacaoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Each string becomes a numeroProtocolo child of a detalheProtocolo wrapper; with three
    ''' strings the wrapper holds three numeroProtocolo elements in array order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("numeroProtocolo", IsNullable:=false)>  _
    Public Property detalheProtocolo() As String()
        Get
            Return Me.detalheProtocoloField
        End Get
        Set
            Me.detalheProtocoloField = value
        End Set
    End Property
End Class

''' <summary>
''' Combines fixed elements with a choice group: the Items and ItemsElementName arrays together
''' describe a sequence of date or protocol-number elements whose names are picked per entry.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_solicitacaoDemonstrativoPagamento
    
    ''' <summary>
    ''' Written first, before the date, the type and the choice items, following declaration order.
    ''' </summary>
    Private dadosPrestadorField As ct_contratado
    
    Private dataSolicitacaoField As Date
    
    ''' <summary>
    ''' Enum with no Specified flag, so it is always written, using the zero value when unassigned.
    ''' </summary>
    Private tipoDemonstrativoField As st_tipoDemonstrativo
    
    ''' <summary>
    ''' Holds boxed values for the choice group; each entry must be a Date or a String according to
    ''' the XmlElement attributes on Items.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Parallel to itemsField: entry i names the element used for Items entry i, so both arrays
    ''' must have the same length.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType
    
    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set
            Me.dadosPrestadorField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataSolicitacao() As Date
        Get
            Return Me.dataSolicitacaoField
        End Get
        Set
            Me.dataSolicitacaoField = value
        End Set
    End Property
    
    Public Property tipoDemonstrativo() As st_tipoDemonstrativo
        Get
            Return Me.tipoDemonstrativoField
        End Get
        Set
            Me.tipoDemonstrativoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlChoiceIdentifier makes the serializer take each element name from ItemsElementName at the
    ''' same index. For a date range, Items holds two Date values and ItemsElementName holds
    ''' dataInicial and dataFinal, giving those two elements in array order; for protocols, Items
    ''' holds Strings paired with numeroProtocolo entries. A Date paired with numeroProtocolo, or a
    ''' String paired with a date name, fails serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("dataFinal", GetType(Date), DataType:="date"),  _
     System.Xml.Serialization.XmlElementAttribute("dataInicial", GetType(Date), DataType:="date"),  _
     System.Xml.Serialization.XmlElementAttribute("numeroProtocolo", GetType(String)),  _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnore keeps this array out of the XML, so the XmlElement attribute on it has no effect
    ''' on output; the serializer fills it on read so callers can tell which element each Items
    ''' entry came from.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
End Class

''' <summary>
''' Two Boolean elements use the Specified pattern because a Boolean cannot be Nothing; the tooth
''' array and the note are omitted when Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoInicial
    
    ''' <summary>
    ''' Each entry is written as a dentes child of a situacaoClinica wrapper.
    ''' </summary>
    Private situacaoClinicaField() As ct_situacaoClinicaDentes
    
    ''' <summary>
    ''' Setting True with doencaPeriodontalSpecified left False writes nothing; with the flag True
    ''' and the value False the element is written as false.
    ''' </summary>
    Private doencaPeriodontalField As Boolean
    
    Private doencaPeriodontalFieldSpecified As Boolean
    
    ''' <summary>
    ''' Follows the same Specified rule as doencaPeriodontal through
    ''' alteracaoTecidoMoleFieldSpecified.
    ''' </summary>
    Private alteracaoTecidoMoleField As Boolean
    
    Private alteracaoTecidoMoleFieldSpecified As Boolean
    
    ''' <summary>
    ''' Distinct from the observacao on ct_anexoSituacaoInicial: this one is nested inside
    ''' situacaoInicial, the other sits at the attachment level.
    ''' </summary>
    Private observacaoField As String
    
    <System.Xml.Serialization.XmlArrayItemAttribute("dentes", IsNullable:=false)>  _
    Public Property situacaoClinica() As ct_situacaoClinicaDentes()
        Get
            Return Me.situacaoClinicaField
        End Get
        Set
            Me.situacaoClinicaField = value
        End Set
    End Property
    
    Public Property doencaPeriodontal() As Boolean
        Get
            Return Me.doencaPeriodontalField
        End Get
        Set
            Me.doencaPeriodontalField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property doencaPeriodontalSpecified() As Boolean
        Get
            Return Me.doencaPeriodontalFieldSpecified
        End Get
        Set
            Me.doencaPeriodontalFieldSpecified = value
        End Set
    End Property
    
    Public Property alteracaoTecidoMole() As Boolean
        Get
            Return Me.alteracaoTecidoMoleField
        End Get
        Set
            Me.alteracaoTecidoMoleField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property alteracaoTecidoMoleSpecified() As Boolean
        Get
            Return Me.alteracaoTecidoMoleFieldSpecified
        End Get
        Set
            Me.alteracaoTecidoMoleFieldSpecified = value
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

''' <summary>
''' Inline type of each dentes element; both enum members lack Specified flags, so every tooth entry
''' always carries both child elements.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_situacaoClinicaDentes
    
    ''' <summary>
    ''' Written as the first child of each dentes element, taking the enum's zero value when
    ''' unassigned.
    ''' </summary>
    Private elementoDentarioField As st_dente
    
    Private condicaoClinicaField As st_condicaoClinica
    
    Public Property elementoDentario() As st_dente
        Get
            Return Me.elementoDentarioField
        End Get
        Set
            Me.elementoDentarioField = value
        End Set
    End Property
    
    Public Property condicaoClinica() As st_condicaoClinica
        Get
            Return Me.condicaoClinicaField
        End Get
        Set
            Me.condicaoClinicaField = value
        End Set
    End Property
End Class

''' <summary>
''' Single optional string child; the whole element reduces to an empty element when
''' numeroGuiaPrincipal is Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_cabecalhoAnexoOdonto
    
    Private numeroGuiaPrincipalField As String
    
    Public Property numeroGuiaPrincipal() As String
        Get
            Return Me.numeroGuiaPrincipalField
        End Get
        Set
            Me.numeroGuiaPrincipalField = value
        End Set
    End Property
End Class

''' <summary>
''' Child elements appear in declaration order: header, beneficiary, contracted executor, initial
''' situation, then note; any of them left Nothing is omitted.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_anexoSituacaoInicial
    
    Private cabecalhoAnexoGuiaField As ct_cabecalhoAnexoOdonto
    
    ''' <summary>
    ''' Typed as the anonymous beneficiary subclass so the three extra strings travel inside the
    ''' same dadosBeneficiario element as the inherited members.
    ''' </summary>
    Private dadosBeneficiarioField As ct_anexoSituacaoInicialDadosBeneficiario
    
    Private dadosContratadoExecutanteField As ct_anexoSituacaoInicialDadosContratadoExecutante
    
    Private situacaoInicialField As ct_situacaoInicial
    
    Private observacaoField As String
    
    Public Property cabecalhoAnexoGuia() As ct_cabecalhoAnexoOdonto
        Get
            Return Me.cabecalhoAnexoGuiaField
        End Get
        Set
            Me.cabecalhoAnexoGuiaField = value
        End Set
    End Property
    
    Public Property dadosBeneficiario() As ct_anexoSituacaoInicialDadosBeneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set
            Me.dadosBeneficiarioField = value
        End Set
    End Property
    
    Public Property dadosContratadoExecutante() As ct_anexoSituacaoInicialDadosContratadoExecutante
        Get
            Return Me.dadosContratadoExecutanteField
        End Get
        Set
            Me.dadosContratadoExecutanteField = value
        End Set
    End Property
    
    Public Property situacaoInicial() As ct_situacaoInicial
        Get
            Return Me.situacaoInicialField
        End Get
        Set
            Me.situacaoInicialField = value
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

''' <summary>
''' Base ct_beneficiario members are written first, then nomeEmpresa, numeroTelefone and
''' nomeTitular. Its shape matches ct_guiaTratamentoOdontologicoReapresentacaoDadosBeneficiario, but
''' the two are separate types, so an instance of one cannot be assigned where the other is
''' expected.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_anexoSituacaoInicialDadosBeneficiario
    Inherits ct_beneficiario
    
    Private nomeEmpresaField As String
    
    Private numeroTelefoneField As String
    
    Private nomeTitularField As String
    
    Public Property nomeEmpresa() As String
        Get
            Return Me.nomeEmpresaField
        End Get
        Set
            Me.nomeEmpresaField = value
        End Set
    End Property
    
    Public Property numeroTelefone() As String
        Get
            Return Me.numeroTelefoneField
        End Get
        Set
            Me.numeroTelefoneField = value
        End Set
    End Property
    
    Public Property nomeTitular() As String
        Get
            Return Me.nomeTitularField
        End Get
        Set
            Me.nomeTitularField = value
        End Set
    End Property
End Class

''' <summary>
''' Groups the contracted and executing data under one element; each child is omitted when Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_anexoSituacaoInicialDadosContratadoExecutante
    
    ''' <summary>
    ''' Uses the anonymous ct_contratado subclass so the professional council data follows the
    ''' inherited contracted members in the same element.
    ''' </summary>
    Private dadosContratadoField As ct_anexoSituacaoInicialDadosContratadoExecutanteDadosContratado
    
    Private dadosExecutanteField As ct_profissionalExecutante
    
    Public Property dadosContratado() As ct_anexoSituacaoInicialDadosContratadoExecutanteDadosContratado
        Get
            Return Me.dadosContratadoField
        End Get
        Set
            Me.dadosContratadoField = value
        End Set
    End Property
    
    Public Property dadosExecutante() As ct_profissionalExecutante
        Get
            Return Me.dadosExecutanteField
        End Get
        Set
            Me.dadosExecutanteField = value
        End Set
    End Property
End Class

''' <summary>
''' Inherits ct_contratado and appends conselhoProfissional after the base members on write; it
''' mirrors the class of the same shape further down but cannot be used in its place.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_anexoSituacaoInicialDadosContratadoExecutanteDadosContratado
    Inherits ct_contratado
    
    Private conselhoProfissionalField As ct_conselhoProfissional
    
    Public Property conselhoProfissional() As ct_conselhoProfissional
        Get
            Return Me.conselhoProfissionalField
        End Get
        Set
            Me.conselhoProfissionalField = value
        End Set
    End Property
End Class

''' <summary>
''' The lot number is a String, so leading zeros or non-numeric text pass through unchanged.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_loteAnexo
    
    Private numeroLoteField As String
    
    ''' <summary>
    ''' When Nothing, the lot is written with no anexoGuia element at all.
    ''' </summary>
    Private anexoGuiaField As ct_loteAnexoAnexoGuia
    
    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set
            Me.numeroLoteField = value
        End Set
    End Property
    
    Public Property anexoGuia() As ct_loteAnexoAnexoGuia
        Get
            Return Me.anexoGuiaField
        End Get
        Set
            Me.anexoGuiaField = value
        End Set
    End Property
End Class

''' <summary>
''' Single-choice wrapper: the only allowed child is the initial-situation attachment.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_loteAnexoAnexoGuia
    
    Private itemField As ct_anexoSituacaoInicial
    
    ''' <summary>
    ''' The XmlElement name overrides the property name, so the child is written as
    ''' anexoSituacaoInicial rather than Item and is read back only from that element name.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("anexoSituacaoInicial")>  _
    Public Property Item() As ct_anexoSituacaoInicial
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class

''' <summary>
''' The three Decimal totals each use the Specified pattern, so an unset total and a total of zero
''' are told apart only by the flag.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_procedimentoOdontoRevisao
    
    ''' <summary>
    ''' Holds the anonymous procedure subclass, which appends dataRealizacao after the inherited
    ''' ct_procedimentoOdontologia members.
    ''' </summary>
    Private procedimentoOdontologiaField As ct_procedimentoOdontoRevisaoProcedimentoOdontologia
    
    ''' <summary>
    ''' Decimals are written in the invariant format with a dot separator, so 150.5 is written as
    ''' 150.5 whatever the thread culture.
    ''' </summary>
    Private valorTotalField As Decimal
    
    Private valorTotalFieldSpecified As Boolean
    
    ''' <summary>
    ''' Written only when quantidadeTotalUSFieldSpecified is True.
    ''' </summary>
    Private quantidadeTotalUSField As Decimal
    
    Private quantidadeTotalUSFieldSpecified As Boolean
    
    ''' <summary>
    ''' Written only when totalFranquiaCoparticipacaoFieldSpecified is True; a zero total with the
    ''' flag set still produces an element containing 0.
    ''' </summary>
    Private totalFranquiaCoparticipacaoField As Decimal
    
    Private totalFranquiaCoparticipacaoFieldSpecified As Boolean
    
    Private justificativaRevisaoField As String
    
    Public Property procedimentoOdontologia() As ct_procedimentoOdontoRevisaoProcedimentoOdontologia
        Get
            Return Me.procedimentoOdontologiaField
        End Get
        Set
            Me.procedimentoOdontologiaField = value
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
    
    ''' <summary>
    ''' Must be set to True together with valorTotal; on read it becomes True only if the valorTotal
    ''' element is present.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set
            Me.valorTotalFieldSpecified = value
        End Set
    End Property
    
    Public Property quantidadeTotalUS() As Decimal
        Get
            Return Me.quantidadeTotalUSField
        End Get
        Set
            Me.quantidadeTotalUSField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeTotalUSSpecified() As Boolean
        Get
            Return Me.quantidadeTotalUSFieldSpecified
        End Get
        Set
            Me.quantidadeTotalUSFieldSpecified = value
        End Set
    End Property
    
    Public Property totalFranquiaCoparticipacao() As Decimal
        Get
            Return Me.totalFranquiaCoparticipacaoField
        End Get
        Set
            Me.totalFranquiaCoparticipacaoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property totalFranquiaCoparticipacaoSpecified() As Boolean
        Get
            Return Me.totalFranquiaCoparticipacaoFieldSpecified
        End Get
        Set
            Me.totalFranquiaCoparticipacaoFieldSpecified = value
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

''' <summary>
''' Base members are written first and dataRealizacao last; the date has no Specified flag, so it is
''' always written, and only its date part appears because of the xs:date mapping.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_procedimentoOdontoRevisaoProcedimentoOdontologia
    Inherits ct_procedimentoOdontologia
    
    Private dataRealizacaoField As Date
    
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataRealizacao() As Date
        Get
            Return Me.dataRealizacaoField
        End Get
        Set
            Me.dataRealizacaoField = value
        End Set
    End Property
End Class

''' <summary>
''' Declaration order fixes element order: header, beneficiary, contracted executor, executed
''' procedures, other expenses, service data, billing type, then note.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaTratamentoOdontologicoReapresentacao
    
    Private cabecalhoGuiaField As ct_cabecalhoGuiaOdonto
    
    ''' <summary>
    ''' Uses this document's own anonymous beneficiary subclass rather than the attachment's, even
    ''' though both add the same three strings.
    ''' </summary>
    Private dadosBeneficiarioField As ct_guiaTratamentoOdontologicoReapresentacaoDadosBeneficiario
    
    Private dadosContratadoExecutanteField As ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutante
    
    ''' <summary>
    ''' Each entry becomes a procedimentoExecutado element inside a procedimentosExecutados wrapper,
    ''' and each one carries its own optional totals governed by Specified flags.
    ''' </summary>
    Private procedimentosExecutadosField() As ct_procedimentoOdontoRevisao
    
    Private outrasDespesasField As ct_outrasDespesas
    
    Private dadosAtendimentoField As ct_atendimentoOdontologia
    
    ''' <summary>
    ''' Enum with a Specified flag: left unset or with the flag False, no tipoFaturamento element is
    ''' written.
    ''' </summary>
    Private tipoFaturamentoField As st_tipoFaturamento
    
    Private tipoFaturamentoFieldSpecified As Boolean
    
    Private observacaoField As String
    
    Public Property cabecalhoGuia() As ct_cabecalhoGuiaOdonto
        Get
            Return Me.cabecalhoGuiaField
        End Get
        Set
            Me.cabecalhoGuiaField = value
        End Set
    End Property
    
    Public Property dadosBeneficiario() As ct_guiaTratamentoOdontologicoReapresentacaoDadosBeneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set
            Me.dadosBeneficiarioField = value
        End Set
    End Property
    
    Public Property dadosContratadoExecutante() As ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutante
        Get
            Return Me.dadosContratadoExecutanteField
        End Get
        Set
            Me.dadosContratadoExecutanteField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentoExecutado", IsNullable:=false)>  _
    Public Property procedimentosExecutados() As ct_procedimentoOdontoRevisao()
        Get
            Return Me.procedimentosExecutadosField
        End Get
        Set
            Me.procedimentosExecutadosField = value
        End Set
    End Property
    
    Public Property outrasDespesas() As ct_outrasDespesas
        Get
            Return Me.outrasDespesasField
        End Get
        Set
            Me.outrasDespesasField = value
        End Set
    End Property
    
    Public Property dadosAtendimento() As ct_atendimentoOdontologia
        Get
            Return Me.dadosAtendimentoField
        End Get
        Set
            Me.dadosAtendimentoField = value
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
    
    ''' <summary>
    ''' Must be set to True along with tipoFaturamento for the billing type to be serialized;
    ''' reading sets it when the element exists.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoFaturamentoSpecified() As Boolean
        Get
            Return Me.tipoFaturamentoFieldSpecified
        End Get
        Set
            Me.tipoFaturamentoFieldSpecified = value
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

''' <summary>
''' Same members and serialization order as ct_anexoSituacaoInicialDadosBeneficiario: base
''' ct_beneficiario members first, then the three strings, each omitted when Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaTratamentoOdontologicoReapresentacaoDadosBeneficiario
    Inherits ct_beneficiario
    
    Private nomeEmpresaField As String
    
    Private numeroTelefoneField As String
    
    Private nomeTitularField As String
    
    Public Property nomeEmpresa() As String
        Get
            Return Me.nomeEmpresaField
        End Get
        Set
            Me.nomeEmpresaField = value
        End Set
    End Property
    
    Public Property numeroTelefone() As String
        Get
            Return Me.numeroTelefoneField
        End Get
        Set
            Me.numeroTelefoneField = value
        End Set
    End Property
    
    Public Property nomeTitular() As String
        Get
            Return Me.nomeTitularField
        End Get
        Set
            Me.nomeTitularField = value
        End Set
    End Property
End Class

''' <summary>
''' Pairs this document's contracted-data subclass with the shared ct_profissionalExecutante type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutante
    
    Private dadosContratadoField As ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutanteDadosContratado
    
    Private dadosExecutanteField As ct_profissionalExecutante
    
    Public Property dadosContratado() As ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutanteDadosContratado
        Get
            Return Me.dadosContratadoField
        End Get
        Set
            Me.dadosContratadoField = value
        End Set
    End Property
    
    Public Property dadosExecutante() As ct_profissionalExecutante
        Get
            Return Me.dadosExecutanteField
        End Get
        Set
            Me.dadosExecutanteField = value
        End Set
    End Property
End Class

''' <summary>
''' Appends conselhoProfissional after the inherited ct_contratado members; the element is omitted
''' when the property is Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_guiaTratamentoOdontologicoReapresentacaoDadosContratadoExecutanteDadosContratado
    Inherits ct_contratado
    
    Private conselhoProfissionalField As ct_conselhoProfissional
    
    Public Property conselhoProfissional() As ct_conselhoProfissional
        Get
            Return Me.conselhoProfissionalField
        End Get
        Set
            Me.conselhoProfissionalField = value
        End Set
    End Property
End Class
