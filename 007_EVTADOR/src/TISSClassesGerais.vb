' Holds the data of TISS exchange messages for XmlSerializer. Each class keeps private fields
' behind plain properties, and the System.Xml.Serialization attributes decide the XML shape. An
' account analysis statement (ct_demonstrativoAnaliseConta) nests fatura, then dadosFatura
' (ct_dadosConta), then lots (ct_dadosLote), then guides (ct_dadosGuia), then procedure items,
' then their denial details. Receipt protocols, transaction header origin and destination, and the
' operator-to-provider message wrap these shapes. One rule runs through the file: an optional
' value-type property is written only while its Specified flag is True. Also, a property typed
' Object gets its XML element name from the runtime type of its value, or from ItemElementName.
Imports System.Xml
Imports System.Xml.Serialization


''' <summary>
''' One lot of an account: its number, send date, protocol number and value, protocol-level denial
''' reasons and its guides. XmlType puts the element in the schema namespace, so a serializer that
''' uses another namespace will not match these elements when reading. Serializable also allows
''' binary serialization of the whole object graph.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosLote

    ''' <summary>
    ''' A String keeps the lot number as text, so leading zeros and non-digit characters pass
    ''' through unchanged.
    ''' </summary>
    Private numeroLoteField As String

    Private dataEnvioLoteField As Date

    Private numeroProtocoloField As String

    Private valorProtocoloField As Decimal

    Private valorGlosaProtocoloField As Decimal

    ''' <summary>
    ''' XmlSerializer pairs this flag with valorGlosaProtocolo by the name pattern member plus
    ''' "Specified". While it is False, the amount element is left out of the output. When reading,
    ''' the serializer sets the flag to True only if the element was present.
    ''' </summary>
    Private valorGlosaProtocoloFieldSpecified As Boolean

    Private codigoGlosaProtocoloField() As ct_motivoGlosa

    Private guiaField() As ct_dadosGuia

    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set(ByVal value As String)
            Me.numeroLoteField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType "date" writes only the calendar part of the Date and drops any time of day. On
    ''' reading, the value comes back at midnight, so a time stored here does not survive a round
    ''' trip.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEnvioLote() As Date
        Get
            Return Me.dataEnvioLoteField
        End Get
        Set(ByVal value As Date)
            Me.dataEnvioLoteField = value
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

    ''' <summary>
    ''' This amount has no Specified flag, so it is always written. An unset value goes out as 0, so
    ''' a caller cannot leave it out of the XML.
    ''' </summary>
    Public Property valorProtocolo() As Decimal
        Get
            Return Me.valorProtocoloField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProtocoloField = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this alone has no effect on the XML. If the amount is set to 150.00 while
    ''' valorGlosaProtocoloSpecified stays False, no valorGlosaProtocolo element is written.
    ''' Decimals are formatted with the invariant culture, so the point is always a dot.
    ''' </summary>
    Public Property valorGlosaProtocolo() As Decimal
        Get
            Return Me.valorGlosaProtocoloField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaProtocoloField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore stops the flag from becoming an element of its own. The pairing with
    ''' valorGlosaProtocolo works by name, so renaming either property breaks the link and the
    ''' amount is then always written.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorGlosaProtocoloSpecified() As Boolean
        Get
            Return Me.valorGlosaProtocoloFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaProtocoloFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement on an array writes one codigoGlosaProtocolo element per entry, as direct siblings
    ''' with no wrapper. Two reasons give two consecutive elements. A Nothing array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("codigoGlosaProtocolo")> _
    Public Property codigoGlosaProtocolo() As ct_motivoGlosa()
        Get
            Return Me.codigoGlosaProtocoloField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.codigoGlosaProtocoloField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlArrayItem makes the array a wrapper element named guia, holding one dadosGuia element per
    ''' entry. With IsNullable False, a Nothing entry gets no xsi:nil element.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("dadosGuia", IsNullable:=False)> _
    Public Property guia() As ct_dadosGuia()
        Get
            Return Me.guiaField
        End Get
        Set(ByVal value As ct_dadosGuia())
            Me.guiaField = value
        End Set
    End Property
End Class

''' <summary>
''' One guide inside a lot or protocol: the provider's and operator's guide numbers, the
''' beneficiary, the date performed, three optional amounts, the procedures and guide-level denial
''' reasons.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosGuia

    Private numeroGuiaPrestadorField As String

    Private numeroGuiaOperadoraField As String

    ''' <summary>
    ''' A reference-type property left as Nothing produces no element, so a beneficiary block
    ''' appears only when an object is assigned.
    ''' </summary>
    Private beneficiarioField As ct_beneficiario

    ''' <summary>
    ''' Written as a schema date through the attribute on dataRealizacao. If it is never assigned,
    ''' it is still written, with the default Date value.
    ''' </summary>
    Private dataRealizacaoField As Date

    Private valorProcessadoGuiaField As Decimal

    ''' <summary>
    ''' Processed, released and denied amounts each have their own flag, so any subset can be
    ''' written. For example, setting valorLiberadoGuiaSpecified alone writes only the released
    ''' amount, even if the other two hold non-zero values.
    ''' </summary>
    Private valorProcessadoGuiaFieldSpecified As Boolean

    Private valorLiberadoGuiaField As Decimal

    Private valorLiberadoGuiaFieldSpecified As Boolean

    Private valorGlosaGuiaField As Decimal

    Private valorGlosaGuiaFieldSpecified As Boolean

    ''' <summary>
    ''' The procedure list is a separate object, so an empty guide can omit the procedimentos
    ''' element entirely by leaving this Nothing.
    ''' </summary>
    Private procedimentosField As ct_dadosGuiaProcedimentos

    ''' <summary>
    ''' Same flat repetition as the lot-level reasons: each entry becomes a codigoGlosaGuia element
    ''' with no wrapper.
    ''' </summary>
    Private codigoGlosaGuiaField() As ct_motivoGlosa

    Public Property numeroGuiaPrestador() As String
        Get
            Return Me.numeroGuiaPrestadorField
        End Get
        Set(ByVal value As String)
            Me.numeroGuiaPrestadorField = value
        End Set
    End Property

    Public Property numeroGuiaOperadora() As String
        Get
            Return Me.numeroGuiaOperadoraField
        End Get
        Set(ByVal value As String)
            Me.numeroGuiaOperadoraField = value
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

    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataRealizacao() As Date
        Get
            Return Me.dataRealizacaoField
        End Get
        Set(ByVal value As Date)
            Me.dataRealizacaoField = value
        End Set
    End Property

    Public Property valorProcessadoGuia() As Decimal
        Get
            Return Me.valorProcessadoGuiaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProcessadoGuiaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorProcessadoGuiaSpecified() As Boolean
        Get
            Return Me.valorProcessadoGuiaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorProcessadoGuiaFieldSpecified = value
        End Set
    End Property

    Public Property valorLiberadoGuia() As Decimal
        Get
            Return Me.valorLiberadoGuiaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorLiberadoGuiaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorLiberadoGuiaSpecified() As Boolean
        Get
            Return Me.valorLiberadoGuiaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorLiberadoGuiaFieldSpecified = value
        End Set
    End Property

    Public Property valorGlosaGuia() As Decimal
        Get
            Return Me.valorGlosaGuiaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaGuiaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorGlosaGuiaSpecified() As Boolean
        Get
            Return Me.valorGlosaGuiaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaGuiaFieldSpecified = value
        End Set
    End Property

    Public Property procedimentos() As ct_dadosGuiaProcedimentos
        Get
            Return Me.procedimentosField
        End Get
        Set(ByVal value As ct_dadosGuiaProcedimentos)
            Me.procedimentosField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("codigoGlosaGuia")> _
    Public Property codigoGlosaGuia() As ct_motivoGlosa()
        Get
            Return Me.codigoGlosaGuiaField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.codigoGlosaGuiaField = value
        End Set
    End Property
