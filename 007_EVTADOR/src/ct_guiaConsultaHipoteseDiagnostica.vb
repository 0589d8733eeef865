' Extends ct_diagnosticoAtendimento with an optional list of secondary diagnoses. The serializer
' writes the inherited members before diagnosticoSecundario.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_guiaConsultaHipoteseDiagnostica
    Inherits ct_diagnosticoAtendimento

    ''' <summary>
    ''' Written as a diagnosticoSecundario wrapper holding one CID element per entry. A Nothing
    ''' array leaves the wrapper out.
    ''' </summary>
    Private diagnosticoSecundarioField() As ct_diagnostico

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("CID", IsNullable:=False)>
    Public Property diagnosticoSecundario() As ct_diagnostico()
        Get
            Return Me.diagnosticoSecundarioField
        End Get
        Set
            Me.diagnosticoSecundarioField = value
        End Set
    End Property
End Class
