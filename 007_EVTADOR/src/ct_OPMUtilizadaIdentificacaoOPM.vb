' Describes one entry of ct_OPMUtilizada.OPM: a ct_tabela reference, a quantity, a bar code, and
' optional unit and total values. It is an anonymous schema type, so it appears only as an
' identificacaoOPM child of its parent's array. The two Decimal values that have Specified
' partners are optional in the output, while quantidade is always written.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_OPMUtilizadaIdentificacaoOPM
    
    Private oPMField As ct_tabela
    
    ''' <summary>
    ''' There is no Specified partner, so this element is always written. An entry whose quantity is
    ''' never assigned serializes quantidade as 0.
    ''' </summary>
    Private quantidadeField As Decimal
    
    ''' <summary>
    ''' A Nothing value leaves the codigoBarra element out.
    ''' </summary>
    Private codigoBarraField As String
    
    Private valorUnitarioField As Decimal
    
    ''' <summary>
    ''' This flag only affects serialization: True writes valorUnitario and False drops it whatever
    ''' its value. After reading XML, it reports whether the element was present.
    ''' </summary>
    Private valorUnitarioFieldSpecified As Boolean
    
    Private valorTotalField As Decimal
    
    ''' <summary>
    ''' Works the same way for valorTotal. No code here checks that valorTotal equals quantidade
    ''' times valorUnitario, so callers must set both consistently.
    ''' </summary>
    Private valorTotalFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property OPM() As ct_tabela
        Get
            Return Me.oPMField
        End Get
        Set
            Me.oPMField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property quantidade() As Decimal
        Get
            Return Me.quantidadeField
        End Get
        Set
            Me.quantidadeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property codigoBarra() As String
        Get
            Return Me.codigoBarraField
        End Get
        Set
            Me.codigoBarraField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorUnitario() As Decimal
        Get
            Return Me.valorUnitarioField
        End Get
        Set
            Me.valorUnitarioField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorUnitarioSpecified() As Boolean
        Get
            Return Me.valorUnitarioFieldSpecified
        End Get
        Set
            Me.valorUnitarioFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotal() As Decimal
        Get
            Return Me.valorTotalField
        End Get
        Set
            Me.valorTotalField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set
            Me.valorTotalFieldSpecified = value
        End Set
    End Property
End Class
