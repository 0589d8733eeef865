<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_guiaConsultaDadosAtendimento
    Inherits ct_atendimentoConsulta

End Class
