' Carries the date, procedure, consultation type and exit type of one consultation for XML
' serialization. dataAtendimento is written as a date without a time part, and procedimento nests
' a ct_atendimentoConsultaProcedimento. The two enum values have no Specified flag, so they are
' always written.
<System.SerializableAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>
Partial Public Class ct_atendimentoConsulta

    ''' <summary>
    ''' DataType date on the property writes only the yyyy-MM-dd part, so any time of day is lost in
    ''' the XML. For example, 14:30 on a given day is written as that day alone.
    ''' </summary>
    Private dataAtendimentoField As Date

    Private procedimentoField As ct_atendimentoConsultaProcedimento

    Private tipoConsultaField As st_tipoConsulta

    Private tipoSaidaField As st_tipoSaidaGuiaConsulta

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>
    Public Property dataAtendimento() As Date
        Get
            Return Me.dataAtendimentoField
        End Get
        Set
            Me.dataAtendimentoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property procedimento() As ct_atendimentoConsultaProcedimento
        Get
            Return Me.procedimentoField
        End Get
        Set
            Me.procedimentoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property tipoConsulta() As st_tipoConsulta
        Get
            Return Me.tipoConsultaField
        End Get
        Set
            Me.tipoConsultaField = value
        End Set
    End Property

    '''<remarks/>
    Public Property tipoSaida() As st_tipoSaidaGuiaConsulta
        Get
            Return Me.tipoSaidaField
        End Get
        Set
            Me.tipoSaidaField = value
        End Set
    End Property
End Class
