' Identifies the procedure of a consultation as a table code plus a procedure code, nested
' anonymously inside ct_atendimentoConsulta.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_atendimentoConsultaProcedimento

    ''' <summary>
    ''' This enum has no Specified flag, so codigoTabela is always written, holding the enum's zero
    ''' value if never assigned.
    ''' </summary>
    Private codigoTabelaField As st_tabela

    Private codigoProcedimentoField As String

    '''<remarks/>
    Public Property codigoTabela() As st_tabela
        Get
            Return Me.codigoTabelaField
        End Get
        Set
            Me.codigoTabelaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property codigoProcedimento() As String
        Get
            Return Me.codigoProcedimentoField
        End Get
        Set
            Me.codigoProcedimentoField = value
        End Set
    End Property
End Class
