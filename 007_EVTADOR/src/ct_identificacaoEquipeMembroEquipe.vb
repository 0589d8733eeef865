' Describes one team member of a performed procedure: how the professional is coded, their
' identification data, a CPF and their position on the team. It appears as a membroEquipe item in
' ct_procedimentoRealizadoEquipeProcedimentos.equipe.
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.ans.gov.br/padroes/tiss/schemas")>  _
Partial Public Class ct_identificacaoEquipeMembroEquipe

    ''' <summary>
    ''' A choice holder: ct_identificacaoPrestadorEquipe needs both Item and ItemElementName set
    ''' before it can choose its element.
    ''' </summary>
    Private codigoProfissionalField As ct_identificacaoPrestadorEquipe

    Private identificacaoProfissionalField As ct_profissionalExecutante

    ''' <summary>
    ''' Stored as entered text; no format or check digits are verified here.
    ''' </summary>
    Private cpfField As String

    ''' <summary>
    ''' This enum has no Specified flag, so it is always written, with the zero value if left unset.
    ''' </summary>
    Private posicaoProfissionalField As st_posicaoProfissao

    '''<remarks/>
    Public Property codigoProfissional() As ct_identificacaoPrestadorEquipe
        Get
            Return Me.codigoProfissionalField
        End Get
        Set
            Me.codigoProfissionalField = value
        End Set
    End Property

    '''<remarks/>
    Public Property identificacaoProfissional() As ct_profissionalExecutante
        Get
            Return Me.identificacaoProfissionalField
        End Get
        Set
            Me.identificacaoProfissionalField = value
        End Set
    End Property

    '''<remarks/>
    Public Property cpf() As String
        Get
            Return Me.cpfField
        End Get
        Set
            Me.cpfField = value
        End Set
    End Property

    '''<remarks/>
    Public Property posicaoProfissional() As st_posicaoProfissao
        Get
            Return Me.posicaoProfissionalField
        End Get
        Set
            Me.posicaoProfissionalField = value
        End Set
    End Property
End Class
