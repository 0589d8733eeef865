' Serializable business object that pairs a CodCid10 with a second key, CodCid10Favoritos, and
' forwards every database operation to DBCid10Favoritos. A row can be loaded by either key:
' Carrega uses CodCid10Favoritos and CarregaAK1 uses CodCid10. The class has no database selector,
' and CarregaList takes no filter or arguments.
Imports TeldeRex

<Serializable()> _
Public Class BOCid10Favoritos

    'Declaração dos campos membro
    Protected Friend _CodCid10 As Integer?
    ''' <summary>
    ''' Exposed through the CodCid10Favoritos property, whose name ends in s while this field's does
    ''' not. It is the key Carrega looks rows up by.
    ''' </summary>
    Protected Friend _CodCid10Favorito As Integer?


    Public Sub New()
    End Sub


   Public Property CodCid10() As Integer?
        Get
            Return _CodCid10
        End Get
        Set(ByVal Value As Integer?)
            _CodCid10 = Value
        End Set
    End Property

    Public Property CodCid10Favoritos() As Integer?
        Get
            Return _CodCid10Favorito
        End Get
        Set(ByVal Value As Integer?)
            _CodCid10Favorito = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets both keys to Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodCid10 = Nothing
        _CodCid10Favorito = Nothing

    End Sub


    ' *****************************************************
    ' STORED PROCEDURE - Carrega
    '
    ' Descrição: Carrega Qualquer Coluna da tabela CID10_FAVORITO
    ' *****************************************************
    Public Function Carrega(ByVal CodCid10Favoritos As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBCid10Favoritos.Carrega(Me, CodCid10Favoritos, Trans)
    End Function

    ''' <summary>
    ''' Alternative lookup by CodCid10 instead of the second key.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodCid10 As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBCid10Favoritos.CarregaAK1(Me, CodCid10, Trans)
    End Function

    ' *****************************************************
    ' Descrição: Carrega a lista de objetos BOCid10Favoritos 
    ' *****************************************************
    Public Shared Function CarregaList() As System.Collections.Generic.List(Of BOCid10Favoritos)
        Return DBCid10Favoritos.CarregaList()
    End Function

    ' *****************************************************
    ' STORED PROCEDURE - Salva
    '
    ' Descrição: Inclui ou Atualiza o objeto BOCid10Favoritos
    '			 no banco de dados
    ' *****************************************************
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Zero is rejected as well as Nothing. OrElse stops before the comparison when there is no
        ' value, so an empty key is never compared with 0.
        If Not _CodCid10.HasValue OrElse _CodCid10 = 0 Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10FavoritosColCOD_CID10")))
        DBCid10Favoritos.Salva(Me, Trans)
    End Sub

    ' *****************************************************
    ' STORED PROCEDURE - Remove
    '
    ' Descrição: Remove o objeto BOCid10Favoritos
    '			 no banco de dados
    ' *****************************************************
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only CodCid10 is checked here, and unlike in Salva a value of 0 passes. The second key
        ' may be empty.
        If Not _CodCid10.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabCID10FAVORITOSSingular").ToLower))
        DBCid10Favoritos.Remove(Me, Trans)
    End Sub


End Class
