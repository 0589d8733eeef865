' Holds one team-member record tied to a decision and checks it before handing load, save and
' remove to DBInfoEquipe. Text setters enforce column lengths and Salva enforces the required
' fields. The Decisao and Usuario properties cache a referenced object and reload it from the
' stored code when it is missing or stale. Shared helpers fill a decision with records built from
' a team's current members, or copy the records of the latest earlier matching decision, saving
' each one in the caller's transaction.
Imports TeldeRex

Public Class BOInfoEquipe
Implements ICloneable
    ''' <summary>
    ''' Database selector copied onto every BODecisao and BOUsuario this object creates or reloads,
    ''' so references follow the same database as the record. It defaults to Producao.
    ''' </summary>
    Protected friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Base As String
    Protected Friend _CodDecisao As Integer?
    Protected Friend _refCodDecisao As BODecisao
    Protected Friend _CodInfoEquipe As Integer?
    Protected Friend _Equipe As String
    Protected Friend _Funcao As String
    Protected Friend _NomePessoa As String
    Protected Friend _Placa As String
    Protected Friend _Tstamp As Integer?
    Protected Friend _CodUsuario As Integer?
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _Datahora As DateTime?
    Protected Friend _NumRegistro As String
    Protected Friend _OrgaoEmissor As String
    Public SaveAs As Boolean = False

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

#Region " PROPRIEDADES>> Base - string[60]  " 
    Public Property Base() As String
        Get
            Return _Base
        End Get
        Set(value As String)
            ' Length is read before any check, so callers must pass a non-Nothing string. A
            ' 60-character value is accepted; 61 raises ApplicationException with the localized
            ' column name, limit and value.
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesColBASE"), "60", value))
            End If
            _Base = value
        End Set
    End Property
#End Region

#Region "PROPRIEDADES>> CodDecisao " 
    Public Property CodDecisao() As Integer?
        Get
            Return _CodDecisao
        End Get
        Set(value As Integer?)
            _CodDecisao = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached decision and rebuilds it only when needed. The first access always counts
    ''' as new. A missing CodDecisao yields a fresh empty BODecisao. The cache is also replaced when
    ''' the cached object has no code or a different one. Example: CodDecisao 5 with a cached object
    ''' holding 3 reloads the same instance through Carrega(5). Equal codes reuse the cache with no
    ''' database call.
    ''' </summary>
    Public ReadOnly Property Decisao() As BODecisao
        Get
            Dim NewReferency As Boolean = False

            If _refCodDecisao Is Nothing Then
                _refCodDecisao = New BODecisao
                _refCodDecisao.CurrentDB = Me._DefaultDB
                NewReferency = True
            End If
            If Not NewReferency And Not _CodDecisao.HasValue Then
                NewReferency = True
            End If
            If Not NewReferency And Not _refCodDecisao.CodDecisao.HasValue Then
                NewReferency = True
            End If
            If Not NewReferency Then
                ' Both Value reads are safe here, because the two earlier checks already set
                ' NewReferency whenever either code is empty.
                If (_refCodDecisao.CodDecisao.Value <> _CodDecisao.Value) Then
                    NewReferency = True
                End If
            End If
            If (NewReferency) Then
                If Not _CodDecisao.HasValue Then
                    _refCodDecisao = New BODecisao
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                Else
                    ' On a stale cache the existing instance is reloaded in place, not replaced,
                    ' so callers still holding the old reference see the new data.
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodDecisao
        End Get
    End Property
#End Region

#Region "PROPRIEDADES>> CodUsuario " 
    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(value As Integer?)
            _CodUsuario = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same cache-and-reload rule as Decisao, applied to BOUsuario and CodUsuario. A
    ''' missing CodUsuario gives an empty BOUsuario. A changed code reloads the cached instance.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim NewReferency As Boolean = False

            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = Me._DefaultDB
                NewReferency = True
            End If
            If Not NewReferency And Not _CodUsuario.HasValue Then
                NewReferency = True
            End If
            If Not NewReferency And Not _refCodUsuario.CodUsuario.HasValue Then
                NewReferency = True
            End If
            If Not NewReferency Then
                If (_refCodUsuario.CodUsuario.Value <> _CodUsuario.Value) Then
                    NewReferency = True
                End If
            End If
            If (NewReferency) Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    _refCodUsuario.CurrentDB = Me._DefaultDB
                Else
                    _refCodUsuario.CurrentDB = Me._DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
                End If
            End If
            Return _refCodUsuario
        End Get
    End Property
#End Region

