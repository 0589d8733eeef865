' Describes one procedure performed: the team, the procedure code, the date, optional start and
' end times, quantity, access route, technique, a reduction or increase factor, and unit and total
' values. Each optional value type pairs with a Specified flag that decides whether its element is
' written. The two times are not serialized from their Date properties; instead, horaInicioString
' and horaFimString expose them as text and return Nothing when the flag is off, which drops the
' element. valor and valorTotal are nullable, so they can also be written as nil.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_procedimentoRealizadoEquipeProcedimentos
    
    ''' <summary>
    ''' Written as an equipe wrapper with one membroEquipe child per entry. Nothing entries are
    ''' skipped, and a Nothing array leaves the wrapper out.
    ''' </summary>
    Private equipeField() As ct_identificacaoEquipeMembroEquipe
    
    Private procedimentoField As ct_tabela
    
    ''' <summary>
    ''' Always written, date part only; if left unset, it serializes the default Date value.
    ''' </summary>
    Private dataField As Date
    
    ''' <summary>
    ''' Holds the start time that horaInicioString formats. It is not written by itself, because its
    ''' property is XmlIgnore.
    ''' </summary>
    Private horaInicioField As Date
    
    Private horaInicioFieldSpecified As Boolean
    
    Private horaFimField As Date
    
    Private horaFimFieldSpecified As Boolean
    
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
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("membroEquipe", IsNullable:=false)>  _
    Public Property equipe() As ct_identificacaoEquipeMembroEquipe()
        Get
            Return Me.equipeField
        End Get
        Set
            Me.equipeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property procedimento() As ct_tabela
        Get
            Return Me.procedimentoField
        End Get
        Set
            Me.procedimentoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property data() As Date
        Get
            Return Me.dataField
        End Get
        Set
            Me.dataField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicio() As Date
        Get
            Return Me.horaInicioField
        End Get
        Set
            Me.horaInicioField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("horaInicio")>  _
    Public Property horaInicioString() As String
        Get
            ' Returns Nothing when the flag is False, so the serializer leaves horaInicio out. For
            ' example, horaInicioSpecified = False produces no horaInicio element even when
            ' horaInicio holds a time.
            If Not Me.horaInicioFieldSpecified Then Return Nothing
            ' Only this call shapes the horaInicio text, so changing the time format means
            ' changing FormatadorXML.FormatoHora, not this class.
            Return FormatadorXML.FormatoHora(Me.horaInicio)
        End Get
        Set
            'deixa vazio senao nao serializa
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaInicioSpecified() As Boolean
        Get
            ' Must be set True before serializing for horaInicioString to produce text.
            ' Deserializing never sets it, because the horaInicioString setter ignores what it
            ' receives.
            Return Me.horaInicioFieldSpecified
        End Get
        Set
            Me.horaInicioFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFim() As Date
        Get
            Return Me.horaFimField
        End Get
        Set
            Me.horaFimField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("horaFim")>  _
    Public Property horaFimString() As String
        Get
            ' Same pattern as horaInicioString: returns Nothing when horaFimSpecified is False, so
            ' no horaFim element is written, and reading XML leaves horaFim at its default.
            If Not Me.horaFimFieldSpecified Then Return Nothing
            Return FormatadorXML.FormatoHora(Me.horaFim)
        End Get
        Set
            'deixa vazio
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property horaFimSpecified() As Boolean
        Get
            Return Me.horaFimFieldSpecified
        End Get
        Set
            Me.horaFimFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property quantidadeRealizada() As Decimal
        Get
            ' Always written; with no Specified flag, an unset quantity appears as 0.
            Return Me.quantidadeRealizadaField
        End Get
        Set
            Me.quantidadeRealizadaField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property viaAcesso() As st_viaDeAcesso
        Get
            Return Me.viaAcessoField
        End Get
        Set
            Me.viaAcessoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property viaAcessoSpecified() As Boolean
        Get
            ' Controls viaAcesso in the output: when False, the enum is omitted whatever its
            ' value. tecnicaUtilizadaSpecified works the same way for tecnicaUtilizada.
            Return Me.viaAcessoFieldSpecified
        End Get
        Set
            Me.viaAcessoFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property tecnicaUtilizada() As st_tecnicaUtilizada
        Get
            Return Me.tecnicaUtilizadaField
        End Get
        Set
            Me.tecnicaUtilizadaField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property tecnicaUtilizadaSpecified() As Boolean
        Get
            Return Me.tecnicaUtilizadaFieldSpecified
        End Get
        Set
            Me.tecnicaUtilizadaFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property reducaoAcrescimo() As Decimal
        Get
            ' A Decimal factor whose element appears only when reducaoAcrescimoSpecified is True.
            ' No code here applies it to valor or valorTotal.
            Return Me.reducaoAcrescimoField
        End Get
        Set
            Me.reducaoAcrescimoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property reducaoAcrescimoSpecified() As Boolean
        Get
            Return Me.reducaoAcrescimoFieldSpecified
        End Get
        Set
            Me.reducaoAcrescimoFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property valor() As System.Nullable(Of Decimal)
        Get
            ' Nullable with IsNullable True, which gives three outcomes. valorSpecified False
            ' omits the element; True with Nothing writes an empty element marked xsi:nil; True
            ' with a number writes that number.
            Return Me.valorField
        End Get
        Set
            Me.valorField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property valorSpecified() As Boolean
        Get
            Return Me.valorFieldSpecified
        End Get
        Set
            Me.valorFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property valorTotal() As System.Nullable(Of Decimal)
        Get
            ' Follows the same three-way rule as valor, through valorTotalSpecified. No code here
            ' derives it from valor and quantidadeRealizada.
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
