' Observação: Para gerar o código de classe gerenciado, execute o comando 'xsd' com a opção '/c'.
' Observação: Para gerar o código Visual Basic, execute o comando 'xsd' com a opção '/vb'.

#Region "Partial Classes"

''' <summary>
''' Procedure line of a resubmitted consultation, nested anonymously in its parent element.
''' codigoTabela is an enum without a Specified flag and is always written. codigoProcedimento
''' and justificativa are omitted when Nothing.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_atendimentoConsultaReaprProcedimento
    Private codigoTabelaField As st_tabela

    Private codigoProcedimentoField As String

    Private justificativaField As String

    Public Property codigoTabela() As st_tabela
        Get
            Return Me.codigoTabelaField
        End Get
        Set(ByVal value As st_tabela)
            Me.codigoTabelaField = value
        End Set
    End Property

    Public Property codigoProcedimento() As String
        Get
            Return Me.codigoProcedimentoField
        End Get
        Set(ByVal value As String)
            Me.codigoProcedimentoField = value
        End Set
    End Property

    Public Property justificativa() As String
        Get
            Return Me.justificativaField
        End Get
        Set(ByVal value As String)
            Me.justificativaField = value
        End Set
    End Property
End Class

#End Region
