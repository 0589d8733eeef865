
''' <summary>
''' Defines XML serialization types for TISS messages, each bound to one schema element in the
''' namespace its XmlType attribute names. Values sit in private fields behind plain properties that
''' XmlSerializer reads and writes. Where an element may hold one of several kinds of content, an
''' Object property carries XmlElement attributes that map each element name to a CLR type. Optional
''' value-type elements are paired with a Specified flag that decides whether they are written at
''' all. The enums at the end list alternative element names for choice points.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSOperadoraParaPrestadorAutorizacaoServicoDiariaProrrogacaoAutorizada
    Inherits ct_diariaProrrogacao
    
    ''' <summary>
    ''' Value-type field: a default value cannot be told apart from a missing element, so the paired
    ''' Specified field records presence.
    ''' </summary>
    Private tipoAcomodacaoAutorizadaField As st_tipoAcomodacao
    
    Private tipoAcomodacaoAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' Decimal, so it relies on a Specified flag as well; while that flag is False the quantity is
    ''' not written, even when it is nonzero.
    ''' </summary>
    Private quantidadeAutorizadaField As Decimal
    
    Private quantidadeAutorizadaFieldSpecified As Boolean
    
    ''' <summary>
    ''' Reference type: Nothing already means the element is left out, so it needs no Specified
    ''' partner.
    ''' </summary>
    Private motivoGlosaField As ct_motivoGlosa
    
    Public Property tipoAcomodacaoAutorizada() As st_tipoAcomodacao
        Get
            Return Me.tipoAcomodacaoAutorizadaField
        End Get
        Set
            Me.tipoAcomodacaoAutorizadaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer recognises the xxxSpecified
    ''' name pattern: it writes tipoAcomodacaoAutorizada only while this is True, and sets it True
    ''' on reading when the element is present.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tipoAcomodacaoAutorizadaSpecified() As Boolean
        Get
            Return Me.tipoAcomodacaoAutorizadaFieldSpecified
        End Get
        Set
            Me.tipoAcomodacaoAutorizadaFieldSpecified = value
        End Set
    End Property
    
    ''' <summary>
    ''' Setting this alone does not emit it; quantidadeAutorizadaSpecified must also be set True.
    ''' </summary>
    Public Property quantidadeAutorizada() As Decimal
        Get
            Return Me.quantidadeAutorizadaField
        End Get
        Set
            Me.quantidadeAutorizadaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property quantidadeAutorizadaSpecified() As Boolean
        Get
            Return Me.quantidadeAutorizadaFieldSpecified
        End Get
        Set
            Me.quantidadeAutorizadaFieldSpecified = value
        End Set
    End Property
    
    Public Property motivoGlosa() As ct_motivoGlosa
        Get
            Return Me.motivoGlosaField
        End Get
        Set
            Me.motivoGlosaField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Adds no members. It gives the schema's anonymous element type a CLR type of its own and takes
''' all of its content from ct_autorizacaoProcedimentoOdonto.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSOperadoraParaPrestadorAutorizacaoServicoOdonto
    Inherits ct_autorizacaoProcedimentoOdonto
    
End Class

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSOperadoraParaPrestadorDemonstrativosRetorno
    
    ''' <summary>
    ''' Backing array of mixed objects; each entry is one of the four types named on Items.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Repeated choice. On reading, each child element becomes the type registered for its name, so
    ''' one array can mix analysis, odontology and payment statements with error messages. On
    ''' writing, the runtime type of each entry picks its element name. mensagemErro entries are
    ''' plain String, so check each item with TypeOf before casting.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("demonstrativoAnaliseConta", GetType(ct_demonstrativoAnaliseConta)),  _
     System.Xml.Serialization.XmlElementAttribute("demonstrativoOdontologia", GetType(ct_demonstrativoOdontologia)),  _
     System.Xml.Serialization.XmlElementAttribute("demonstrativoPagamento", GetType(ct_demonstrativoPagamento)),  _
     System.Xml.Serialization.XmlElementAttribute("mensagemErro", GetType(String))>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