End Class

''' <summary>
''' AnonymousType marks this as the inline type of the procedimentos element rather than a named
''' schema type. The class exists only to hold the mixed list of medical and dental procedure items.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosGuiaProcedimentos

    ''' <summary>
    ''' Typed Object so that both item kinds can sit in one array, in the order they appear in the
    ''' XML.
    ''' </summary>
    Private itemsField() As Object

    ''' <summary>
    ''' The runtime type of each entry chooses its element name: ct_dadosProcedimento is written as
    ''' dadosProcedimento, and ct_procedimentoOdontoRealizado as dadosProcedimentoOdonto. Both kinds
    ''' can be mixed freely. Any other type in the array makes serialization throw
    ''' InvalidOperationException. After reading, callers tell the entries apart with TypeOf.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("dadosProcedimento", GetType(ct_dadosProcedimento)), _
     System.Xml.Serialization.XmlElementAttribute("dadosProcedimentoOdonto", GetType(ct_procedimentoOdontoRealizado))> _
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
''' One procedure result within a guide: the table entry, the quantity performed, optional processed
''' and released amounts, the professional participation degree and the denial details.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosProcedimento

    Private procedimentoField As ct_tabela

    ''' <summary>
    ''' A Decimal, so fractional quantities can be carried. It has no Specified flag and is always
    ''' written, as 0 when unset.
    ''' </summary>
    Private quantidadeExecutadaField As Decimal

    Private valorProcessadoField As Decimal

    Private valorProcessadoFieldSpecified As Boolean

    Private valorLiberadoField As Decimal

    Private valorLiberadoFieldSpecified As Boolean

    ''' <summary>
    ''' An enum with a flag. Its default value is still omitted unless grauParticipacaoSpecified is
    ''' True, because the flag alone controls output.
    ''' </summary>
    Private grauParticipacaoField As st_posicaoProfissao

    Private grauParticipacaoFieldSpecified As Boolean

    ''' <summary>
    ''' Nothing leaves out the whole relacaoGlosa block. When it is set, its own members decide
    ''' which parts appear.
    ''' </summary>
    Private relacaoGlosaField As ct_dadosProcedimentoRelacaoGlosa

    Public Property procedimento() As ct_tabela
        Get
            Return Me.procedimentoField
        End Get
        Set(ByVal value As ct_tabela)
            Me.procedimentoField = value
        End Set
    End Property

    Public Property quantidadeExecutada() As Decimal
        Get
            Return Me.quantidadeExecutadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeExecutadaField = value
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

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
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

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorLiberadoSpecified() As Boolean
        Get
            Return Me.valorLiberadoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorLiberadoFieldSpecified = value
        End Set
    End Property

    Public Property grauParticipacao() As st_posicaoProfissao
        Get
            Return Me.grauParticipacaoField
        End Get
        Set(ByVal value As st_posicaoProfissao)
            Me.grauParticipacaoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property grauParticipacaoSpecified() As Boolean
        Get
            Return Me.grauParticipacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.grauParticipacaoFieldSpecified = value
        End Set
    End Property

    Public Property relacaoGlosa() As ct_dadosProcedimentoRelacaoGlosa
        Get
            Return Me.relacaoGlosaField
        End Get
        Set(ByVal value As ct_dadosProcedimentoRelacaoGlosa)
            Me.relacaoGlosaField = value
        End Set
    End Property
