Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Record of a removed prescription-check justification, keyed by CodJcp and stamped with Datahora.
''' </summary>
Public Class BOJustificativaChecagemPrescricaoRemocao

    ''' <summary>
    ''' Backing fields are Protected Friend, so subclasses and other code in the same assembly can
    ''' set them without going through the properties. A value of Nothing means the field is not
    ''' set.
    ''' </summary>
    Protected Friend _CodJcp As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of DateTime)
    ''' <summary>
    ''' Tstamp is stored and exposed, but no method in this class reads or checks it.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Properties"

    Public Property CodJcp() As Nullable(Of Integer)
        Get
            Return _CodJcp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodJcp = Value
        End Set
    End Property

    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _Datahora = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Sets all three fields back to Nothing, so HasValue is False on each of them afterwards.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodJcp = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Passes Me together with the key, so the data layer fills this same instance. The Boolean
    ''' comes back unchanged from DBJustificativaChecagemPrescricaoRemocao.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal CodJcp As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBJustificativaChecagemPrescricaoRemocao.Carrega(Me, CodJcp, Opcoes)
    End Function

    ''' <summary>
    ''' Shared pass-through: the filter, options and MaxReg go unchanged to the data layer. The
    ''' meaning of the default MaxReg of 0 is decided there.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOJustificativaChecagemPrescricaoRemocao()
        Return DBJustificativaChecagemPrescricaoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Takes the same inputs as CarregaArray but returns the rows as a DataTable.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBJustificativaChecagemPrescricaoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only CodJcp is required. Datahora may be left empty.
        If Not _CodJcp.HasValue Then _
           Throw New ApplicationException("Cod Jcp: Campo obrigatório não preenchido.")

        ' Reached only after the key check, so a record without CodJcp never gets to the data
        ' layer.
        DBJustificativaChecagemPrescricaoRemocao.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Removal needs the key only. Tstamp is not checked here.
        If Not _CodJcp.HasValue Then _
           Throw New ApplicationException("Esta registro ainda não foi salva no banco de dados para poder ser removida.")

        DBJustificativaChecagemPrescricaoRemocao.Remove(Me, Opcoes)
    End Sub

    Public Shared Sub RemoveAll(ByVal Filtro As FiltroJustificativaChecagemPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' At least one date filter must be set, so a bulk removal always carries a date bound on
        ' Datahora.
        If Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue Then _
           Throw New ApplicationException("Data hora é um filtro obrigatório.")

        ' Filtro is read without a null check, so passing Nothing fails with
        ' NullReferenceException before the date rule can raise its message.
        DBJustificativaChecagemPrescricaoRemocao.RemoveAll(Filtro, Opcoes)
    End Sub

End Class
