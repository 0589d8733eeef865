' Observação: Para gerar o código de classe gerenciado, execute o comando 'xsd' com a opção '/c'.
' Observação: Para gerar o código Visual Basic, execute o comando 'xsd' com a opção '/vb'.

#Region "Partial Classes"

''' <summary>
''' Hospital-stay summary guide for XmlSerializer in the TISS namespace. Reference-type parts are
''' written only when assigned. The enum members and the one Date member that have no Specified flag
''' are always written.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")> _
Public Class ct_guiaResumoInternacao
    Private identificacaoGuiaInternacaoField As ct_cabecalhoGuia

    Private numeroGuiaSolicitacaoField As String

    Private dadosBeneficiarioField As ct_beneficiario

    Private identificacaoExecutanteField As ct_contratado

    Private dadosAutorizacaoField As ct_autorizacaoGuia

    ''' <summary>
    ''' caraterInternacao, acomodacao, tipoInternacao and regimeInternacao have no Specified flag.
    ''' Each is emitted even if never set, carrying the enum's default value.
    ''' </summary>
    Private caraterInternacaoField As st_eletivaEmergencia

    Private acomodacaoField As st_tipoAcomodacao

    ''' <summary>
    ''' No DataType is given, so the value is written as a full xs:dateTime including the time,
    ''' unlike the date-only fields of the procedure classes. It is always written.
    ''' </summary>
    Private dataHoraInternacaoField As Date

    Private dataHoraSaidaInternacaoField As Date

    Private dataHoraSaidaInternacaoFieldSpecified As Boolean

    Private tipoInternacaoField As st_tipoInternacao

    Private regimeInternacaoField As st_regimeInternacao

    ''' <summary>
    ''' internacaoObstetrica and obitoNeonatal are optional parts; leaving them as Nothing omits
    ''' their elements entirely.
    ''' </summary>
    Private internacaoObstetricaField As ct_internacaoObstetrica

    Private obitoNeonatalField As ct_obitoNeonatal

    Private diagnosticosSaidaInternacaoField As ct_diagnosticoSaidaInternacao

    Private procedimentosRealizadosField() As ct_procedimentoRealizadoEquipeProcedimentos

    Private oPMUtilizadasField As ct_OPMUtilizada

    Private outrasDespesasField As ct_outrasDespesas

    ''' <summary>
    ''' Has no Specified flag, so tipoFaturamento is always written, unlike its flagged counterpart
    ''' in ct_guiaOdontologia.
    ''' </summary>
    Private tipoFaturamentoField As st_tipoFaturamento

    Private valorTotalField As ct_valorTotalServicos

    Private observacaoField As String

    Public Property identificacaoGuiaInternacao() As ct_cabecalhoGuia
        Get
            Return Me.identificacaoGuiaInternacaoField
        End Get
        Set(ByVal value As ct_cabecalhoGuia)
            Me.identificacaoGuiaInternacaoField = value
        End Set
    End Property

    Public Property numeroGuiaSolicitacao() As String
        Get
            Return Me.numeroGuiaSolicitacaoField
        End Get
        Set(ByVal value As String)
            Me.numeroGuiaSolicitacaoField = value
        End Set
    End Property

    Public Property dadosBeneficiario() As ct_beneficiario
        Get
            Return Me.dadosBeneficiarioField
        End Get
        Set(ByVal value As ct_beneficiario)
            Me.dadosBeneficiarioField = value
        End Set
    End Property

    Public Property identificacaoExecutante() As ct_contratado
        Get
            Return Me.identificacaoExecutanteField
        End Get
        Set(ByVal value As ct_contratado)
            Me.identificacaoExecutanteField = value
        End Set
    End Property

    Public Property dadosAutorizacao() As ct_autorizacaoGuia
        Get
            Return Me.dadosAutorizacaoField
        End Get
        Set(ByVal value As ct_autorizacaoGuia)
            Me.dadosAutorizacaoField = value
        End Set
    End Property

    Public Property caraterInternacao() As st_eletivaEmergencia
        Get
            Return Me.caraterInternacaoField
        End Get
        Set(ByVal value As st_eletivaEmergencia)
            Me.caraterInternacaoField = value
        End Set
    End Property

    Public Property acomodacao() As st_tipoAcomodacao
        Get
            Return Me.acomodacaoField
        End Get
        Set(ByVal value As st_tipoAcomodacao)
            Me.acomodacaoField = value
        End Set
    End Property

    Public Property dataHoraInternacao() As Date
        Get
            Return Me.dataHoraInternacaoField
        End Get
        Set(ByVal value As Date)
            Me.dataHoraInternacaoField = value
        End Set
    End Property

    Public Property dataHoraSaidaInternacao() As Date
        Get
            Return Me.dataHoraSaidaInternacaoField
        End Get
        Set(ByVal value As Date)
            Me.dataHoraSaidaInternacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Gates dataHoraSaidaInternacao: with this False, the exit date-time is left out even when
    ''' assigned. Reading XML that contains the element sets it to True.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property dataHoraSaidaInternacaoSpecified() As Boolean
        Get
            Return Me.dataHoraSaidaInternacaoFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.dataHoraSaidaInternacaoFieldSpecified = value
        End Set
    End Property

    Public Property tipoInternacao() As st_tipoInternacao
        Get
            Return Me.tipoInternacaoField
        End Get
        Set(ByVal value As st_tipoInternacao)
            Me.tipoInternacaoField = value
        End Set
    End Property

    Public Property regimeInternacao() As st_regimeInternacao
        Get
            Return Me.regimeInternacaoField
        End Get
        Set(ByVal value As st_regimeInternacao)
            Me.regimeInternacaoField = value
        End Set
    End Property

    Public Property internacaoObstetrica() As ct_internacaoObstetrica
        Get
            Return Me.internacaoObstetricaField
        End Get
        Set(ByVal value As ct_internacaoObstetrica)
            Me.internacaoObstetricaField = value
        End Set
    End Property

    Public Property obitoNeonatal() As ct_obitoNeonatal
        Get
            Return Me.obitoNeonatalField
        End Get
        Set(ByVal value As ct_obitoNeonatal)
            Me.obitoNeonatalField = value
        End Set
    End Property

    Public Property diagnosticosSaidaInternacao() As ct_diagnosticoSaidaInternacao
        Get
            Return Me.diagnosticosSaidaInternacaoField
        End Get
        Set(ByVal value As ct_diagnosticoSaidaInternacao)
            Me.diagnosticosSaidaInternacaoField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a procedimentosRealizados wrapper with one procedimentos child per entry; three
    ''' entries give three procedimentos elements. Nothing writes no wrapper, an empty array writes
    ''' an empty one, and Nothing entries are skipped.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("procedimentos", IsNullable:=False)> _
    Public Property procedimentosRealizados() As ct_procedimentoRealizadoEquipeProcedimentos()
        Get
            Return Me.procedimentosRealizadosField
        End Get
        Set(ByVal value As ct_procedimentoRealizadoEquipeProcedimentos())
            Me.procedimentosRealizadosField = value
        End Set
    End Property

    ''' <summary>
    ''' The element name comes from the property, OPMUtilizadas, and not from the lowercase-first
    ''' backing field.
    ''' </summary>
    Public Property OPMUtilizadas() As ct_OPMUtilizada
        Get
            Return Me.oPMUtilizadasField
        End Get
        Set(ByVal value As ct_OPMUtilizada)
            Me.oPMUtilizadasField = value
        End Set
    End Property

    Public Property outrasDespesas() As ct_outrasDespesas
        Get
            Return Me.outrasDespesasField
        End Get
        Set(ByVal value As ct_outrasDespesas)
            Me.outrasDespesasField = value
        End Set
    End Property

    Public Property tipoFaturamento() As st_tipoFaturamento
        Get
            Return Me.tipoFaturamentoField
        End Get
        Set(ByVal value As st_tipoFaturamento)
            Me.tipoFaturamentoField = value
        End Set
    End Property

    ''' <summary>
    ''' valorTotal is a ct_valorTotalServicos object, not a number. This class does not compute it
    ''' from the procedures or the other expenses, and Nothing omits it.
    ''' </summary>
    Public Property valorTotal() As ct_valorTotalServicos
        Get
            Return Me.valorTotalField
        End Get
        Set(ByVal value As ct_valorTotalServicos)
            Me.valorTotalField = value
        End Set
    End Property

    Public Property observacao() As String
        Get
            Return Me.observacaoField
        End Get
        Set(ByVal value As String)
            Me.observacaoField = value
        End Set
    End Property
End Class

#End Region
