' Collects resubmitted forms of mixed kinds, mapping each item's runtime type to one of five
' element names.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiasGuiaRevisaoGlosa
    
    ''' <summary>
    ''' Element names follow the type, except that ct_guiaTratamentoOdontologicoReapresentacao is
    ''' written as guiaOdontologiaReapresentacao. Each entry becomes a direct child element without
    ''' a wrapper, in array order. An unlisted type makes serialization fail, and a Nothing array
    ''' writes no children.
    ''' </summary>
    Private itemsField() As Object
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("guiaConsultaReapresentacao", GetType(ct_guiaConsultaReapresentacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaHonorarioIndividualReapresentacao", GetType(ct_guiaHonorarioIndividualReapresentacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaOdontologiaReapresentacao", GetType(ct_guiaTratamentoOdontologicoReapresentacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaResumoInternacaoReapresentacao", GetType(ct_guiaResumoInternacaoReapresentacao)),  _
     System.Xml.Serialization.XmlElementAttribute("guiaSP_SADTReapresentacao", GetType(ct_guiaSP_SADTReapresentacao))>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
End Class
