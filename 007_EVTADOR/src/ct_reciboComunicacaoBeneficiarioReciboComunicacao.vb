' Holds the receipt of a beneficiary communication: its status, the beneficiary, the event date
' and type, and one enum that depends on the event. The enums have no Specified flags, so they are
' always written, and dataEvento is date-only.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_reciboComunicacaoBeneficiarioReciboComunicacao

    Private statusComunicacaoBeneficiarioField As st_statusComunicacaoBeneficiario

    Private beneficiarioField As ct_beneficiario

    ''' <summary>
    ''' DataType date drops the time of day in the XML. For example, an event at 09:15 is written as
    ''' its calendar day only.
    ''' </summary>
    Private dataEventoField As Date

    Private tipoEventoField As st_tipoEvento

    ''' <summary>
    ''' Holds a boxed st_motivoSaida or st_tipoInternacao, and the boxed enum type picks the element
    ''' name, motivoSaida or tipoInternacao. Nothing omits both, and any other type makes
    ''' serialization fail.
    ''' </summary>
    Private itemField As Object

    '''<remarks/>
    Public Property statusComunicacaoBeneficiario() As st_statusComunicacaoBeneficiario
        Get
            Return Me.statusComunicacaoBeneficiarioField
        End Get
        Set
            Me.statusComunicacaoBeneficiarioField = value
        End Set
    End Property

    '''<remarks/>
    Public Property beneficiario() As ct_beneficiario
        Get
            Return Me.beneficiarioField
        End Get
        Set
            Me.beneficiarioField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>
    Public Property dataEvento() As Date
        Get
            Return Me.dataEventoField
        End Get
        Set
            Me.dataEventoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property tipoEvento() As st_tipoEvento
        Get
            Return Me.tipoEventoField
        End Get
        Set
            Me.tipoEventoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("motivoSaida", GetType(st_motivoSaida)),  _
     System.Xml.Serialization.XmlElementAttribute("tipoInternacao", GetType(st_tipoInternacao))>
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set
            Me.itemField = value
        End Set
    End Property
End Class
