' Business object for one row of CHAMADOS_GtLoc, linked to a Chamado by CodChamado, holding
' Latitude, Longitude and Raio plus optional address text. Setters for the four address strings
' enforce maximum lengths as values are assigned. Salva checks the required numeric fields just
' before handing the instance to DBChamadoGtLoc. Loading, listing, saving and removal are all
' forwarded to DBChamadoGtLoc, and _DefaultDB starts at Producao.
Imports TeldeRex

Public Class BOChamadoGtLoc

    'Declaração dos campos membro
    Protected Friend _DefaultDB As eDatabases
    ''' <summary>
    ''' Key of this row. Salva does not require it, but Remove does.
    ''' </summary>
    Protected Friend _CodChamadoGtLoc As Integer?
    Protected Friend _CodChamado As Integer?
    Protected Friend _Latitude As Double?
    Protected Friend _Longitude As Double?
    Protected Friend _Raio As Decimal?
    Protected Friend _Cidade As String
    Protected Friend _Bairro As String
    Protected Friend _Logradouro As String
    Protected Friend _Numeral As String
    Protected Friend _Tstamp As Integer?
    ''' <summary>
    ''' Public flag set to False by the constructor. ZeraObjeto does not reset it.
    ''' </summary>
    Public SaveAs As Boolean

    Public Sub New()
        _DefaultDB = eDatabases.Producao
        SaveAs = False
    End Sub

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property


    Public Property CodChamadoGtLoc() As Integer?
        Get
            Return _CodChamadoGtLoc
        End Get
        Set(ByVal Value As Integer?)
            _CodChamadoGtLoc = Value
        End Set
    End Property

    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As Integer?)
            _CodChamado = Value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made here. Salva only tests that a value is present.
    ''' </summary>
    Public Property Latitude() As Double?
        Get
            Return _Latitude
        End Get
        Set(ByVal Value As Double?)
            _Latitude = Value
        End Set
    End Property

    Public Property Longitude() As Double?
        Get
            Return _Longitude
        End Get
        Set(ByVal Value As Double?)
            _Longitude = Value
        End Set
    End Property

    Public Property Raio() As Decimal?
        Get
            Return _Raio
        End Get
        Set(ByVal Value As Decimal?)
            _Raio = Value
        End Set
    End Property

    Public Property Cidade() As String
        Get
            Return _Cidade
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored without checks. Up to 500 characters are accepted. At 501 or more
            ' the setter throws before assigning, so the previous value stays, and the message
            ' includes the rejected text.
            If Not Value Is Nothing Then
                If Value.Length > 500 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChamadosGtLocCIDADE"), "500", Value))
                End If
            End If
            _Cidade = Value
        End Set
    End Property

    Public Property Bairro() As String
        Get
            Return _Bairro
        End Get
        Set(ByVal Value As String)
            ' Same pattern as Cidade, with the same 500-character limit.
            If Not Value Is Nothing Then
                If Value.Length > 500 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChamadosGtLocBAIRRO"), "500", Value))
                End If
            End If
            _Bairro = Value
        End Set
    End Property

    Public Property Logradouro() As String
        Get
            Return _Logradouro
        End Get
        Set(ByVal Value As String)
            ' Same pattern, with a 1000-character limit.
            If Not Value Is Nothing Then
                If Value.Length > 1000 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChamadosGtLocLOGRADOURO"), "1000", Value))
                End If
            End If
            _Logradouro = Value
        End Set
    End Property

    Public Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(ByVal Value As String)
            ' Same pattern, with a 300-character limit, although the value is kept as text rather
            ' than a number.
            If Not Value Is Nothing Then
                If Value.Length > 300 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChamadosGtLocNUMERAL"), "300", Value))
                End If
            End If
            _Numeral = Value
        End Set
    End Property


    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears every column value and leaves _DefaultDB and SaveAs as they were.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodChamadoGtLoc = Nothing
        _CodChamado = Nothing
        _Latitude = Nothing
        _Longitude = Nothing
        _Raio = Nothing
        _Cidade = Nothing
        _Bairro = Nothing
        _Logradouro = Nothing
        _Numeral = Nothing
        _Tstamp = Nothing
    End Sub

    ' *****************************************************
    ' STORED PROCEDURE - Carrega
    '
    ' Descrição: Carrega Qualquer Coluna da tabela CHAMADOS_GtLoc
    ' *****************************************************
    Public Function Carrega(ByVal CodChamadoGtLoc As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDatabase As eDatabases? = Nothing) As Boolean
        ' oDatabase is a nullable selector passed on as given. This method does not put CurrentDB
        ' in its place when it is Nothing.
        Return DBChamadoGtLoc.Carrega(Me, CodChamadoGtLoc, Trans, oDatabase)
    End Function

    ' *****************************************************
    ' STORED PROCEDURE - Salva
    '
    ' Descrição: Inclui ou Atualiza o objeto BOChamadoGtLoc
    '			 no banco de dados
    ' *****************************************************
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Required fields are tested in this order, and the first missing one throws. The four
        ' address strings and CodChamadoGtLoc may be empty.
        If Not _CodChamado.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosColCOD_CHAMADO")))
        If Not _Latitude.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosGtLocLATITUDE")))
        If Not _Longitude.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosGtLocLONGITUDE")))
        If Not _Raio.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosGtLocRAIO")))
        DBChamadoGtLoc.Salva(Me, Trans)
    End Sub

    ' *****************************************************
    ' STORED PROCEDURE - Remove
    '
    ' Descrição: Remove o objeto BOChamadoGtLoc
    '			 no banco de dados
    ' *****************************************************
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp must be present. Either one missing produces the same message.
        If Not _CodChamadoGtLoc.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCHAMADOSGtLocSingular").ToLower()))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCHAMADOSGtLocSingular").ToLower()))
        DBChamadoGtLoc.Remove(Me, Trans)
    End Sub

    ' *****************************************************
    ' Descrição: Carrega uma lista de objetos BOChamadoGtLoc 
    '			 conforme o filtro
    ' *****************************************************
    Public Shared Function CarregaList(ByVal Filtro As FiltroChamadoGtLoc, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOChamadoGtLoc)
        ' Shared, so the database comes from UseDB, not from any instance's CurrentDB.
        Return DBChamadoGtLoc.CarregaList(Filtro, nMaxReg, Trans, UseDB)
    End Function

End Class
