' Pairs a batch number with the batch's forms. guias is a ct_loteGuiasGuias, so it inherits the
' single guiaFaturamento or guiaRevisaoGlosa choice of ct_guias.
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Partial Public Class ct_loteGuias

    ''' <summary>
    ''' Held as a String but tagged with the XML integer type, so no .NET numeric range limits the
    ''' batch number; callers supply it as digits.
    ''' </summary>
    Private numeroLoteField As String

    Private guiasField As ct_loteGuiasGuias

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property numeroLote() As String
        Get
            Return Me.numeroLoteField
        End Get
        Set
            Me.numeroLoteField = value
        End Set
    End Property

    '''<remarks/>
    Public Property guias() As ct_loteGuiasGuias
        Get
            Return Me.guiasField
        End Get
        Set
            Me.guiasField = value
        End Set
    End Property
End Class