#Region " PROPRIEDADES>> CodInfoEquipe - Integer  " 
    Public Property CodInfoEquipe() As Integer?
        Get
            Return _CodInfoEquipe
        End Get
        Set(value As Integer?)
            _CodInfoEquipe = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> Equipe - string[20]  " 
    Public Property Equipe() As String
        Get
            Return _Equipe
        End Get
        Set(value As String)
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesColEQUIPE"), "20", value))
            End If
            _Equipe = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> Funcao - string[30]  " 
    Public Property Funcao() As String
        Get
            Return _Funcao
        End Get
        Set(value As String)
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesColFUNCAO"), "30", value))
            End If
            _Funcao = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> NomePessoa - string[100]  " 
    Public Property NomePessoa() As String
        Get
            Return _NomePessoa
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesColNOME_PESSOA"), "100", value))
            End If
            _NomePessoa = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> Placa - string[20]  " 
    Public Property Placa() As String
        Get
            Return _Placa
        End Get
        Set(value As String)
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesColPLACA_VEICULO"), "20", value))
            End If
            _Placa = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> Tstamp - Integer  " 
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property
#End Region

#Region " PROPRIEDADES>> Datahora - DateTime  " 
    ''' <summary>
    ''' Read-only from outside. It can be set only through the Protected Friend field, by code in
    ''' this assembly or a derived class.
    ''' </summary>
    Public ReadOnly Property Datahora() As DateTime?
        Get
            Return _Datahora
        End Get
    End Property
