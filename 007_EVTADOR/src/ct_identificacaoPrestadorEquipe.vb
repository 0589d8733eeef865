' Identifies a professional by one of three alternatives, with ItemElementName choosing which XML
' element Item is written as.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_identificacaoPrestadorEquipe

    Private itemField As Object

    ''' <summary>
    ''' Needed because codigoPrestadorNaOperadora and cpf are both String, so the runtime type of
    ''' Item cannot tell them apart. For example, Item set to a String with this set to the cpf
    ''' member writes a cpf element. A value that disagrees with Item's type makes serialization
    ''' fail.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType7

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("codigoPrestadorNaOperadora", GetType(String)),
     System.Xml.Serialization.XmlElementAttribute("conselhoProfissional", GetType(ct_conselhoProfissional)),
     System.Xml.Serialization.XmlElementAttribute("cpf", GetType(String)),
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")>
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ItemElementName() As ItemChoiceType7
        Get
            Return Me.itemElementNameField
        End Get
        Set
            Me.itemElementNameField = value
        End Set
    End Property
End Class
