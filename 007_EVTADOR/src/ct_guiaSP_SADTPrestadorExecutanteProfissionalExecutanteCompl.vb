' Adds a complementary professional code to the ct_profissionalExecutante data, and sits under
' ct_guiaSP_SADTPrestadorExecutante.profissionalExecutanteCompl.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_guiaSP_SADTPrestadorExecutanteProfissionalExecutanteCompl
    Inherits ct_profissionalExecutante

    ''' <summary>
    ''' Written after the inherited ct_profissionalExecutante elements. When Nothing, no
    ''' codigoProfissionalCompl element appears.
    ''' </summary>
    Private codigoProfissionalComplField As ct_identificacaoProfissionalCompl

    '''<remarks/>
    Public Property codigoProfissionalCompl() As ct_identificacaoProfissionalCompl
        Get
            Return Me.codigoProfissionalComplField
        End Get
        Set
            Me.codigoProfissionalComplField = value
        End Set
    End Property
End Class
