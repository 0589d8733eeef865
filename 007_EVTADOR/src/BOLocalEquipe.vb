' Represents one row linking a team to a location, holding both keys, a restricted flag and a
' timestamp, and passes every load, save, list and delete to DBLocalEquipe. The Equipe and Local
' properties lazily load the related BOEquipe and BOLocal from the current key values, and reuse
' the cached object while its key still matches. Salva first checks the required keys and the
' flag, then writes the row. For a restricted team saved inside a transaction, it then loads the
' location, its chamado and the team with that same transaction and records an occurrence through
' BOEvento.FabricaDeEventos, with this object as the requester.
Option Explicit On
Option Strict On

Imports SAPHPBO
Imports TeldeRex
''' <summary>
'''	BOLocalEquipe - Classe de negócios para a tabela LOCAIS_EQUIPES
''' </summary>
Public Class BOLocalEquipe
    Implements ISolicitanteEventos

#Region " Declarações de Variáveis "
    ''' <summary>
    ''' Database selector copied into each related BOEquipe or BOLocal before it loads, so lazy
    ''' lookups read the same database as this row; ZeraObjeto does not reset it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodEquipe As Integer?
    ''' <summary>
    ''' Cached related team, kept in step with _CodEquipe by the Equipe getter and cleared by
    ''' Carrega so that the next access reloads it.
    ''' </summary>
    Protected Friend _refCodEquipe As BOEquipe
    Protected Friend _CodLocal As Integer?
    Protected Friend _refCodLocal As BOLocal
    Protected Friend _CodLocalEquipe As Integer?
    Protected Friend _EquipeRestrita As Boolean?
    Protected Friend _Tstamp As Integer?
    ''' <summary>
    ''' When True, Salva skips creating the reservation occurrence, even for a restricted team
    ''' inside a transaction; ZeraObjeto does not reset it.
    ''' </summary>
    Public SaveAs As Boolean = False
#End Region

