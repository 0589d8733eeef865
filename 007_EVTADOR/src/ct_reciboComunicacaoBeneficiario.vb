' Returns either an error message or a communication receipt through a single Item. A String is
' written as mensagemErro and a ct_reciboComunicacaoBeneficiarioReciboComunicacao as
' reciboComunicacao, so readers test the runtime type to know which one arrived.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_reciboComunicacaoBeneficiario

    Private itemField As Object

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("mensagemErro", GetType(String)),
     System.Xml.Serialization.XmlElementAttribute("reciboComunicacao", GetType(ct_reciboComunicacaoBeneficiarioReciboComunicacao))>
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class