End Class

''' <summary>
''' Inline type of relacaoGlosa. It pairs any number of denial reasons with one optional total
''' denied amount for the procedure.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosProcedimentoRelacaoGlosa

    ''' <summary>
    ''' Written as repeated tipoGlosa elements with no wrapper, one per array entry.
    ''' </summary>
    Private tipoGlosaField() As ct_motivoGlosa

    Private valorGlosaField As Decimal

    ''' <summary>
    ''' Controls valorGlosa the same way as the other Specified flags. The reasons can be sent
    ''' without an amount by leaving it False.
    ''' </summary>
    Private valorGlosaFieldSpecified As Boolean

    <System.Xml.Serialization.XmlElementAttribute("tipoGlosa")> _
    Public Property tipoGlosa() As ct_motivoGlosa()
        Get
            Return Me.tipoGlosaField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.tipoGlosaField = value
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

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorGlosaSpecified() As Boolean
        Get
            Return Me.valorGlosaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' One invoice: its number, its lots, and processed, released and denied totals. The totals are
''' stored values; nothing in this class adds them up from the lots.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_dadosConta

    Private numeroFaturaField As String

    Private loteField() As ct_dadosLote

    ''' <summary>
    ''' The processed and released invoice totals have no flags and are always written. The denied
    ''' total is the only optional one.
    ''' </summary>
    Private valorProcessadoFaturaField As Decimal

    Private valorLiberadoFaturaField As Decimal

    Private valorGlosaFaturaField As Decimal

    Private valorGlosaFaturaFieldSpecified As Boolean

    Public Property numeroFatura() As String
        Get
            Return Me.numeroFaturaField
        End Get
        Set(ByVal value As String)
            Me.numeroFaturaField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a lote wrapper containing one dadosLote element per entry. An empty array gives
    ''' an empty wrapper, while Nothing gives none.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("dadosLote", IsNullable:=False)> _
    Public Property lote() As ct_dadosLote()
        Get
            Return Me.loteField
        End Get
        Set(ByVal value As ct_dadosLote())
            Me.loteField = value
        End Set
    End Property

    Public Property valorProcessadoFatura() As Decimal
        Get
            Return Me.valorProcessadoFaturaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProcessadoFaturaField = value
        End Set
    End Property

    Public Property valorLiberadoFatura() As Decimal
        Get
            Return Me.valorLiberadoFaturaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorLiberadoFaturaField = value
        End Set
    End Property

    Public Property valorGlosaFatura() As Decimal
        Get
            Return Me.valorGlosaFaturaField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaFaturaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorGlosaFaturaSpecified() As Boolean
        Get
            Return Me.valorGlosaFaturaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaFaturaFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Top of the account analysis statement: paying source, statement header, provider, the invoice