#Region " Propriedades "
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodEquipe As Integer?
        Get
            Return _CodEquipe
        End Get
        Set(value As Integer?)
            _CodEquipe = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the team for _CodEquipe and reloads only when needed. Example: the cached team has
    ''' code 5 and CodEquipe is then set to 7, so the codes differ and Carrega(7) runs on the cached
    ''' instance. If CodEquipe is later set to Nothing, a new empty BOEquipe replaces the cache and
    ''' nothing is loaded.
    ''' </summary>
    Public ReadOnly Property Equipe As BOEquipe
        Get
            Dim FazerCarga As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                _refCodEquipe.CurrentDB = _DefaultDB
                FazerCarga = True
            End If
            ' A cached object may exist and still need work: no key here, no key loaded in it, or
            ' a different key each forces the reload branch.
            If Not FazerCarga And Not _CodEquipe.HasValue Then
                FazerCarga = True
            End If
            If Not FazerCarga And Not _refCodEquipe.CodEquipe.HasValue Then
                FazerCarga = True
            End If
            If Not FazerCarga Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then
                    FazerCarga = True
                End If
            End If
            If FazerCarga Then
                ' Without a key there is nothing to load, so a blank object with the current
                ' database replaces the old one.
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe()
                    _refCodEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodEquipe.CurrentDB = _DefaultDB
                    ' The object is returned in whatever state Carrega leaves it; its Boolean
                    ' result is not used here.
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            Return _refCodEquipe
        End Get
    End Property

    Public Property CodLocal As Integer?
        Get
            Return _CodLocal
        End Get
        Set(value As Integer?)
            _CodLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy rule as Equipe, applied to the location: a missing cache, a missing key on either
    ''' side or a key mismatch leads to a reload or to a blank BOLocal.
    ''' </summary>
    Public ReadOnly Property Local As BOLocal
        Get
            Dim FazerCarga As Boolean = False
            If _refCodLocal Is Nothing Then
                _refCodLocal = New BOLocal
                _refCodLocal.CurrentDB = _DefaultDB
                FazerCarga = True
            End If
            If Not FazerCarga And Not _CodLocal.HasValue Then
                FazerCarga = True
            End If
            If Not FazerCarga And Not _refCodLocal.CodLocal.HasValue Then
                FazerCarga = True
            End If
            If Not FazerCarga Then
                If _refCodLocal.CodLocal.Value <> _CodLocal.Value Then
                    FazerCarga = True
                End If
            End If
            If FazerCarga Then
                If Not _CodLocal.HasValue Then
                    _refCodLocal = New BOLocal()
                    _refCodLocal.CurrentDB = _DefaultDB
                Else
                    _refCodLocal.CurrentDB = _DefaultDB
                    _refCodLocal.Carrega(_CodLocal.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodLocal
        End Get
    End Property

    Public Property CodLocalEquipe As Integer?
        Get
            Return _CodLocalEquipe
        End Get
        Set(value As Integer?)
            _CodLocalEquipe = value
        End Set
    End Property

    Public Property EquipeRestrita As Boolean?
        Get
            Return _EquipeRestrita
        End Get
        Set(value As Boolean?)
            _EquipeRestrita = value
        End Set
    End Property

#Region " Tstamp "
    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property
#End Region

#End Region

#Region " Zera Objeto "
    ''' <summary>
    ''' Clears every data field and both cached related objects, but keeps _DefaultDB and SaveAs.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodLocal = Nothing
        _refCodLocal = Nothing
        _CodLocalEquipe = Nothing
        _EquipeRestrita = Nothing
        _Tstamp = Nothing
    End Sub
#End Region

#Region " Carrega "
    ''' <summary>
    '''	Carrega um(a) LOCAIS_EQUIPES através da chave primária.
    ''' </summary>
    Public Function Carrega(CodLocalEquipe As Integer, Optional Trans As Object = Nothing) As Boolean
        ' Both caches are dropped after loading, so Equipe and Local fetch fresh objects for the
        ' codes just read.
        Carrega = DBLocalEquipe.Carrega(Me, CodLocalEquipe, Trans)
        _refCodEquipe = Nothing
        _refCodLocal = Nothing
    End Function

    ''' <summary>
    ''' Loads by the alternate key of team plus location. The caches are not cleared here, but the
    ''' Equipe and Local getters still reload when the loaded codes differ from the cached ones.
    ''' </summary>
    Public Function CarregaAK1(CodEquipe As Integer?, CodLocal As Integer?, Optional Trans As Object = Nothing) As Boolean
        Return CBool(DBLocalEquipe.CarregaAK1(Me, CodEquipe, CodLocal, Trans))
    End Function

    ''' <summary>
    ''' Same call as CarregaListaAK1Excecao, with Nothing for the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroLocalEquipe, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
        DBLocalEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroLocalEquipe, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
        DBLocalEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(Filtro As FiltroLocalEquipe, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOLocalEquipe()
        Return DBLocalEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
#End Region

#Region " Salva "
    ''' <summary>
    '''	Salva as informações do(a) local equipe no banco de dados (INSERT ou UPDATE).
    ''' </summary>
    Public Sub Salva(Optional Trans As Object = Nothing)
        ' The checks run in the order team, location, restricted flag. The first missing value
        ' throws, and nothing is written.
        If Not _CodEquipe.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmLocaisEquipesColCOD_EQUIPE")))
        End If
        If Not _CodLocal.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmLocaisEquipesColCOD_LOCAL")))
        End If
        If Not _EquipeRestrita.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmLocaisEquipesColEQUIPE_RESTRITA")))
        End If
        DBLocalEquipe.Salva(Me, Trans)
        ' The reservation event is created only for a restricted team and only when a transaction
        ' is passed, and not for a SaveAs copy of a row whose event already exists. The row is
        ' already saved at this point, so a failure below throws inside the caller's transaction.
        If Trans IsNot Nothing AndAlso _EquipeRestrita.Value AndAlso Not SaveAs Then
            ' All three lookups use Trans, so they can see rows written earlier in the same
            ' transaction.
            Dim oLocal As New BOLocal
            Dim oChamado As New BOChamado
            Dim oEquipe As New BOEquipe
            If Not oLocal.Carrega(CodLocal.Value, Trans, Nothing) Then
                Throw New ApplicationException("Não foi possível obter informações do chamado (local)!")
            End If
            ' The chamado is loaded only to confirm that one exists for the location's CodChamado;
            ' the occurrence text uses that code, not the loaded object.
            If Not oChamado.Carrega(oLocal.CodChamado.Value, Trans, Nothing) Then
                Throw New ApplicationException("Não foi possível obter informações do chamado!")
            End If
            If Not oEquipe.Carrega(CodEquipe.Value, Trans) Then
                Throw New ApplicationException("Não foi possível obter informações da equipe!")
            End If
            Dim Fabrica As New BOEvento.FabricaDeEventos
            ' Passes this row as the requester and the loaded team to an occurrence with origin
            ' Geracao, whose text names the location's chamado code.
            Fabrica.CriaOcorrencia(Me, oEquipe, -1, eOrigensEventos.Geracao, String.Format("Equipe reservada para o chamado {0}.", oLocal.CodChamado.Value.ToString), False, Nothing, False, Trans, Nothing)
        End If
    End Sub
#End Region

#Region " Remove "
    ''' <summary>
    '''	Remove um(a) locais_equipes do banco de dados.
    ''' </summary>
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Both the key and the timestamp must be set. An object with only CodLocalEquipe filled is
        ' rejected with the same not-yet-saved message.
        If Not _CodLocalEquipe.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabLOCAIS_EQUIPESSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabLOCAIS_EQUIPESSingular").ToLower))
        End If
        DBLocalEquipe.Remove(Me, Trans)
    End Sub

    ''' <summary>
    '''	Exclui um grupo de Locais_Equipes com o filtro passado.
    ''' </summary>
    Public Shared Sub Excluir(Filtro As FiltroLocalEquipe, Optional Trans As Object = Nothing)
        DBLocalEquipe.Excluir(Filtro, Trans)
    End Sub

    ''' <summary>
    '''	Verifica os Locais_Equipes com o filtro passado e remove os que estão sem uso.
    ''' </summary>
    Public Shared Function RestritasSemUso(Filtro As FiltroLocalEquipe, Optional Trans As Object = Nothing) As Integer
        ' Returns the integer from DBLocalEquipe.RestritasSemUso unchanged.
        RestritasSemUso = DBLocalEquipe.RestritasSemUso(Filtro, Trans)
    End Function
#End Region

#Region " Carrega DT "
    ''' <summary>
    '''	Carrega um DataTable com a listagem de LOCAIS_EQUIPES. 
    ''' </summary>
    ''' <param name="Filtro">Filtro para leitura de locais_equipes</param>
    Public Overloads Shared Function CarregaDT(Filtro As FiltroLocalEquipe, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
        CarregaDT = DBLocalEquipe.CarregaDT(Filtro, nMaxReg, Trans)
    End Function
#End Region

#Region "Implementação de ISolicitanteEventos"
    ''' <summary>
    ''' Procedimentos que devem ser executados na notificação dos eventos do CHAMADO.
    ''' </summary>
    ''' <param name="fde">Evento</param>
    Public Sub Notifica(fde As BOEvento.FabricaDeEventos) Implements ISolicitanteEventos.Notifica
        'Nada por enquanto, por que? 
        'Toda inclusão de exceção restrita gera um evento para a equipe que a inclui.
        'Toda restrição de uso de local tem origem na exceção restrita.
    End Sub

#End Region


End Class
