' Maps two statement documents and a lot-status result onto field-backed classes that
' XmlSerializer reads and writes; no member computes, checks or converts anything.
' ct_demonstrativoPagamento nests a header, a payer, a provider, ct_dadoBancario, a summary of
' ct_dadosResumo rows with grand totals, and a wrapped list of discount items.
' ct_demonstrativoOdontologia nests a list of payments, each holding lots of guides of performed
' procedures. It then adds taxable, tax and non-taxable groups of descontos and creditos. Element
' names, nesting and output order come from the attributes and from declaration order, so renaming
' or reordering members changes the XML. Optional amounts travel with a paired Specified flag, and
' that flag must be set for the amount to be written.
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_StatusProtocoloLote
    
    ''' <summary>
    ''' Entries are kept in document order and may mix types. On write, each ct_statusLote becomes a
    ''' detalheLote element and each String becomes a mensagemErro element, chosen by runtime type;
    ''' on read, the reverse mapping fills the array. AnonymousType means the class has no named
    ''' type in the schema, only this inline shape.
    ''' </summary>
    Private itemsField() As Object
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("detalheLote", GetType(ct_statusLote)),  _
     System.Xml.Serialization.XmlElementAttribute("mensagemErro", GetType(String))>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' The array reference is stored as given, not copied, so later edits to the caller's
            ' array show through. Writing an entry of any other type makes the serializer throw
            ' InvalidOperationException.
            Me.itemsField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_dadosResumo
    
    ''' <summary>
    ''' One row of a statement summary, listed in
    ''' ct_demonstrativoPagamentoDadosResumo.detalheResumo. String identifiers take any text
    ''' unchecked, and a Nothing string makes the serializer leave its element out.
    ''' </summary>
    Private numeroFaturaField As String
    
    Private numeroLoteField As String
    
    ''' <summary>
    ''' Date has no Specified partner, so this element is always written; an unassigned value goes
    ''' out as Date.MinValue.
    ''' </summary>
    Private dataEnvioLoteField As Date
    
    Private numeroProtocoloField As String
    
    ''' <summary>
    ''' Every Decimal here except valorGlosa is always written, so an amount never assigned appears
    ''' as 0. The class keeps no arithmetic relation between the informed, processed, released and
    ''' glosa amounts.
    ''' </summary>
    Private valorInformadoField As Decimal
    
    Private valorProcessadoField As Decimal
    
    Private valorLiberadoField As Decimal
    
    Private valorGlosaField As Decimal
    
    ''' <summary>
    ''' Backs valorGlosaSpecified and starts False, so setting valorGlosa alone is not enough:
    ''' without this flag the amount is dropped on write.
    ''' </summary>
    Private valorGlosaFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property numeroFatura() As String
        Get
            Return Me.numeroFaturaField
        End Get
        Set
            Me.numeroFaturaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set
            Me.numeroLoteField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataEnvioLote() As Date
        Get
            Return Me.dataEnvioLoteField
        End Get
        Set
            ' DataType date makes the serializer write and read only the calendar date, so any
            ' time of day assigned here is lost in a round trip.
            Me.dataEnvioLoteField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property numeroProtocolo() As String
        Get
            Return Me.numeroProtocoloField
        End Get
        Set
            Me.numeroProtocoloField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorInformado() As Decimal
        Get
            Return Me.valorInformadoField
        End Get
        Set
            Me.valorInformadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorProcessado() As Decimal
        Get
            Return Me.valorProcessadoField
        End Get
        Set
            Me.valorProcessadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorLiberado() As Decimal
        Get
            Return Me.valorLiberadoField
        End Get
        Set
            Me.valorLiberadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorGlosa() As Decimal
        Get
            Return Me.valorGlosaField
        End Get
        Set
            Me.valorGlosaField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorGlosaSpecified() As Boolean
        Get
            ' XmlIgnore keeps the flag itself out of the XML, and the serializer pairs it with
            ' valorGlosa by name. Example: valorGlosa = 12.50 with this flag False writes no
            ' valorGlosa element, and reading that output back gives 0 with the flag False. When
            ' the element is present on read, the flag is set True.
            Return Me.valorGlosaFieldSpecified
        End Get
        Set
            Me.valorGlosaFieldSpecified = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_dadoBancario
    
    ''' <summary>
    ''' Bank payment details referenced by ct_demonstrativoPagamento.dadosPagamento. Like the other
    ''' Date fields, it has no Specified flag, so it is always written.
    ''' </summary>
    Private dataPagamentoField As Date
    
    Private formaPagamentoField As st_formaPagamento
    
    ''' <summary>
    ''' Held as text although the XML type is integer; see the banco property.
    ''' </summary>
    Private bancoField As String
    
    ''' <summary>
    ''' agencia and contaCorrente are plain strings with no declared XML data type, so any text is
    ''' written as given.
    ''' </summary>
    Private agenciaField As String
    
    Private contaCorrenteField As String
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataPagamento() As Date
        Get
            Return Me.dataPagamentoField
        End Get
        Set
            Me.dataPagamentoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property formaPagamento() As st_formaPagamento
        Get
            Return Me.formaPagamentoField
        End Get
        Set
            Me.formaPagamentoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property banco() As String
        Get
            Return Me.bancoField
        End Get
        Set
            ' The value is stored and written as the caller's text, with no numeric parsing here,
            ' so callers must supply text that the schema's integer type accepts.
            Me.bancoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property agencia() As String
        Get
            Return Me.agenciaField
        End Get
        Set
            Me.agenciaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property contaCorrente() As String
        Get
            Return Me.contaCorrenteField
        End Get
        Set
            Me.contaCorrenteField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoPagamento
    
    ''' <summary>
    ''' Root shape of one statement: header, payer, provider, bank data, summary, valorTotal,
    ''' wrapped discounts and valorFinalLiberado, written in that order. Object members left Nothing
    ''' are omitted from the XML.
    ''' </summary>
    Private cabecalhoDemonstrativoField As ct_cabecalhoDemonstrativo
    
    Private identificacaoFontePagadoraField As ct_identificacaoFontePagadora
    
    Private dadosPrestadorField As ct_contratado
    
    Private dadosPagamentoField As ct_dadoBancario
    
    ''' <summary>
    ''' The summary type is anonymous in the schema, so it exists only as this element's content.
    ''' </summary>
    Private dadosResumoField As ct_demonstrativoPagamentoDadosResumo
    
    ''' <summary>
    ''' valorTotal and valorFinalLiberado are stored as assigned; nothing here derives them from the
    ''' summary or the discounts, so the caller must keep them consistent. Both are always written,
    ''' as 0 if unset.
    ''' </summary>
    Private valorTotalField As Decimal
    
    ''' <summary>
    ''' Serialized as a demaisDescontos wrapper element holding one itemDesconto element per entry.
    ''' </summary>
    Private demaisDescontosField() As ct_descontosItemDesconto
    
    Private valorFinalLiberadoField As Decimal
    
    '''<remarks/>
    Public Property cabecalhoDemonstrativo() As ct_cabecalhoDemonstrativo
        Get
            Return Me.cabecalhoDemonstrativoField
        End Get
        Set
            Me.cabecalhoDemonstrativoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property identificacaoFontePagadora() As ct_identificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dadosPrestador() As ct_contratado
        Get
            Return Me.dadosPrestadorField
        End Get
        Set
            Me.dadosPrestadorField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dadosPagamento() As ct_dadoBancario
        Get
            Return Me.dadosPagamentoField
        End Get
        Set
            Me.dadosPagamentoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dadosResumo() As ct_demonstrativoPagamentoDadosResumo
        Get
            Return Me.dadosResumoField
        End Get
        Set
            Me.dadosResumoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotal() As Decimal
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("itemDesconto", IsNullable:=false)>  _
    Public Property demaisDescontos() As ct_descontosItemDesconto()
        Get
            Return Me.demaisDescontosField
        End Get
        Set
            ' A Nothing array omits the wrapper entirely, while an empty array writes an empty
            ' wrapper. IsNullable false means Nothing entries inside the array are skipped instead
            ' of being written as nil elements.
            Me.demaisDescontosField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorFinalLiberado() As Decimal
        Get
            Return Me.valorFinalLiberadoField
        End Get
        Set
            Me.valorFinalLiberadoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_cabecalhoDemonstrativo
    
    ''' <summary>
    ''' Header shared by both statement classes through their cabecalhoDemonstrativo properties.
    ''' </summary>
    Private numeroDemonstrativoField As String
    
    Private dataEmissaoField As Date
    
    '''<remarks/>
    Public Property numeroDemonstrativo() As String
        Get
            Return Me.numeroDemonstrativoField
        End Get
        Set
            Me.numeroDemonstrativoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataEmissao() As Date
        Get
            Return Me.dataEmissaoField
        End Get
        Set
            ' Only the date part is written because of DataType date; the time of day is dropped.
            Me.dataEmissaoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoPagamentoDadosResumo
    
    ''' <summary>
    ''' XmlElementAttribute on an array flattens it: each row is written as a sibling detalheResumo
    ''' element with no wrapper, ahead of the grand totals.
    ''' </summary>
    Private detalheResumoField() As ct_dadosResumo
    
    ''' <summary>
    ''' The grand totals are stored as assigned, and none is summed from detalheResumo, so editing a
    ''' row later does not change them.
    ''' </summary>
    Private totalGeralInformadoField As Decimal
    
    Private totalGeralProcessadoField As Decimal
    
    Private totalGeralGlosaField As Decimal
    
    ''' <summary>
    ''' Only TotalGeralGlosa is optional. It is written only while this flag is True, and reading a
    ''' document that has the element sets the flag True.
    ''' </summary>
    Private totalGeralGlosaFieldSpecified As Boolean
    
    Private totalGeralLiberadoField As Decimal
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("detalheResumo")>  _
    Public Property detalheResumo() As ct_dadosResumo()
        Get
            Return Me.detalheResumoField
        End Get
        Set
            Me.detalheResumoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property totalGeralInformado() As Decimal
        Get
            Return Me.totalGeralInformadoField
        End Get
        Set
            Me.totalGeralInformadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalGeralProcessado() As Decimal
        Get
            ' With no XmlElementAttribute, the property name is the element name. So the
            ' capitalization of TotalGeralProcessado, TotalGeralGlosa and TotalGeralLiberado is
            ' what appears in the XML, and the field names play no part; renaming these properties
            ' changes the document.
            Return Me.totalGeralProcessadoField
        End Get
        Set
            Me.totalGeralProcessadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalGeralGlosa() As Decimal
        Get
            Return Me.totalGeralGlosaField
        End Get
        Set
            Me.totalGeralGlosaField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TotalGeralGlosaSpecified() As Boolean
        Get
            Return Me.totalGeralGlosaFieldSpecified
        End Get
        Set
            Me.totalGeralGlosaFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalGeralLiberado() As Decimal
        Get
            Return Me.totalGeralLiberadoField
        End Get
        Set
            Me.totalGeralLiberadoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_descontosItemDesconto
    
    ''' <summary>
    ''' One discount entry of ct_demonstrativoPagamento.demaisDescontos, written as an itemDesconto
    ''' element with the amount first, then the description.
    ''' </summary>
    Private valorDescontoField As Decimal
    
    Private descricaoField As String
    
    '''<remarks/>
    Public Property valorDesconto() As Decimal
        Get
            Return Me.valorDescontoField
        End Get
        Set
            Me.valorDescontoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property descricao() As String
        Get
            Return Me.descricaoField
        End Get
        Set
            Me.descricaoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_creditoOdonto
    
    ''' <summary>
    ''' Same two members as ct_descontoOdonto but in the opposite order. The serializer follows
    ''' declaration order, so valorDesconto is written before descricao here and after it there;
    ''' swapping them changes element order.
    ''' </summary>
    Private valorDescontoField As Decimal
    
    Private descricaoField As String
    
    '''<remarks/>
    Public Property valorDesconto() As Decimal
        Get
            Return Me.valorDescontoField
        End Get
        Set
            Me.valorDescontoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property descricao() As String
        Get
            Return Me.descricaoField
        End Get
        Set
            Me.descricaoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_descontoOdonto
    
    ''' <summary>
    ''' Used for the descontos lists of the three debit and credit groups of
    ''' ct_demonstrativoOdontologia; descricao is written first.
    ''' </summary>
    Private descricaoField As String
    
    Private valorDescontoField As Decimal
    
    '''<remarks/>
    Public Property descricao() As String
        Get
            Return Me.descricaoField
        End Get
        Set
            Me.descricaoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorDesconto() As Decimal
        Get
            Return Me.valorDescontoField
        End Get
        Set
            Me.valorDescontoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_totalDemoOdonto
    
    ''' <summary>
    ''' Three totals reused at two levels: a lot's totalGeralLote and a payment's totalGeral. All
    ''' are plain Decimals that are always written, and none is computed from the guides.
    ''' </summary>
    Private valorTotalGeralGlosaField As Decimal
    
    Private valorTotalGeralLiberadoField As Decimal
    
    Private valorTotalProcessadoGuiaField As Decimal
    
    '''<remarks/>
    Public Property valorTotalGeralGlosa() As Decimal
        Get
            Return Me.valorTotalGeralGlosaField
        End Get
        Set
            Me.valorTotalGeralGlosaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalGeralLiberado() As Decimal
        Get
            Return Me.valorTotalGeralLiberadoField
        End Get
        Set
            Me.valorTotalGeralLiberadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalProcessadoGuia() As Decimal
        Get
            Return Me.valorTotalProcessadoGuiaField
        End Get
        Set
            Me.valorTotalProcessadoGuiaField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_detalheGuiaOdonto
    
    ''' <summary>
    ''' One guide within a lot (ct_loteOdonto.detalheGuia). It carries its performed procedures and
    ''' three guide totals, which are stored as given rather than summed from those procedures.
    ''' </summary>
    Private numeroGuiaPrestadorField As String
    
    Private numeroGuiaOperadoraField As String
    
    Private codigoBeneficiarioField As String
    
    Private nomeBeneficiarioField As String
    
    ''' <summary>
    ''' Written as a procedimentoRealizado wrapper with one procedimentosOdonto element per entry.
    ''' The item name differs from the type name, so the name in the attribute is what matches the
    ''' XML.
    ''' </summary>
    Private procedimentoRealizadoField() As ct_procedimentoOdontoRealizado
    
    Private valorTotalGlosaGuiaField As Decimal
    
    Private valorTotalLiberadoGuiaField As Decimal
    
    Private valorTotalProcessadoGuiaField As Decimal
    
    '''<remarks/>
    Public Property numeroGuiaPrestador() As String
        Get
            Return Me.numeroGuiaPrestadorField
        End Get
        Set
            Me.numeroGuiaPrestadorField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property numeroGuiaOperadora() As String
        Get
            Return Me.numeroGuiaOperadoraField
        End Get
        Set
            Me.numeroGuiaOperadoraField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property codigoBeneficiario() As String
        Get
            Return Me.codigoBeneficiarioField
        End Get
        Set
            Me.codigoBeneficiarioField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property NomeBeneficiario() As String
        Get
            ' The property name, with its capital N, is the element name because no
            ' XmlElementAttribute renames it; the field name plays no part in the XML.
            Return Me.nomeBeneficiarioField
        End Get
        Set
            Me.nomeBeneficiarioField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentosOdonto", IsNullable:=false)>  _
    Public Property procedimentoRealizado() As ct_procedimentoOdontoRealizado()
        Get
            Return Me.procedimentoRealizadoField
        End Get
        Set
            Me.procedimentoRealizadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalGlosaGuia() As Decimal
        Get
            Return Me.valorTotalGlosaGuiaField
        End Get
        Set
            Me.valorTotalGlosaGuiaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalLiberadoGuia() As Decimal
        Get
            Return Me.valorTotalLiberadoGuiaField
        End Get
        Set
            Me.valorTotalLiberadoGuiaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalProcessadoGuia() As Decimal
        Get
            Return Me.valorTotalProcessadoGuiaField
        End Get
        Set
            Me.valorTotalProcessadoGuiaField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_procedimentoOdontoRealizado
    
    ''' <summary>
    ''' One performed procedure. procedimentoOdonto and denteRegiao hold types declared elsewhere
    ''' and are left out of the XML while Nothing.
    ''' </summary>
    Private procedimentoOdontoField As ct_tabela
    
    Private denteRegiaoField As ct_denteRegiao
    
    ''' <summary>
    ''' face is free text with no check here.
    ''' </summary>
    Private faceField As String
    
    Private dataRealizacaoField As Date
    
    Private quantidadeField As Decimal
    
    ''' <summary>
    ''' quantidade and valorGlosaEstorno are the only optional numbers in this class. Each is
    ''' written only while its Specified flag is True, and a read sets the flag when the element is
    ''' present.
    ''' </summary>
    Private quantidadeFieldSpecified As Boolean
    
    ''' <summary>
    ''' valorProcessado and valorLiberado are always written, and no code here links them to
    ''' valorGlosaEstorno or to the glosas list.
    ''' </summary>
    Private valorProcessadoField As Decimal
    
    Private valorGlosaEstornoField As Decimal
    
    ''' <summary>
    ''' Starts False, so a valorGlosaEstorno assigned without also setting
    ''' valorGlosaEstornoSpecified is dropped on write.
    ''' </summary>
    Private valorGlosaEstornoFieldSpecified As Boolean
    
    ''' <summary>
    ''' Written as a glosas wrapper holding one motivoGlosa element per entry; a Nothing array
    ''' writes no wrapper, and Nothing entries are skipped.
    ''' </summary>
    Private glosasField() As ct_motivoGlosa
    
    Private valorLiberadoField As Decimal
    
    '''<remarks/>
    Public Property procedimentoOdonto() As ct_tabela
        Get
            Return Me.procedimentoOdontoField
        End Get
        Set
            Me.procedimentoOdontoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property denteRegiao() As ct_denteRegiao
        Get
            Return Me.denteRegiaoField
        End Get
        Set
            Me.denteRegiaoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property face() As String
        Get
            Return Me.faceField
        End Get
        Set
            Me.faceField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataRealizacao() As Date
        Get
            Return Me.dataRealizacaoField
        End Get
        Set
            Me.dataRealizacaoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property quantidade() As Decimal
        Get
            Return Me.quantidadeField
        End Get
        Set
            Me.quantidadeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeSpecified() As Boolean
        Get
            Return Me.quantidadeFieldSpecified
        End Get
        Set
            Me.quantidadeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorProcessado() As Decimal
        Get
            Return Me.valorProcessadoField
        End Get
        Set
            Me.valorProcessadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorGlosaEstorno() As Decimal
        Get
            Return Me.valorGlosaEstornoField
        End Get
        Set
            Me.valorGlosaEstornoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorGlosaEstornoSpecified() As Boolean
        Get
            Return Me.valorGlosaEstornoFieldSpecified
        End Get
        Set
            Me.valorGlosaEstornoFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("motivoGlosa", IsNullable:=false)>  _
    Public Property glosas() As ct_motivoGlosa()
        Get
            Return Me.glosasField
        End Get
        Set
            Me.glosasField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorLiberado() As Decimal
        Get
            Return Me.valorLiberadoField
        End Get
        Set
            Me.valorLiberadoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_loteOdonto
    
    ''' <summary>
    ''' Base lot shape: a number, flattened guides, then three lot totals.
    ''' ct_dadosPagamentoLoteOdonto extends it with totalGeralLote, which the serializer writes
    ''' after these inherited members.
    ''' </summary>
    Private numeroLoteField As String
    
    ''' <summary>
    ''' Each guide is written as a sibling detalheGuia element with no wrapper.
    ''' </summary>
    Private detalheGuiaField() As ct_detalheGuiaOdonto
    
    ''' <summary>
    ''' Lot totals are written in declaration order (liberado, processado, glosa) and are not
    ''' derived from detalheGuia.
    ''' </summary>
    Private valorTotalLiberadoLoteField As Decimal
    
    Private valorTotalProcessadoLoteField As Decimal
    
    Private valorTotalGlosaLoteField As Decimal
    
    '''<remarks/>
    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set
            Me.numeroLoteField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("detalheGuia")>  _
    Public Property detalheGuia() As ct_detalheGuiaOdonto()
        Get
            Return Me.detalheGuiaField
        End Get
        Set
            Me.detalheGuiaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalLiberadoLote() As Decimal
        Get
            Return Me.valorTotalLiberadoLoteField
        End Get
        Set
            Me.valorTotalLiberadoLoteField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalProcessadoLote() As Decimal
        Get
            Return Me.valorTotalProcessadoLoteField
        End Get
        Set
            Me.valorTotalProcessadoLoteField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalGlosaLote() As Decimal
        Get
            Return Me.valorTotalGlosaLoteField
        End Get
        Set
            Me.valorTotalGlosaLoteField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_dadosPagamento
    
    ''' <summary>
    ''' Base payment shape: a payment date and its lots. ct_demonstrativoOdontologiaDadosPagamento
    ''' adds totalGeral after these.
    ''' </summary>
    Private dataPagamentoField As Date
    
    ''' <summary>
    ''' Typed with the derived lot class, so every lot read or written here carries totalGeralLote.
    ''' Each lot is written as a sibling loteOdonto element.
    ''' </summary>
    Private loteOdontoField() As ct_dadosPagamentoLoteOdonto
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property dataPagamento() As Date
        Get
            Return Me.dataPagamentoField
        End Get
        Set
            Me.dataPagamentoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("loteOdonto")>  _
    Public Property loteOdonto() As ct_dadosPagamentoLoteOdonto()
        Get
            Return Me.loteOdontoField
        End Get
        Set
            Me.loteOdontoField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_dadosPagamentoLoteOdonto
    Inherits ct_loteOdonto
    
    ''' <summary>
    ''' AnonymousType means this shape exists only inline under loteOdonto. A Nothing total omits
    ''' the element.
    ''' </summary>
    Private totalGeralLoteField As ct_totalDemoOdonto
    
    '''<remarks/>
    Public Property totalGeralLote() As ct_totalDemoOdonto
        Get
            Return Me.totalGeralLoteField
        End Get
        Set
            Me.totalGeralLoteField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_identificadorPrestOdontoDemo
    
    ''' <summary>
    ''' Holds one identifier whose element name is decided at run time rather than by the property
    ''' name.
    ''' </summary>
    Private itemField As String
    
    ''' <summary>
    ''' XmlIgnore hides this from the XML. XmlChoiceIdentifier on Item points the serializer here to
    ''' choose between CNPJ and cpf when writing, and the serializer fills it from the element name
    ''' it finds when reading.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType3
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("CNPJ", GetType(String)),  _
     System.Xml.Serialization.XmlElementAttribute("cpf", GetType(String)),  _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")>  _
    Public Property Item() As String
        Get
            Return Me.itemField
        End Get
        Set
            ' Set ItemElementName alongside Item, because the text alone does not decide the
            ' element name. If ItemElementName is never assigned, it keeps the enum's default
            ' member, and that member picks the name.
            Me.itemField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemElementName() As ItemChoiceType3
        Get
            Return Me.itemElementNameField
        End Get
        Set
            Me.itemElementNameField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologia
    
    ''' <summary>
    ''' Root shape of the second statement kind. It shares the header and payer types with
    ''' ct_demonstrativoPagamento but uses its own provider block, a list of payments and three
    ''' debit/credit groups, then valorFinalReceber and observacao, all written in declaration
    ''' order.
    ''' </summary>
    Private cabecalhoDemonstrativoField As ct_cabecalhoDemonstrativo
    
    Private identificacaoFontePagadoraField As ct_identificacaoFontePagadora
    
    Private dadosPrestadorField As ct_demonstrativoOdontologiaDadosPrestador
    
    ''' <summary>
    ''' Flattened: each payment is written as a sibling dadosPagamento element with no wrapper.
    ''' </summary>
    Private dadosPagamentoField() As ct_demonstrativoOdontologiaDadosPagamento
    
    ''' <summary>
    ''' The three groups are optional objects, omitted while Nothing. valorFinalReceber is always
    ''' written and is not computed from them or from the payments.
    ''' </summary>
    Private debitosCreditosTributaveisField As ct_demonstrativoOdontologiaDebitosCreditosTributaveis
    
    Private demaisImpostosField As ct_demonstrativoOdontologiaDemaisImpostos
    
    Private debitosCreditosNaoTributaveisField As ct_demonstrativoOdontologiaDebitosCreditosNaoTributaveis
    
    Private valorFinalReceberField As Decimal
    
    ''' <summary>
    ''' observacao is written only when it is not Nothing.
    ''' </summary>
    Private observacaoField As String
    
    '''<remarks/>
    Public Property cabecalhoDemonstrativo() As ct_cabecalhoDemonstrativo
        Get
            Return Me.cabecalhoDemonstrativoField
        End Get
        Set
            Me.cabecalhoDemonstrativoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property identificacaoFontePagadora() As ct_identificacaoFontePagadora
        Get
            Return Me.identificacaoFontePagadoraField
        End Get
        Set
            Me.identificacaoFontePagadoraField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dadosPrestador() As ct_demonstrativoOdontologiaDadosPrestador
        Get
            Return Me.dadosPrestadorField
        End Get
        Set
            Me.dadosPrestadorField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("dadosPagamento")>  _
    Public Property dadosPagamento() As ct_demonstrativoOdontologiaDadosPagamento()
        Get
            Return Me.dadosPagamentoField
        End Get
        Set
            Me.dadosPagamentoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property debitosCreditosTributaveis() As ct_demonstrativoOdontologiaDebitosCreditosTributaveis
        Get
            Return Me.debitosCreditosTributaveisField
        End Get
        Set
            Me.debitosCreditosTributaveisField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property demaisImpostos() As ct_demonstrativoOdontologiaDemaisImpostos
        Get
            Return Me.demaisImpostosField
        End Get
        Set
            Me.demaisImpostosField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property debitosCreditosNaoTributaveis() As ct_demonstrativoOdontologiaDebitosCreditosNaoTributaveis
        Get
            Return Me.debitosCreditosNaoTributaveisField
        End Get
        Set
            Me.debitosCreditosNaoTributaveisField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorFinalReceber() As Decimal
        Get
            Return Me.valorFinalReceberField
        End Get
        Set
            Me.valorFinalReceberField = value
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

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologiaDadosPrestador
    
    ''' <summary>
    ''' Anonymous provider block used only by ct_demonstrativoOdontologia. All its members are
    ''' reference types, so any member left Nothing is omitted.
    ''' </summary>
    Private codigoPrestadorNaOperadoraField As String
    
    ''' <summary>
    ''' Carries a CNPJ or cpf choice; see ct_identificadorPrestOdontoDemo.
    ''' </summary>
    Private identificadorPrestadorField As ct_identificadorPrestOdontoDemo
    
    Private nomeContratadoField As String
    
    Private numeroCNESField As String
    
    '''<remarks/>
    Public Property codigoPrestadorNaOperadora() As String
        Get
            Return Me.codigoPrestadorNaOperadoraField
        End Get
        Set
            Me.codigoPrestadorNaOperadoraField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property identificadorPrestador() As ct_identificadorPrestOdontoDemo
        Get
            Return Me.identificadorPrestadorField
        End Get
        Set
            Me.identificadorPrestadorField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property nomeContratado() As String
        Get
            Return Me.nomeContratadoField
        End Get
        Set
            Me.nomeContratadoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property numeroCNES() As String
        Get
            Return Me.numeroCNESField
        End Get
        Set
            Me.numeroCNESField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologiaDadosPagamento
    Inherits ct_dadosPagamento
    
    ''' <summary>
    ''' Inherits dataPagamento and loteOdonto, so this element's children are the payment date, its
    ''' lots, then totalGeral.
    ''' </summary>
    Private totalGeralField As ct_totalDemoOdonto
    
    '''<remarks/>
    Public Property totalGeral() As ct_totalDemoOdonto
        Get
            Return Me.totalGeralField
        End Get
        Set
            Me.totalGeralField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologiaDebitosCreditosTributaveis
    
    ''' <summary>
    ''' descontos and creditos are both flattened lists of sibling elements, with descontos written
    ''' first; either may be Nothing to write none.
    ''' </summary>
    Private descontosField() As ct_descontoOdonto
    
    Private creditosField() As ct_creditoOdonto
    
    Private valorTotalTributavelField As Decimal
    
    ''' <summary>
    ''' valorTotalTributavel is written only while this flag is True, and reading sets the flag True
    ''' when the element is present. The total is not summed from the lists.
    ''' </summary>
    Private valorTotalTributavelFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("descontos")>  _
    Public Property descontos() As ct_descontoOdonto()
        Get
            Return Me.descontosField
        End Get
        Set
            Me.descontosField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("creditos")>  _
    Public Property creditos() As ct_creditoOdonto()
        Get
            Return Me.creditosField
        End Get
        Set
            Me.creditosField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalTributavel() As Decimal
        Get
            Return Me.valorTotalTributavelField
        End Get
        Set
            Me.valorTotalTributavelField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalTributavelSpecified() As Boolean
        Get
            Return Me.valorTotalTributavelFieldSpecified
        End Get
        Set
            Me.valorTotalTributavelFieldSpecified = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologiaDemaisImpostos
    
    ''' <summary>
    ''' Tax group holding only descontos, followed by an optional valorTotalImpostos.
    ''' </summary>
    Private descontosField() As ct_descontoOdonto
    
    Private valorTotalImpostosField As Decimal
    
    ''' <summary>
    ''' Starts False, so valorTotalImpostosSpecified must be set too, or the total is dropped on
    ''' write.
    ''' </summary>
    Private valorTotalImpostosFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("descontos")>  _
    Public Property descontos() As ct_descontoOdonto()
        Get
            Return Me.descontosField
        End Get
        Set
            Me.descontosField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalImpostos() As Decimal
        Get
            Return Me.valorTotalImpostosField
        End Get
        Set
            Me.valorTotalImpostosField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalImpostosSpecified() As Boolean
        Get
            Return Me.valorTotalImpostosFieldSpecified
        End Get
        Set
            Me.valorTotalImpostosFieldSpecified = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class ct_demonstrativoOdontologiaDebitosCreditosNaoTributaveis
    
    ''' <summary>
    ''' Same layout as the taxable group, with its own element name for the total; entries are
    ''' flattened siblings.
    ''' </summary>
    Private descontosField() As ct_descontoOdonto
    
    Private creditosField() As ct_creditoOdonto
    
    Private valorTotalNaoTributavelField As Decimal
    
    ''' <summary>
    ''' Same Specified rule: valorTotalNaoTributavel is written only while this flag is True.
    ''' </summary>
    Private valorTotalNaoTributavelFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("descontos")>  _
    Public Property descontos() As ct_descontoOdonto()
        Get
            Return Me.descontosField
        End Get
        Set
            Me.descontosField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("creditos")>  _
    Public Property creditos() As ct_creditoOdonto()
        Get
            Return Me.creditosField
        End Get
        Set
            Me.creditosField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalNaoTributavel() As Decimal
        Get
            Return Me.valorTotalNaoTributavelField
        End Get
        Set
            Me.valorTotalNaoTributavelField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalNaoTributavelSpecified() As Boolean
        Get
            Return Me.valorTotalNaoTributavelFieldSpecified
        End Get
        Set
            Me.valorTotalNaoTributavelFieldSpecified = value
        End Set
    End Property
End Class
