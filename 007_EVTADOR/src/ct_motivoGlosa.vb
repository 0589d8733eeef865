''' <summary>
''' The schema's elements of this type are not declared here: nothing in the project sets or
''' reads them.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_motivoGlosa

End Class
