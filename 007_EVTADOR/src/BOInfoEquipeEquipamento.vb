' Holds one equipment entry tied to a decision. The name is limited to 50 characters, and both
' name and decision code are required on save. Database work goes to DBInfoEquipeEquipamento.
' Decisao caches the referenced decision and reloads it when the code changes. GeraDadosDecisao
' creates one entry for each equipment row of a team within the caller's transaction.
Imports TeldeRex

Public Class BOInfoEquipeEquipamento

    Protected friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodDecisao As Integer?
    Protected Friend _refCodDecisao As BODecisao
    Protected Friend _CodInfoEqEquipo As Integer?
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Integer?
    Public SaveAs As Boolean = False

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Public Property CodDecisao() As Integer?
        Get
            Return _CodDecisao
        End Get
        Set(value As Integer?)
            _CodDecisao = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule as the member record. A missing code gives an empty BODecisao. A cached
    ''' object with no code or a different code is reloaded in place through Carrega. Equal codes
    ''' reuse the cache.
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
                If (_refCodDecisao.CodDecisao.Value <> _CodDecisao.Value) Then
                    NewReferency = True
                End If
            End If
            If (NewReferency) Then
                If Not _CodDecisao.HasValue Then
                    _refCodDecisao = New BODecisao
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                Else
                    _refCodDecisao.CurrentDB = Me._DefaultDB
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodDecisao
        End Get
    End Property

    Public Property CodInfoEqEquipo() As Integer?
        Get
            Return _CodInfoEqEquipo
        End Get
        Set(value As Integer?)
            _CodInfoEqEquipo = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            ' A Nothing value fails on Length before the check. A 51-character name raises
            ' ApplicationException with the localized column name.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmInfosEquipesEquipamentosColNOME"), "50", value))
            End If
            _Nome = value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

    Protected Sub ZeraObjeto()
        _CodDecisao = Nothing
        _refCodDecisao = Nothing
        _CodInfoEqEquipo = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub


    Public Function Carrega(ByVal CodInfoEqEquipo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBInfoEquipeEquipamento.Carrega(Me, CodInfoEqEquipo, Trans)
        ' Dropping the cache forces the next Decisao access to reload.
        Me._refCodDecisao = Nothing
    End Function


    Public Function CarregaAK1(ByVal CodDecisao As Integer?, ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Unlike Carrega, this leaves the cached decision in place. The Decisao getter still
        ' reloads it if the loaded code differs.
        Return DBInfoEquipeEquipamento.CarregaAK1(Me, CodDecisao, FiltroNome, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroInfoEquipeEquipamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Passes Nothing as the exception list, so both list loaders share the Excecao code path.
        DBInfoEquipeEquipamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroInfoEquipeEquipamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBInfoEquipeEquipamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodDecisao.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosEquipesEquipamentosColCOD_DECISAO")))
        ' Nothing also fails this check, since Visual Basic treats a Nothing string as equal to
        ' "".
        If _Nome = "" Then _
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmInfosEquipesEquipamentosColNOME")))
        DBInfoEquipeEquipamento.Salva(Me, Trans)
    End Sub


    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The key and Tstamp must both be set, which holds only after a load or save. Either one
        ' missing gives the same message.
        If Not _CodInfoEqEquipo.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular").ToLower))
        If Not _Tstamp.HasValue Then _
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabINFO_EQUIPES_EQUIPAMENTOSSingular").ToLower))
        DBInfoEquipeEquipamento.Remove(Me, Trans)
    End Sub


    Public Shared Sub CarregaTreeDentro(ByVal tv As Object, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer)
        DBInfoEquipeEquipamento.CarregaTreeDentro(tv, CodDecisao, CodEquipe, Nothing)
    End Sub

    Public Shared Sub CarregaTreeFora(ByVal tv As Object, ByVal CodDecisao As Integer, ByVal CodEquipe As Integer)
        DBInfoEquipeEquipamento.CarregaTreeFora(tv, CodDecisao, CodEquipe, Nothing)
    End Sub

    ''' <summary>
    ''' Reads the team's equipment rows and saves one entry per row under CodDecisao, taking only
    ''' NOME. A name longer than 50 characters throws and stops the loop. Entries already saved
    ''' remain unless the caller rolls back Trans.
    ''' </summary>
    Public Shared Sub GeraDadosDecisao(ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing)
        Dim DTEquiEquipamento = DBEquipamentoEquipe.CarregaDT(CodEquipe, Trans)
        For Each dr As DataRow In DTEquiEquipamento.Rows
            Dim BOInfoEqEqup = New BOInfoEquipeEquipamento
            BOInfoEqEqup.CodDecisao = CodDecisao
            BOInfoEqEqup.Nome = dr("NOME")
            BOInfoEqEqup.Salva(Trans)
        Next
    End Sub

    ''' <summary>
    ''' Passes the filter, row limit (0 by default), transaction and database straight to
    ''' DBInfoEquipeEquipamento.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroInfoEquipeEquipamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        CarregaDT = DBInfoEquipeEquipamento.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

End Class