End Class

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSPrestadorParaOperadora
    
    ''' <summary>
    ''' Holds exactly one message body; its runtime type decides which element is written.
    ''' </summary>
    Private itemField As Object
    
    ''' <summary>
    ''' Single choice among nine request kinds. Each element name maps to a distinct type, so the
    ''' object's type alone identifies the element, and an object of an unlisted type cannot be
    ''' serialized. Names and types do not always match: solicitacaoDemonstrativoRetorno carries
    ''' ct_solicitacaoDemonstrativoPagamento.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("cancelaGuia", GetType(ct_cancelaGuia)),  _
     System.Xml.Serialization.XmlElementAttribute("comunicacaoBeneficiario", GetType(mensagemTISSPrestadorParaOperadoraComunicacaoBeneficiario)),  _
     System.Xml.Serialization.XmlElementAttribute("loteAnexo", GetType(ct_loteAnexo)),  _
     System.Xml.Serialization.XmlElementAttribute("loteGuias", GetType(ct_loteGuias)),  _
     System.Xml.Serialization.XmlElementAttribute("solicitaStatusAutorizacao", GetType(ct_solicitaStatusAutorizacao)),  _
     System.Xml.Serialization.XmlElementAttribute("solicitacaoDemonstrativoRetorno", GetType(ct_solicitacaoDemonstrativoPagamento)),  _
     System.Xml.Serialization.XmlElementAttribute("solicitacaoProcedimento", GetType(mensagemTISSPrestadorParaOperadoraSolicitacaoProcedimento)),  _
     System.Xml.Serialization.XmlElementAttribute("solicitacaoStatusProtocolo", GetType(ct_solicitacaoStatusProtocolo)),  _
     System.Xml.Serialization.XmlElementAttribute("verificaElegibilidade", GetType(ct_solicitaElegibilidade))>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Empty subclass that gives the comunicacaoBeneficiario choice of
''' mensagemTISSPrestadorParaOperadora its own type, with content from ct_comunicacaoBeneficiario.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSPrestadorParaOperadoraComunicacaoBeneficiario
    Inherits ct_comunicacaoBeneficiario
    
End Class

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSPrestadorParaOperadoraSolicitacaoProcedimento
    
    ''' <summary>
    ''' Reached through the solicitacaoProcedimento element of
    ''' mensagemTISSPrestadorParaOperadora.Item, so a procedure request is a choice nested inside
    ''' another choice.
    ''' </summary>
    Private itemField As Object
    
    ''' <summary>
    ''' Four guide-request kinds. The element guiaSolicitacaoSADT carries ct_guiaSolicitacaoSP_SADT,
    ''' so when reading Item, match on the type and not on the element name.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("guiaSolicInternacao", GetType(ct_guiaSolicInternacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaSolicitacaoOdontologia", GetType(ct_guiaSolicitacaoOdonto)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaSolicitacaoProrrogacao", GetType(ct_guiaSolicitacaoProrrogacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaSolicitacaoSADT", GetType(ct_guiaSolicitacaoSP_SADT))>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
    
End Class

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Public Class mensagemTISSEpilogo
    
    ''' <summary>
    ''' Kept as the text read from or written to the message; nothing in this class computes or
    ''' checks it.
    ''' </summary>
    Private hashField As String
    
    Public Property hash() As String
        Get
            Return Me.hashField
        End Get
        Set
            Me.hashField = value
        End Set
    End Property
    
End Class

''' <summary>
''' Each member spells an element name exactly, case included, because XmlSerializer matches choice
''' members to element names by text. IncludeInSchema false keeps the enum itself out of any
''' exported schema.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType
    CNPJ
    CPF
    codigoPrestadorNaOperadora
End Enum

''' <summary>
''' ItemChoiceType1 and ItemChoiceType2 list the same three names in the same order, so their
''' numbers agree (cnpjPagador 0, codigoPrestadorNaOperadora 1, registroANS 2). They are still
''' distinct types, and a value must be converted, not assigned, between them.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType1
    cnpjPagador
    codigoPrestadorNaOperadora
    registroANS
End Enum

''' <summary>
''' ItemChoiceType4, ItemChoiceType9 and this enum share the same two members, yet each stays a
''' separate type; editing one does not change the others.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType10
    cnpjFontePagadora
    registroANS
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType2
    cnpjPagador
    codigoPrestadorNaOperadora
    registroANS
End Enum

''' <summary>
''' Spells cpf in lower case where ItemChoiceType spells CPF; the case follows the element names and
''' must not be normalized.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType3
    CNPJ
    cpf
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType4
    cnpjFontePagadora
    registroANS
End Enum

''' <summary>
''' Members carry implicit values in alphabetical order (CNPJ 0, codigoPrestadorNaOperadora 1,
''' conselhoProfissional 2, cpf 3), so inserting a member shifts the numbers of every member after
''' it.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType5
    CNPJ
    codigoPrestadorNaOperadora
    conselhoProfissional
    cpf
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType6
    codigoPrestadorNaOperadora
    cpf
End Enum

''' <summary>
''' ItemChoiceType6 with conselhoProfissional added, which moves cpf from 1 to 2.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType7
    codigoPrestadorNaOperadora
    conselhoProfissional
    cpf
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType8
    qtdeobitoPrecoce
    qtdeobitoTardio
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType9
    cnpjFontePagadora
    registroANS
End Enum

''' <summary>
''' Plural name: it tags the entries of an array of choices, one member per entry, rather than a
''' single Item.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas", IncludeInSchema:=false)>  _
Public Enum ItemsChoiceType
    dataFinal
    dataInicial
    numeroProtocolo
End Enum
