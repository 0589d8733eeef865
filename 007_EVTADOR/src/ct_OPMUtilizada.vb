' Holds the list of materials used and their overall value for XML serialization in the namespace
' set on XmlType. OPM is written as a wrapper element with one identificacaoOPM child per array
' entry, and valorTotalOPM is written only when valorTotalOPMSpecified is True.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_OPMUtilizada
    
    Private oPMField() As ct_OPMUtilizadaIdentificacaoOPM
    
    Private valorTotalOPMField As Decimal
    
    ''' <summary>
    ''' Set this True alongside valorTotalOPM, or the serializer leaves the element out. For
    ''' example, valorTotalOPM = 250.00 with this flag False writes nothing for the total.
    ''' </summary>
    Private valorTotalOPMFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("identificacaoOPM", IsNullable:=false)>  _
    Public Property OPM() As ct_OPMUtilizadaIdentificacaoOPM()
        Get
            Return Me.oPMField
        End Get
        Set
            Me.oPMField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property valorTotalOPM() As Decimal
        Get
            Return Me.valorTotalOPMField
        End Get
        Set
            Me.valorTotalOPMField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorTotalOPMSpecified() As Boolean
        Get
            Return Me.valorTotalOPMFieldSpecified
        End Get
        Set
            Me.valorTotalOPMFieldSpecified = value
        End Set
    End Property
End Class
