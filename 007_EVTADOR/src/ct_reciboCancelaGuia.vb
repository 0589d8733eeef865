' Records the paying operator and the list of forms a cancellation covers; an operator block left
' as Nothing is omitted.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_reciboCancelaGuia
    
    Private operadoraField As ct_identificacaoFontePagadora
    
    ''' <summary>
    ''' Written as a guiasCanceladas wrapper with one dadosGuia child per entry, skipping Nothing
    ''' entries. An empty array still writes the wrapper, while a Nothing array leaves it out.
    ''' </summary>
    Private guiasCanceladasField() As ct_reciboCancelaGuiaDadosGuia
    
    '''<remarks/>
    Public Property operadora() As ct_identificacaoFontePagadora
        Get
            Return Me.operadoraField
        End Get
        Set
            Me.operadoraField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("dadosGuia", IsNullable:=false)>  _
    Public Property guiasCanceladas() As ct_reciboCancelaGuiaDadosGuia()
        Get
            Return Me.guiasCanceladasField
        End Get
        Set
            Me.guiasCanceladasField = value
        End Set
    End Property
End Class