#End Region

    Public Property NumRegistro() As String
        Get
            Return Me._NumRegistro
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfoEquipeColNUM_REGISTRO"), "30", value))
            End If
            Me._NumRegistro = value
        End Set
    End Property

    Public Property OrgaoEmissor() As String
        Get
            Return Me._OrgaoEmissor
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfoEquipeColORGAO_EMISSOR"), "30", value))
            End If
            Me._OrgaoEmissor = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record to an unsaved, empty state and drops both cached references. Strings
    ''' become String.Empty, which Salva treats as not filled in. _DefaultDB and _Datahora are left
    ''' as they were.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Base = String.Empty
        _CodDecisao = Nothing
        _refCodDecisao = Nothing
        _CodInfoEquipe = Nothing
        _Equipe = String.Empty
        _Funcao = String.Empty
        _NomePessoa = String.Empty
        _Placa = String.Empty
        _Tstamp = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _NumRegistro = String.Empty
        _OrgaoEmissor = String.Empty
    End Sub


    Public Function Carrega(ByVal CodInfoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBInfoEquipe.Carrega(Me, CodInfoEquipe, Trans)
        ' Clearing the cache makes the next Decisao access reload the decision, even when the
        ' loaded CodDecisao equals the old one.
        Me._refCodDecisao = Nothing
    End Function


    Public Function CarregaAK1(ByVal CodDecisao As Integer, ByVal NomePessoa As String, ByVal Funcao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBInfoEquipe.CarregaAK1(Me, CodDecisao, NomePessoa, Funcao, Trans)
        _refCodDecisao = Nothing
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In Visual Basic, comparing a Nothing string with "" gives True. So Funcao and NomePessoa
        ' fail these checks when they are Nothing as well as when they are empty.
        If Not _CodDecisao.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosEquipesColCOD_DECISAO")))
        If _Funcao = "" Then _
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosEquipesColFUNCAO")))

        If _NomePessoa = "" Then _
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosEquipesColNOME_PESSOA")))
        DBInfoEquipe.Salva(Me, Trans)
    End Sub


    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp must be present, which holds only for a record that has been
        ' loaded or saved. Either one missing gives the same "not yet saved" message.
        If Not _CodInfoEquipe.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_EQUIPESSingular").ToLower))
        If Not _Tstamp.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_EQUIPESSingular").ToLower))
        DBInfoEquipe.Remove(Me, Trans)
    End Sub


    ''' <summary>
    ''' Both tree loaders always pass Nothing as the transaction, so they run outside any caller
    ''' transaction.
    ''' </summary>
    Public Shared Sub CarregaTreeDentro(ByVal tv As Object, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer)
        DBInfoEquipe.CarregaTreeDentro(tv, CodDecisao, CodEquipe, Nothing)
    End Sub

    Public Shared Sub CarregaTreeFora(ByVal tv As Object, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, ByVal FiltroNomePessoa As String, ByVal FiltroFuncao As Integer?)
        DBInfoEquipe.CarregaTreeFora(tv, CodDecisao, CodEquipe, FiltroNomePessoa, FiltroFuncao, Nothing)
    End Sub

    Public Shared Function CarregaPessoasDentro(ByVal CodDecisao As Integer, ByVal EquipeNome As String) As List(Of BOInfoEquipe)
        Return DBInfoEquipe.CarregaPessoasDentro(CodDecisao, EquipeNome, Nothing)
    End Function

    ''' <summary>
    ''' Loads the team and all its members, then saves one record per member row for the given
    ''' decision and user. Plate and base are filled only when the team has a vehicle or base code.
    ''' ORGAO_EMISSOR or NUM_REGISTRO that is null in the row leaves the field Nothing. Values go
    ''' through the setters, so a name over 100 characters throws. That stops the loop, and rows
    ''' already saved remain unless the caller rolls back Trans.
    ''' </summary>
    Public Shared Sub GeraDadosDecisao(ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, ByVal CodUsuario As Integer, Optional ByVal Trans As Object = Nothing)
        Dim BOEqui = New BOEquipe
        BOEqui.Carrega(CodEquipe, Trans)
        Dim DTIntegrante = BOIntegrante.CarregaDTCodEquipe(CodEquipe, "*", 0, Trans)
        For Each dr As DataRow In DTIntegrante.Rows
            Dim BOInfoEqui = New BOInfoEquipe
            BOInfoEqui.CodDecisao = CodDecisao
            BOInfoEqui.NomePessoa = dr("NOME")
            BOInfoEqui.Funcao = dr("NOMEFUNCAO")
            If (Not dr.IsNull("ORGAO_EMISSOR")) Then
                BOInfoEqui.OrgaoEmissor = dr("ORGAO_EMISSOR")
            End If
            If (Not dr.IsNull("NUM_REGISTRO")) Then
                BOInfoEqui.NumRegistro = dr("NUM_REGISTRO")
            End If
            BOInfoEqui.Equipe = BOEqui.Nome
            BOInfoEqui.CodUsuario = CodUsuario
            If BOEqui.CodVeiculo.HasValue Then
                BOInfoEqui.Placa = BOEqui.Veiculo.Placa
            End If
            If BOEqui.CodBase.HasValue Then
                BOInfoEqui.Base = BOEqui.Base.Nome
            End If
            BOInfoEqui.Salva(Trans)
        Next
    End Sub

    Public Shared Sub CopiaDadosDecisao(ByVal CodChamado As Integer, ByVal CodPaciente As Integer?, ByVal CodNovaDecisao As Integer, ByVal CodEquipe As Integer, ByVal CodUsuario As Integer, Optional ByVal Trans As Object = Nothing)
        Dim FiltroDecisaoAx As New FiltroDecisao With {.CodChamado = CodChamado, .CodPaciente = CodPaciente, .CodEquipe = CodEquipe, .PossuiInfoEquipe = True}
        ' Takes the highest CodDecisao other than the new one among decisions of this call,
        ' patient and team that have team info. Example: decisions 10, 12 and 15 with new decision
        ' 15 give 12. This query always uses Producao.
        Dim DecisaoAnterior = (From decisao As BODecisao In BODecisao.CarregaArray(FiltroDecisaoAx, 0, Trans, eDatabases.Producao)
                               Where decisao.CodDecisao <> CodNovaDecisao
                               Order By decisao.CodDecisao Descending).ToArray.FirstOrDefault
        ' With no earlier decision nothing is copied and no error is raised.
        If DecisaoAnterior IsNot Nothing Then
            Dim FiltroInfoEquipeAx As New FiltroInfoEquipe With {.CodDecisao = DecisaoAnterior.CodDecisao}
            Dim IntegrantesDecisao = BOInfoEquipe.CarregaArray(FiltroInfoEquipeAx, Trans:=Trans)
            CopiaInformacoes(IntegrantesDecisao, CodNovaDecisao, CodUsuario, Trans)
        End If
    End Sub

    Private Shared Sub CopiaInformacoes(ByVal IntegrantesDecisao As BOInfoEquipe(), ByVal CodNovaDecisao As Integer, ByVal CodUsuario As Integer, ByVal Trans As Object)
        For Each Integrante In IntegrantesDecisao
            ' Each copy gets the new decision and the current user. CodInfoEquipe, Tstamp and
            ' Datahora are left unset, so nothing ties the copy to the source record.
            Dim BONovoInfoEqui = New BOInfoEquipe With {.CodDecisao = CodNovaDecisao, .NomePessoa = Integrante.NomePessoa, .Funcao = Integrante.Funcao}
            ' Nothing is turned into String.Empty here because the setter reads Length and would
            ' fail on Nothing.
            BONovoInfoEqui.OrgaoEmissor = If(String.IsNullOrEmpty(Integrante.OrgaoEmissor), String.Empty, Integrante.OrgaoEmissor)
            BONovoInfoEqui.NumRegistro = If(String.IsNullOrEmpty(Integrante.NumRegistro), String.Empty, Integrante.NumRegistro)
            BONovoInfoEqui.Equipe = Integrante.Equipe
            BONovoInfoEqui.CodUsuario = CodUsuario
            BONovoInfoEqui.Placa = Integrante.Placa
            BONovoInfoEqui.Base = Integrante.Base
            BONovoInfoEqui.Salva(Trans)
        Next
    End Sub

    ''' <summary>
    ''' Thin wrappers over DBInfoEquipe. nMaxReg defaults to 0 and UseDB to Producao, and both are
    ''' passed through unchanged.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroInfoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        CarregaDT = DBInfoEquipe.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function


    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoEquipe()
        CarregaArray = DBInfoEquipe.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

#Region " Clonagens "
    ''' <override>
    ''' Rotina de clonagem do objeto.
    ''' </override>  
    ''' <remarks>
    ''' Retorna um novo objeto de BOInfoEquipe com as mesmas propriedades
    ''' </remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone is shallow. The clone shares the cached BODecisao and BOUsuario
        ' instances with the original until either object reloads or clears them.
        Return Me.MemberwiseClone()
    End Function

#End Region
End Class
