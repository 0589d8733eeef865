' Holds a list of performed procedures and the data of each one, shaped for XmlSerializer in the
' TISS schema namespace. ct_procedimentosRealizados carries only an array of
' ct_procedimentosRealizadosProcedimentoRealizado, and each item keeps dates, times, quantity,
' codes and money values. Optional value-type members are paired with a Boolean ...Specified
' property that XmlSerializer checks before writing the element, so assigning a value alone does
' not put it in the XML. Start and end times take a separate route: their Date properties are
' ignored, and string properties format them through FormatadorXML.FormatoHora.
#Region "Partial Classes"

<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_procedimentosRealizados
    Private procedimentoRealizadoField() As ct_procedimentosRealizadosProcedimentoRealizado

    ''' <summary>
    ''' Items are written as repeated procedimentoRealizado elements directly inside the parent,
    ''' with no wrapper; a Nothing or empty array writes none.
    ''' ct_guiaHonorarioIndividualProcedimentosExamesRealizados inherits this member, so its items
    ''' come before its own total.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("procedimentoRealizado")> _
    Public Property procedimentoRealizado() As ct_procedimentosRealizadosProcedimentoRealizado()
        Get
            Return Me.procedimentoRealizadoField
        End Get
        Set(ByVal value As ct_procedimentosRealizadosProcedimentoRealizado())
            Me.procedimentoRealizadoField = value
        End Set
    End Property
End Class

<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_procedimentosRealizadosProcedimentoRealizado
    Private dataField As Date

    Private horaInicioField As Date

    Private horaInicioFieldSpecified As Boolean

    Private horaFimField As Date

    Private horaFimFieldSpecified As Boolean

    Private procedimentoField As ct_tabela

    Private quantidadeRealizadaField As Decimal

    Private viaAcessoField As st_viaDeAcesso

    Private viaAcessoFieldSpecified As Boolean

    Private tecnicaUtilizadaField As st_tecnicaUtilizada

    Private tecnicaUtilizadaFieldSpecified As Boolean

    Private reducaoAcrescimoField As Decimal

    Private reducaoAcrescimoFieldSpecified As Boolean

    Private valorField As System.Nullable(Of Decimal)

    Private valorFieldSpecified As Boolean

    Private valorTotalField As System.Nullable(Of Decimal)

    Private valorTotalFieldSpecified As Boolean

    ''' <summary>
    ''' DataType date writes only the calendar day in xs:date form, so any time of day stored here
    ''' is dropped. The element has no Specified flag and is always written; if never assigned, it
    ''' holds Date's default of 1 January of year 0001.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property data() As Date
        Get
            Return Me.dataField
        End Get
        Set(ByVal value As Date)
            Me.dataField = value
        End Set
    End Property

    ''' <summary>
    ''' Excluded from the XML, so the start time reaches the document only through horaInicioString,
    ''' which controls its text format.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property horaInicio() As Date
        Get
            Return Me.horaInicioField
        End Get
        Set(ByVal value As Date)
            Me.horaInicioField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized under the element name horaInicio in place of the Date property. The setter makes
    ''' the property read/write, which XmlSerializer needs in order to include it. The setter stores
    ''' nothing, so reading XML does not fill horaInicio.
    ''' </summary>
    <System.Xml.Serialization.XmlElement(ElementName:="horaInicio")> _
    Public Property horaInicioString() As String
        Get
            ' Returning Nothing makes XmlSerializer omit the element. For example, with
            ' horaInicioSpecified False no horaInicio element appears, even if horaInicio holds a
            ' time.
            If Not Me.horaInicioFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(horaInicio)
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Read only by the getter of horaInicioString, because the serializer ignores the Date
    ''' property this flag pairs with. It must be True whenever horaInicio should appear in the
    ''' output, otherwise the time is not written.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property horaInicioSpecified() As Boolean
        Get
            Return Me.horaInicioFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.horaInicioFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public Property horaFim() As Date
        Get
            Return Me.horaFimField
        End Get
        Set(ByVal value As Date)
            Me.horaFimField = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same scheme as horaInicioString: gated by horaFimSpecified, formatted by
    ''' FormatadorXML.FormatoHora, and the setter keeps nothing read from XML.
    ''' </summary>
    <System.Xml.Serialization.XmlElement(ElementName:="horaFim")> _
    Public Property horaFimString() As String
        Get
            If Not Me.horaFimFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(horaFim)
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property horaFimSpecified() As Boolean
        Get
            Return Me.horaFimFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.horaFimFieldSpecified = value
        End Set
    End Property

    Public Property procedimento() As ct_tabela
        Get
            Return Me.procedimentoField
        End Get
        Set(ByVal value As ct_tabela)
            Me.procedimentoField = value
        End Set
    End Property

    ''' <summary>
    ''' Always written, unlike the flagged members below. It has no Specified flag, so an unset
    ''' quantity goes out as 0.
    ''' </summary>
    Public Property quantidadeRealizada() As Decimal
        Get
            Return Me.quantidadeRealizadaField
        End Get
        Set(ByVal value As Decimal)
            Me.quantidadeRealizadaField = value
        End Set
    End Property

    Public Property viaAcesso() As st_viaDeAcesso
        Get
            Return Me.viaAcessoField
        End Get
        Set(ByVal value As st_viaDeAcesso)
            Me.viaAcessoField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes viaAcesso only when this is True, and on reading it sets this to True
    ''' when the element is present. tecnicaUtilizada and reducaoAcrescimo use the same pairing with
    ''' their own flags.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property viaAcessoSpecified() As Boolean
        Get
            Return Me.viaAcessoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.viaAcessoFieldSpecified = value
        End Set
    End Property

    Public Property tecnicaUtilizada() As st_tecnicaUtilizada
        Get
            Return Me.tecnicaUtilizadaField
        End Get
        Set(ByVal value As st_tecnicaUtilizada)
            Me.tecnicaUtilizadaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property tecnicaUtilizadaSpecified() As Boolean
        Get
            Return Me.tecnicaUtilizadaFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.tecnicaUtilizadaFieldSpecified = value
        End Set
    End Property

    Public Property reducaoAcrescimo() As Decimal
        Get
            Return Me.reducaoAcrescimoField
        End Get
        Set(ByVal value As Decimal)
            Me.reducaoAcrescimoField = value
        End Set
    End Property

    ''' <summary>
    ''' For example, reducaoAcrescimo set to 1.10 with this flag False leaves the element out
    ''' entirely, so the flag has to be set along with the value.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property reducaoAcrescimoSpecified() As Boolean
        Get
            Return Me.reducaoAcrescimoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.reducaoAcrescimoFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable and marked IsNullable, so two switches apply. valorSpecified False omits the
    ''' element. valorSpecified True with valor Nothing writes a valor element carrying
    ''' xsi:nil="true", and with a number the number is written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property valor() As System.Nullable(Of Decimal)
        Get
            Return Me.valorField
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            Me.valorField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorSpecified() As Boolean
        Get
            Return Me.valorFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same two-switch scheme as valor. The class stores valorTotal as given and does not
    ''' derive it from valor or quantidadeRealizada.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property valorTotal() As System.Nullable(Of Decimal)
        Get
            Return Me.valorTotalField
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            Me.valorTotalField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property valorTotalSpecified() As Boolean
        Get
            Return Me.valorTotalFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.valorTotalFieldSpecified = value
        End Set
    End Property
End Class

#End Region
