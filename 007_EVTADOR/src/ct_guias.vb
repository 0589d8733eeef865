' Holds one choice between a billing batch and a review batch. The runtime type of Item decides
' the element name, guiaFaturamento or guiaRevisaoGlosa. Any other type makes serialization fail,
' and Nothing writes neither element.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guias
    
    Private itemField As Object
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("guiaFaturamento", GetType(ct_guiasGuiaFaturamento)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaRevisaoGlosa", GetType(ct_guiasGuiaRevisaoGlosa))>  _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class
