<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_tabela
    
    Private codigoField As String
    
    ''' <summary>
    ''' Required by the schema and without a Specified flag, so it is always written; unset, it
    ''' goes out as the first member, 05.
    ''' </summary>
    Private tipoTabelaField As st_tabela
    
    Private descricaoField As String
    
    '''<remarks/>
    Public Property codigo() As String
        Get
            Return Me.codigoField
        End Get
        Set
            Me.codigoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property tipoTabela() As st_tabela
        Get
            Return Me.tipoTabelaField
        End Get
        Set
            Me.tipoTabelaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property descricao() As String
        Get
            Return Me.descricaoField
        End Get
        Set
            Me.descricaoField = value
        End Set
    End Property
End Class
