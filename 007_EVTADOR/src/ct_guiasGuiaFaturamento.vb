' Collects billing forms of mixed kinds in one array, taking each element name from the item's
' runtime type.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_guiasGuiaFaturamento

    ''' <summary>
    ''' Items may mix types in any order, and the serializer keeps that order. For example,
    ''' {ct_guiaConsulta, ct_guiaSP_SADT} becomes a guiaConsulta element followed by a guiaSP_SADT
    ''' element. An object of an unlisted type fails serialization, and a Nothing array writes no
    ''' children.
    ''' </summary>
    Private itemsField() As Object

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("guiaConsulta", GetType(ct_guiaConsulta)),
     System.Xml.Serialization.XmlElementAttribute("guiaHonorarioIndividual", GetType(ct_guiaHonorarioIndividual)),
     System.Xml.Serialization.XmlElementAttribute("guiaOdontologia", GetType(ct_guiaOdontologia)),
     System.Xml.Serialization.XmlElementAttribute("guiaResumoInternacao", GetType(ct_guiaResumoInternacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaSP_SADT", GetType(ct_guiaSP_SADT))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
End Class
