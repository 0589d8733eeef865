' Extends the contracted-provider data of ct_contratado with one complementary block about the
' executing professional, and is used as ct_guiaSP_SADT.prestadorExecutante. Inherited elements
' are written before profissionalExecutanteCompl, and a Nothing block is left out.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaSP_SADTPrestadorExecutante
    Inherits ct_contratado
    
    Private profissionalExecutanteComplField As ct_guiaSP_SADTPrestadorExecutanteProfissionalExecutanteCompl
    
    '''<remarks/>
    Public Property profissionalExecutanteCompl() As ct_guiaSP_SADTPrestadorExecutanteProfissionalExecutanteCompl
        Get
            Return Me.profissionalExecutanteComplField
        End Get
        Set
            Me.profissionalExecutanteComplField = value
        End Set
    End Property
End Class
