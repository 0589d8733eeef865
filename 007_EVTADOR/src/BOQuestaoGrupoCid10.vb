' Represents one row that ties a Cid10 record to a QuestaoGrupo record under a Decisao value. All
' reads and writes go through the static methods of DBQuestaoGrupoCid10. The foreign-key codes are
' plain nullable fields. The Cid10 and QuestaoGrupo properties build the related objects on
' demand, cache them, and reload them whenever the cached key stops matching the stored code.
' Salva checks the required keys before calling the data layer. Remove needs both the primary key
' and Tstamp, so an object must come from the database before it can be deleted.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports SAPHDB

Public Class BOQuestaoGrupoCid10

#Region " Declaracao de Campos "


    ''' <summary>
    ''' Foreign key to the Cid10 record; every read of Cid10 compares _refCodCid10 against this
    ''' value.
    ''' </summary>
    Protected Friend _CodCid10 As Nullable(Of Int32)
    Protected Friend _refCodCid10 As BOCid10
    Protected Friend _CodQuestaoGrupo As Nullable(Of Int32)
    Protected Friend _refCodQuestaoGrupo As BOQuestaoGrupo
    Protected Friend _CodQuestaoGrupoCid10 As Nullable(Of Int32)
    Protected Friend _Decisao As Nullable(Of Int32)
    Protected Friend _Tstamp As Nullable(Of Int32)


#End Region

#Region " Declaracao de Propriedades "

    Public Property CodCid10() As Nullable(Of Int32)
        Get
            Return _CodCid10
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodCid10 = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the related BOCid10 and loads it only when needed. It reloads when nothing is
    ''' cached, when _CodCid10 is empty, when the cached object has no key, or when that key
    ''' differs. Example: with _CodCid10 = 5 and a cached object holding 3, Carrega(5) refills the
    ''' same instance. With 5 already cached, the object comes back without a database read.
    ''' </summary>
    Public ReadOnly Property Cid10 As BOCid10
        Get
            Dim bRecarrega As Boolean = False
            If _refCodCid10 Is Nothing Then
                _refCodCid10 = New BOCid10
                bRecarrega = True
            End If
            If (Not bRecarrega And Not _CodCid10.HasValue) Then bRecarrega = True
            If (Not bRecarrega And Not _refCodCid10.CodCid10.HasValue) Then bRecarrega = True
            If (Not bRecarrega) Then
                ' This line runs only when both keys have values, so neither .Value can throw
                ' here.
                If _refCodCid10.CodCid10.Value <> _CodCid10.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                ' With no stored code, an empty BOCid10 replaces whatever was cached.
                If (Not _CodCid10.HasValue) Then
                    _refCodCid10 = New BOCid10
                Else
                    ' The Boolean from Carrega is not checked; the instance is returned whatever
                    ' the load reported.
                    _refCodCid10.Carrega(_CodCid10.Value)
                End If
            End If
            Return _refCodCid10
        End Get
    End Property

    Public Property CodQuestaoGrupo() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupo
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupo = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same reload rules as Cid10, comparing _CodQuestaoGrupo with the cached
    ''' BOQuestaoGrupo's CodQuestaoGrupo.
    ''' </summary>
    Public ReadOnly Property QuestaoGrupo As BOQuestaoGrupo
        Get
            Dim bRecarrega As Boolean = False
            If _refCodQuestaoGrupo Is Nothing Then
                _refCodQuestaoGrupo = New BOQuestaoGrupo
                bRecarrega = True
            End If
            If (Not bRecarrega And Not _CodQuestaoGrupo.HasValue) Then bRecarrega = True
            If (Not bRecarrega And Not _refCodQuestaoGrupo.CodQuestaoGrupo.HasValue) Then bRecarrega = True
            If (Not bRecarrega) Then
                If _refCodQuestaoGrupo.CodQuestaoGrupo.Value <> _CodQuestaoGrupo.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If (Not _CodQuestaoGrupo.HasValue) Then
                    _refCodQuestaoGrupo = New BOQuestaoGrupo
                Else
                    _refCodQuestaoGrupo.Carrega(_CodQuestaoGrupo.Value)
                End If
            End If
            Return _refCodQuestaoGrupo
        End Get
    End Property

    Public Property CodQuestaoGrupoCid10() As Nullable(Of Int32)
        Get
            Return _CodQuestaoGrupoCid10
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodQuestaoGrupoCid10 = Value
        End Set
    End Property

    Public Property Decisao() As Nullable(Of Int32)
        Get
            Return _Decisao
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _Decisao = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

#End Region

#Region " Metodo ZeraObjeto "

    ''' <summary>
    ''' Clears every field, both cached references included, so the next read of Cid10 or
    ''' QuestaoGrupo starts from a fresh object.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodCid10 = Nothing
        _refCodCid10 = Nothing
        _CodQuestaoGrupo = Nothing
        _refCodQuestaoGrupo = Nothing
        _CodQuestaoGrupoCid10 = Nothing
        _Decisao = Nothing
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Metodos da PK "

    ''' <summary>
    ''' Passes this instance and the primary key to DBQuestaoGrupoCid10.Carrega and returns its
    ''' Boolean result. Trans is passed through unchanged and is Nothing by default.
    ''' </summary>
    Public Function Carrega(ByVal CodQuestaoGrupoCid10 As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBQuestaoGrupoCid10.Carrega(Me, CodQuestaoGrupoCid10, Trans)
    End Function

#End Region

#Region " Metodos de Chaves Alternativas "

    ''' <summary>
    ''' Looks the record up by the alternate key made of the Cid10 code, the QuestaoGrupo code and
    ''' Decisao.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodCid10 As Nullable(Of Int32), ByVal CodQuestaoGrupo As Nullable(Of Int32), ByVal Decisao As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBQuestaoGrupoCid10.CarregaAK1(Me, CodCid10, CodQuestaoGrupo, Decisao, Trans)
    End Function
    ''' <summary>
    ''' Uses the same data-layer path as CarregaListaAK1Excecao, with Nothing as the exception list.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoCid10, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupoCid10.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestaoGrupoCid10.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoCid10, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOQuestaoGrupoCid10()
        CarregaArray = DBQuestaoGrupoCid10.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoCid10, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        CarregaDT = DBQuestaoGrupoCid10.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Metodos de Alteracao "

    ''' <summary>
    ''' Checks the required fields in the order Cid10, QuestaoGrupo, Decisao; the first one missing
    ''' throws ApplicationException before any database call. The primary key and Tstamp are not
    ''' required, so a new object can reach DBQuestaoGrupoCid10.Salva.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodCid10.HasValue Then
            Throw New ApplicationException("Cid10 : Campo obrigatório não preenchido.")
        End If
        If Not _CodQuestaoGrupo.HasValue Then
            Throw New ApplicationException("Questao Grupo : Campo obrigatório não preenchido.")
        End If
        If Not _Decisao.HasValue Then
            Throw New ApplicationException("Decisao: Campo obrigatório não preenchido.")
        End If

        DBQuestaoGrupoCid10.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' If either the primary key or Tstamp is missing, the same ApplicationException is thrown and
    ''' the data layer is never called.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodQuestaoGrupoCid10.HasValue Then
            Throw New ApplicationException("Esta questaogrupocid10 ainda não foi salva no banco de dados para poder ser removida.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Esta questaogrupocid10 ainda não foi salva no banco de dados para poder ser removida.")
        End If
        DBQuestaoGrupoCid10.Remove(Me, Trans)
    End Sub

#End Region

End Class