''' wrapper and the overall totals.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_demonstrativoAnaliseConta

    Private identificacaoFontePagadoraField As ct_identificacaoFontePagadora

    Private cabecalhoDemonstrativoField As ct_cabecalhoDemonstrativo

    Private dadosPrestadorField As ct_contratado

    ''' <summary>
    ''' The invoice sits one level further down, under fatura and then dadosFatura, so a reader
    ''' walks fatura.dadosFatura to reach the lots.
    ''' </summary>
    Private faturaField As ct_demonstrativoAnaliseContaFatura

    Private valorProcessadoGeralField As Decimal

    Private valorLiberadoGeralField As Decimal

    ''' <summary>
    ''' As with the invoice, only the overall denied amount is optional; processed and released are
    ''' always written.
    ''' </summary>
    Private valorGlosaGeralField As Decimal

    Private valorGlosaGeralFieldSpecified As Boolean

    Public Property identificacaoFontePagadora() As ct_identificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set(ByVal value As ct_identificacaoFontePagadora)
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property

    Public Property cabecalhoDemonstrativo() As ct_cabecalhoDemonstrativo
        Get
            Return Me.cabecalhoDemonstrativoField
        End Get
        Set(ByVal value As ct_cabecalhoDemonstrativo)
            Me.cabecalhoDemonstrativoField = value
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

    Public Property fatura() As ct_demonstrativoAnaliseContaFatura
        Get
            Return Me.faturaField
        End Get
        Set(ByVal value As ct_demonstrativoAnaliseContaFatura)
            Me.faturaField = value
        End Set
    End Property

    Public Property valorProcessadoGeral() As Decimal
        Get
            Return Me.valorProcessadoGeralField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProcessadoGeralField = value
        End Set
    End Property

    Public Property valorLiberadoGeral() As Decimal
        Get
            Return Me.valorLiberadoGeralField
        End Get
        Set(ByVal value As Decimal)
            Me.valorLiberadoGeralField = value
        End Set
    End Property

    Public Property valorGlosaGeral() As Decimal
        Get
            Return Me.valorGlosaGeralField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaGeralField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorGlosaGeralSpecified() As Boolean
        Get
            Return Me.valorGlosaGeralFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorGlosaGeralFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Inline type of the fatura element. Its only job is to hold the dadosFatura invoice object.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_demonstrativoAnaliseContaFatura

    Private dadosFaturaField As ct_dadosConta

    Public Property dadosFatura() As ct_dadosConta
        Get
            Return Me.dadosFaturaField
        End Get
        Set(ByVal value As ct_dadosConta)
            Me.dadosFaturaField = value
        End Set
    End Property
End Class

''' <summary>
''' Receipt for an attachment submission. It holds either an error text or the full receipt, never
''' both, because Item holds a single value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_protocoloRecebimentoAnexo

    Private itemField As Object

    ''' <summary>
    ''' The choice is made by the type of Item. A String is written as mensagemErro, and a
    ''' ct_protocoloRecebimentoAnexoProtocoloRecebimento as protocoloRecebimento. Any other type
    ''' makes serialization throw. After reading, test Item with TypeOf to know which case arrived.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("mensagemErro", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("protocoloRecebimento", GetType(ct_protocoloRecebimentoAnexoProtocoloRecebimento))> _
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
''' Inline receipt data for attachments: protocol number, operator, provider, send date, lot number,
''' attachment count, related main guide numbers and a free note.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_protocoloRecebimentoAnexoProtocoloRecebimento

    Private numeroProtocoloRecebimentoField As String

    Private dadosOperadoraField As ct_identificacaoFontePagadora

    Private dadosPrestadorField As ct_contratado

    ''' <summary>
    ''' Serialized with DataType "date" on dataEnvioAnexo, so only the day is kept.
    ''' </summary>
    Private dataEnvioAnexoField As Date

    Private numeroLoteField As String

    ''' <summary>
    ''' Holds a schema integer as text. No .NET numeric range applies to it, and callers put the
    ''' digit string here directly.
    ''' </summary>
    Private quantidadeAnexoField As String

    Private relacaoAnexoField() As String

    Private observacaoField As String

    Public Property numeroProtocoloRecebimento() As String
        Get
            Return Me.numeroProtocoloRecebimentoField
        End Get
        Set(ByVal value As String)
            Me.numeroProtocoloRecebimentoField = value
        End Set
    End Property

    Public Property dadosOperadora() As ct_identificacaoFontePagadora
        Get
            Return Me.dadosOperadoraField
        End Get
        Set(ByVal value As ct_identificacaoFontePagadora)
            Me.dadosOperadoraField = value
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

    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEnvioAnexo() As Date
        Get
            Return Me.dataEnvioAnexoField
        End Get
        Set(ByVal value As Date)
            Me.dataEnvioAnexoField = value
        End Set
    End Property

    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set(ByVal value As String)
            Me.numeroLoteField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType "integer" tells the serializer to treat this text as a schema integer rather than a
    ''' free string.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property quantidadeAnexo() As String
        Get
            Return Me.quantidadeAnexoField
        End Get
        Set(ByVal value As String)
            Me.quantidadeAnexoField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a relacaoAnexo wrapper with one numeroGuiaPrincipal element per String. With
    ''' IsNullable False, Nothing entries do not produce nil elements.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("numeroGuiaPrincipal", IsNullable:=False)> _
    Public Property relacaoAnexo() As String()
        Get
            Return Me.relacaoAnexoField
        End Get
        Set(ByVal value As String())
            Me.relacaoAnexoField = value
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
''' Protocol detail returned with a receipt. It is like ct_dadosLote, but here the protocol value is
''' optional and the denial data is grouped into one codigoGlosaProtocolo object.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_detalheProtocolo

    Private numeroProtocoloField As String

    Private valorProtocoloField As Decimal

    ''' <summary>
    ''' Unlike valorProtocolo in ct_dadosLote, this amount is written only when the flag is True.
    ''' </summary>
    Private valorProtocoloFieldSpecified As Boolean

    ''' <summary>
    ''' A single object, not an array. It carries the reasons and the denied value together, so the
    ''' value cannot appear without its enclosing element.
    ''' </summary>
    Private codigoGlosaProtocoloField As ct_detalheProtocoloCodigoGlosaProtocolo

    Private guiasField() As ct_dadosGuia

    Public Property numeroProtocolo() As String
        Get
            Return Me.numeroProtocoloField
        End Get
        Set(ByVal value As String)
            Me.numeroProtocoloField = value
        End Set
    End Property

    Public Property valorProtocolo() As Decimal
        Get
            Return Me.valorProtocoloField
        End Get
        Set(ByVal value As Decimal)
            Me.valorProtocoloField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorProtocoloSpecified() As Boolean
        Get
            Return Me.valorProtocoloFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorProtocoloFieldSpecified = value
        End Set
    End Property

    Public Property codigoGlosaProtocolo() As ct_detalheProtocoloCodigoGlosaProtocolo
        Get
            Return Me.codigoGlosaProtocoloField
        End Get
        Set(ByVal value As ct_detalheProtocoloCodigoGlosaProtocolo)
            Me.codigoGlosaProtocoloField = value
        End Set
    End Property

    ''' <summary>
    ''' Each guide is written as dadosGuia, as in ct_dadosLote, but the wrapper element here is
    ''' named guias.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("dadosGuia", IsNullable:=False)> _
    Public Property guias() As ct_dadosGuia()
        Get
            Return Me.guiasField
        End Get
        Set(ByVal value As ct_dadosGuia())
            Me.guiasField = value
        End Set
    End Property
End Class

''' <summary>
''' Inline type of codigoGlosaProtocolo: repeated motivoGlosa elements followed by the denied
''' amount.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_detalheProtocoloCodigoGlosaProtocolo

    Private motivoGlosaField() As ct_motivoGlosa

    ''' <summary>
    ''' No Specified flag, so valorGlosaProtocolo is always written whenever this object is present,
    ''' as 0 if unset.
    ''' </summary>
    Private valorGlosaProtocoloField As Decimal

    <System.Xml.Serialization.XmlElementAttribute("motivoGlosa")> _
    Public Property motivoGlosa() As ct_motivoGlosa()
        Get
            Return Me.motivoGlosaField
        End Get
        Set(ByVal value As ct_motivoGlosa())
            Me.motivoGlosaField = value
        End Set
    End Property

    Public Property valorGlosaProtocolo() As Decimal
        Get
            Return Me.valorGlosaProtocoloField
        End Get
        Set(ByVal value As Decimal)
            Me.valorGlosaProtocoloField = value
        End Set
    End Property
End Class

''' <summary>
''' Receipt for a lot submission, with the same either-or shape as ct_protocoloRecebimentoAnexo. The
''' protocoloRecebimento branch uses a different class, so objects from the two receipts are not
''' interchangeable.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_protocoloRecebimento

    Private itemField As Object

    ''' <summary>
    ''' A String becomes mensagemErro, and a ct_protocoloRecebimentoProtocoloRecebimento becomes
    ''' protocoloRecebimento. Any other type makes serialization fail.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("mensagemErro", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("protocoloRecebimento", GetType(ct_protocoloRecebimentoProtocoloRecebimento))> _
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
''' Inline receipt data for a lot: protocol number, operator, provider, lot number, send date and
''' the protocol detail.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_protocoloRecebimentoProtocoloRecebimento

    Private numeroProtocoloRecebimentoField As String

    Private dadosOperadoraField As ct_identificacaoFontePagadora

    Private dadosPrestadorField As ct_contratado

    Private numeroLoteField As String

    Private dataEnvioLoteField As Date

    ''' <summary>
    ''' Carries the per-guide results through ct_detalheProtocolo. Nothing omits the detail element.
    ''' </summary>
    Private mensagemDetalheProtocoloField As ct_detalheProtocolo

    Public Property numeroProtocoloRecebimento() As String
        Get
            Return Me.numeroProtocoloRecebimentoField
        End Get
        Set(ByVal value As String)
            Me.numeroProtocoloRecebimentoField = value
        End Set
    End Property

    Public Property dadosOperadora() As ct_identificacaoFontePagadora
        Get
            Return Me.dadosOperadoraField
        End Get
        Set(ByVal value As ct_identificacaoFontePagadora)
            Me.dadosOperadoraField = value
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

    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set(ByVal value As String)
            Me.numeroLoteField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property dataEnvioLote() As Date
        Get
            Return Me.dataEnvioLoteField
        End Get
        Set(ByVal value As Date)
            Me.dataEnvioLoteField = value
        End Set
    End Property

    Public Property mensagemDetalheProtocolo() As ct_detalheProtocolo
        Get
            Return Me.mensagemDetalheProtocoloField
        End Get
        Set(ByVal value As ct_detalheProtocolo)
            Me.mensagemDetalheProtocoloField = value
        End Set
    End Property
End Class

''' <summary>
''' Identifies the software that produced a message: name, version and maker, all as plain text
''' elements.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_identificacaoSoftwareGerador

    Private nomeAplicativoField As String

    Private versaoAplicativoField As String

    Private fabricanteAplicativoField As String

    Public Property nomeAplicativo() As String
        Get
            Return Me.nomeAplicativoField
        End Get
        Set(ByVal value As String)
            Me.nomeAplicativoField = value
        End Set
    End Property

    Public Property versaoAplicativo() As String
        Get
            Return Me.versaoAplicativoField
        End Get
        Set(ByVal value As String)
            Me.versaoAplicativoField = value
        End Set
    End Property

    Public Property fabricanteAplicativo() As String
        Get
            Return Me.fabricanteAplicativoField
        End Get
        Set(ByVal value As String)
            Me.fabricanteAplicativoField = value
        End Set
    End Property
End Class

''' <summary>
''' Inline type for a business failure in the transaction header. It extends ct_motivoGlosa with a
''' free observation. XmlSerializer writes the inherited members before observacao.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class cabecalhoTransacaoFalhaNegocio
    Inherits ct_motivoGlosa

    Private observacaoField As String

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
''' Sender of a transaction, given as exactly one of cnpjPagador, codigoPrestadorNaOperadora or
''' registroANS.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class cabecalhoTransacaoOrigem

    Private itemField As Object

    ''' <summary>
    ''' Records which of the three element names Item is written under. The serializer reads this
    ''' value because type alone cannot tell the two String cases apart.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType1

    ''' <summary>
    ''' cnpjPagador and registroANS both map to String, so XmlChoiceIdentifier makes the serializer
    ''' take the element name from ItemElementName. To send a registroANS, put the text in Item and
    ''' set ItemElementName to the matching enum member. A mismatch between the enum and the type of
    ''' Item makes serialization throw. When reading, the serializer fills both properties.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("cnpjPagador", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("codigoPrestadorNaOperadora", GetType(ct_identificacaoPrestadorExecutante)), _
     System.Xml.Serialization.XmlElementAttribute("registroANS", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(ByVal value As Object)
            Me.itemField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the enum out of the XML; it only steers which element name Item uses.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType1
        Get
            Return Me.itemElementNameField
        End Get
        Set(ByVal value As ItemChoiceType1)
            Me.itemElementNameField = value
        End Set
    End Property
End Class

''' <summary>
''' Receiver of a transaction, with the same three-way choice as the origin. It uses its own enum
''' type, ItemChoiceType2, so values from cabecalhoTransacaoOrigem cannot be assigned here.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class cabecalhoTransacaoDestino

    Private itemField As Object

    Private itemElementNameField As ItemChoiceType2

    ''' <summary>
    ''' Same rule as the origin: set Item and ItemElementName together so they agree, or writing
    ''' fails.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("cnpjPagador", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("codigoPrestadorNaOperadora", GetType(ct_identificacaoPrestadorExecutante)), _
     System.Xml.Serialization.XmlElementAttribute("registroANS", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(ByVal value As Object)
            Me.itemField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType2
        Get
            Return Me.itemElementNameField
        End Get
        Set(ByVal value As ItemChoiceType2)
            Me.itemElementNameField = value
        End Set
    End Property
End Class

''' <summary>
''' Body of a message from operator to provider. It is a list of response objects, each written
''' under the element name tied to its class.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class mensagemTISSOperadoraParaPrestador

    Private itemsField() As Object

    ''' <summary>
    ''' Each of the ten listed classes maps to one element name, and no two share a type, so no
    ''' choice identifier is needed. An object of any unlisted class, including a base class of a
    ''' listed one, makes serialization throw. Readers sort the results with TypeOf.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("autorizacaoServico", GetType(mensagemTISSOperadoraParaPrestadorAutorizacaoServico)), _
     System.Xml.Serialization.XmlElementAttribute("autorizacaoServicoOdonto", GetType(mensagemTISSOperadoraParaPrestadorAutorizacaoServicoOdonto)), _
     System.Xml.Serialization.XmlElementAttribute("demonstrativosRetorno", GetType(mensagemTISSOperadoraParaPrestadorDemonstrativosRetorno)), _
     System.Xml.Serialization.XmlElementAttribute("protocoloRecebimento", GetType(ct_protocoloRecebimento)), _
     System.Xml.Serialization.XmlElementAttribute("protocoloRecebimentoAnexo", GetType(ct_protocoloRecebimentoAnexo)), _
     System.Xml.Serialization.XmlElementAttribute("reciboCancelaGuia", GetType(ct_reciboCancelaGuia)), _
     System.Xml.Serialization.XmlElementAttribute("reciboComunicacao", GetType(ct_reciboComunicacaoBeneficiario)), _
     System.Xml.Serialization.XmlElementAttribute("respostaElegibilidade", GetType(ct_retornoElegibilidade)), _
     System.Xml.Serialization.XmlElementAttribute("situacaoAutorizacao", GetType(ct_situacaoAutorizacao)), _
     System.Xml.Serialization.XmlElementAttribute("situacaoProtocolo", GetType(ct_StatusProtocolo))> _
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
''' Authorization response that adds an approved stay extension to the fields inherited from
''' ct_autorizacaoProcedimento, which are written first. Only an instance of this derived class
''' produces an autorizacaoServico element in Items.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class mensagemTISSOperadoraParaPrestadorAutorizacaoServico
    Inherits ct_autorizacaoProcedimento

    ''' <summary>
    ''' Left as Nothing, the diariaProrrogacaoAutorizada element is omitted and only the inherited
    ''' authorization data is written.
    ''' </summary>
    Private diariaProrrogacaoAutorizadaField As mensagemTISSOperadoraParaPrestadorAutorizacaoServicoDiariaProrrogacaoAutorizada

    Public Property diariaProrrogacaoAutorizada() As mensagemTISSOperadoraParaPrestadorAutorizacaoServicoDiariaProrrogacaoAutorizada
        Get
            Return Me.diariaProrrogacaoAutorizadaField
        End Get
        Set(ByVal value As mensagemTISSOperadoraParaPrestadorAutorizacaoServicoDiariaProrrogacaoAutorizada)
            Me.diariaProrrogacaoAutorizadaField = value
        End Set
    End Property
End Class
