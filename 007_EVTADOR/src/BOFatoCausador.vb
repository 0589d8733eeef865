' Represents one fato causador record. Its Protected Friend fields hold the column values that
' DBFatoCausador fills and reads. The setters and Salva check field lengths and required values,
' and every load, list, save, remove and DataTable call is passed on to a shared DBFatoCausador
' method. Five read-only lookup properties turn the stored foreign keys into loaded business
' objects on demand. Each one caches its object and reloads only when the key and the cached
' object's code no longer match. CurrentDB is copied into each lookup object before it loads, so
' set it before reading the lookups.
Imports System.Windows.Forms
Imports System.Windows.Forms.AutoCompleteStringCollection
Imports TeldeRex

Public Class BOFatoCausador


#Region "Propriedades / variaveis do banco de dados "
    ''' <summary>
    ''' Database used for this object and its lookups, Producao by default. A cached lookup whose
    ''' code still matches is returned as is, so it keeps the database it was loaded from even after
    ''' CurrentDB changes.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    ''' <summary>
    ''' Esta Variavel DB só deve ser usada pela classe DBFatosCausadores
    ''' </summary>
    Protected Friend _CodFato As Nullable(Of Integer)
    ''' <summary>
    ''' The setter stores Nothing as Nothing and converts any other value with CInt. Remove uses
    ''' this key to decide whether the record has been saved.
    ''' </summary>
    Public Property CodFato() As Nullable(Of Integer)
      Get
         Return _CodFato
      End Get
      Set
         If Value Is Nothing Then
            _CodFato = Nothing
         Else
            _CodFato = CInt(Value)
         End If
      End Set
   End Property
    Protected Friend _Fluxo As Nullable(Of Integer)
    ''' <summary>
    ''' Stored without validation; it plays no part in the lookups or in Salva.
    ''' </summary>
    Public Property Fluxo() As Nullable(Of Integer)
        Get
            Return _Fluxo
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Fluxo = Value
        End Set
    End Property
    Protected Friend _CodTS As Nullable(Of Integer)
    ''' <summary>
    ''' Key behind TipoSocorro. Changing it makes the next TipoSocorro read reload, because the
    ''' cached object's CodTs will no longer match.
    ''' </summary>
    Public Property CodTS() As Nullable(Of Integer)
        Get
            Return _CodTS
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodTS = Value
        End Set
    End Property
    Protected Friend _refCodTs As BOTipoSocorro
    ''' <summary>
    ''' Lazily loads the referenced BOTipoSocorro and keeps it in _refCodTs. It reloads when there
    ''' is no cached object, when either key is missing, or when the keys differ. Example: _CodTS =
    ''' 5 with a cached CodTs of 3 sets bCarrega, so Carrega(5) runs on the existing instance.
    ''' _CodTS = 5 with a cached CodTs of 5 returns the cached object without touching the database.
    ''' </summary>
    Public ReadOnly Property TipoSocorro() As BOTipoSocorro
        Get

            Dim bCarrega As Boolean = False
            If _refCodTs Is Nothing Then
                _refCodTs = New BOTipoSocorro
                _refCodTs.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            ' VB's And evaluates both sides, which is harmless here because each side only reads
            ' HasValue.
            If Not bCarrega And (Not _CodTS.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega And (Not _refCodTs.CodTs.HasValue) Then
                bCarrega = True
            End If
            ' Both keys are known to hold values at this point, so reading .Value on each cannot
            ' fail.
            If Not bCarrega Then
                If (_refCodTs.CodTs.Value <> _CodTS.Value) Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                ' With no key, the cached object is replaced by a blank one. Every read while
                ' CodTS is Nothing therefore returns a new empty instance rather than querying.
                If _CodTS Is Nothing Then
                    _refCodTs = New BOTipoSocorro
                    _refCodTs.CurrentDB = _DefaultDB
                Else
                    _refCodTs.CurrentDB = _DefaultDB
                    _refCodTs.Carrega(_CodTS)
                End If
            End If
            ' _refCodTS and _refCodTs are the same field, because VB identifiers are
            ' case-insensitive.
            Return _refCodTS
        End Get
    End Property
    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Names longer than 200 characters are rejected with a localized message that receives
            ' the column label, the limit and the rejected value. A 201-character name throws; a
            ' 200-character name is stored.
            If Value.Length > 200 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFatosCausadoresColNOME"), "200", Value))
            _Nome = Value
        End Set
    End Property
    Protected Friend _Gravidade As Nullable(Of Integer)
    Public Property Gravidade() As Nullable(Of Integer)
        Get
            Return _Gravidade
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Gravidade = Value
        End Set
    End Property
    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property
    Protected Friend _CodTipoTransporte As Nullable(Of Integer)
    Public Property CodTipoTransporte() As Nullable(Of Integer)
        Get
            Return _CodTipoTransporte
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodTipoTransporte = Value
        End Set
    End Property
    Protected Friend _refCodTipoTransporte As BOTipoTransporte
    ''' <summary>
    ''' Same lazy reload rule as TipoSocorro, comparing _CodTipoTransporte with the cached object's
    ''' CodTptran.
    ''' </summary>
    Public ReadOnly Property TipoTransporte() As BOTipoTransporte
        Get

            Dim bCarrega As Boolean = False
            If _refCodTipoTransporte Is Nothing Then
                _refCodTipoTransporte = New BOTipoTransporte
                _refCodTipoTransporte.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And (Not _CodTipoTransporte.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega And (Not _refCodTipoTransporte.CodTptran.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If (_refCodTipoTransporte.CodTptran.Value <> _CodTipoTransporte.Value) Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If _CodTipoTransporte Is Nothing Then
                    _refCodTipoTransporte = New BOTipoTransporte
                    _refCodTipoTransporte.CurrentDB = _DefaultDB
                Else
                    _refCodTipoTransporte.CurrentDB = _DefaultDB
                    _refCodTipoTransporte.Carrega(_CodTipoTransporte)
                End If
            End If
            Return _refCodTipoTransporte
        End Get
    End Property
    Protected Friend _CodMotivoTransporte As Nullable(Of Integer)
    Public Property CodMotivoTransporte() As Nullable(Of Integer)
        Get
            Return _CodMotivoTransporte
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodMotivoTransporte = Value
        End Set
    End Property
    Protected Friend _refCodMotivoTransporte As BOMotivoTransporte
    ''' <summary>
    ''' Same lazy reload rule, comparing _CodMotivoTransporte with the cached object's CodMotran.
    ''' </summary>
    Public ReadOnly Property MotivoTransporte() As BOMotivoTransporte
        Get

            Dim bCarrega As Boolean = False
            If _refCodMotivoTransporte Is Nothing Then
                _refCodMotivoTransporte = New BOMotivoTransporte
                _refCodMotivoTransporte.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And (Not _CodMotivoTransporte.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega And (Not _refCodMotivoTransporte.CodMotran.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If (_refCodMotivoTransporte.CodMotran.Value <> _CodMotivoTransporte.Value) Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If _CodMotivoTransporte Is Nothing Then
                    _refCodMotivoTransporte = New BOMotivoTransporte
                    _refCodMotivoTransporte.CurrentDB = _DefaultDB
                Else
                    _refCodMotivoTransporte.CurrentDB = _DefaultDB
                    _refCodMotivoTransporte.Carrega(_CodMotivoTransporte)
                End If
            End If
            Return _refCodMotivoTransporte
        End Get
    End Property
    Protected Friend _CodMotivoManterRegulacao As Nullable(Of Integer)
    Public Property CodMotivoManterRegulacao() As Nullable(Of Integer)
        Get
            Return _CodMotivoManterRegulacao
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodMotivoManterRegulacao = Value
        End Set
    End Property
    Protected Friend _refCodMotivoManterRegulacao As BOMotivoManterRegulacao
    ''' <summary>
    ''' Same lazy reload rule, comparing _CodMotivoManterRegulacao with the cached object's
    ''' CodMotMReg.
    ''' </summary>
    Public ReadOnly Property MotivoManterRegulacao() As BOMotivoManterRegulacao
        Get

            Dim bCarrega As Boolean = False
            If _refCodMotivoManterRegulacao Is Nothing Then
                _refCodMotivoManterRegulacao = New BOMotivoManterRegulacao
                _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And (Not _CodMotivoManterRegulacao.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega And (Not _refCodMotivoManterRegulacao.CodMotMReg.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If (_refCodMotivoManterRegulacao.CodMotMReg.Value <> _CodMotivoManterRegulacao.Value) Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If _CodMotivoManterRegulacao Is Nothing Then
                    _refCodMotivoManterRegulacao = New BOMotivoManterRegulacao
                    _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                Else
                    _refCodMotivoManterRegulacao.CurrentDB = _DefaultDB
                    _refCodMotivoManterRegulacao.Carrega(_CodMotivoManterRegulacao)
                End If
            End If
            Return _refCodMotivoManterRegulacao
        End Get
    End Property

    Protected Friend _CodCid10 As Nullable(Of Integer)
    Public Property CodCid10() As Nullable(Of Integer)
        Get
            Return _CodCid10
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodCid10 = Value
        End Set
    End Property
    Protected Friend _refCodCid10 As BOCid10
    ''' <summary>
    ''' Same lazy reload rule, comparing _CodCid10 with the cached object's CodCid10.
    ''' </summary>
    Public ReadOnly Property Cid10() As BOCid10
        Get

            Dim bCarrega As Boolean = False
            If _refCodCid10 Is Nothing Then
                _refCodCid10 = New BOCid10
                _refCodCid10.CurrentDB = _DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And (Not _CodCid10.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega And (Not _refCodCid10.CodCid10.HasValue) Then
                bCarrega = True
            End If
            If Not bCarrega Then
                If (_refCodCid10.CodCid10.Value <> _CodCid10.Value) Then
                    bCarrega = True
                End If
            End If

            If bCarrega Then
                If _CodCid10 Is Nothing Then
                    _refCodCid10 = New BOCid10
                    _refCodCid10.CurrentDB = _DefaultDB
                Else
                    _refCodCid10.CurrentDB = _DefaultDB
                    _refCodCid10.Carrega(_CodCid10)
                End If
            End If
            Return _refCodCid10
        End Get
    End Property

#End Region

#Region "Construtores / Destruidores "
    ''' <summary>
    ''' Resets the listed keys and cached lookups to Nothing and Nome to String.Empty. A Salva right
    ''' after this fails the required-name check.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodFato = Nothing
        _CodTS = Nothing
        _Gravidade = Nothing
        _Fluxo= Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _CodTipoTransporte = Nothing
        _CodMotivoTransporte = Nothing
        _refCodTipoTransporte = Nothing
    _refCodMotivoTransporte = Nothing
    _CodCid10 = Nothing
    _refCodCid10 = Nothing
    _CodMotivoManterRegulacao = Nothing
    _refCodMotivoManterRegulacao = Nothing

    End Sub

#End Region

#Region "Carrega por PK "
    ''' <summary>
    ''' DBFatoCausador fills this instance from the primary key. Clearing the cached TipoSocorro
    ''' afterwards forces the next TipoSocorro read to build a fresh object from the newly loaded
    ''' CodTS. The database call's Boolean is returned unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodFato As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBFatoCausador.Carrega(Me, CodFato, Trans)
        _refCodTS = Nothing
        Return ret
    End Function
#End Region

#Region "Carrega por AK1 "
    ''' <summary>
    ''' Loads by name filter through DBFatoCausador and then clears the cached TipoSocorro, exactly
    ''' as Carrega does.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBFatoCausador.CarregaAK1(Me, FiltroNome, Trans)
        _refCodTS = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' Uses the exclusion-list variant with Nothing as the exclusion list, so no records are
    ''' filtered out. nMaxReg and Trans are passed through as given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFatoCausador, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBFatoCausador.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Fills an autocomplete collection through the same DBFatoCausador method as CarregaListaAK1,
    ''' also with no exclusion list.
    ''' </summary>
    Public Shared Sub CarregaStringCollectionAK1(ByRef oCol As AutoCompleteStringCollection, ByVal Filtro As FiltroFatoCausador, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBFatoCausador.CarregaListaAK1Excecao(oCol, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Same AK1 load, passing the caller's exclusion list through to DBFatoCausador.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFatoCausador, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBFatoCausador.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
#End Region

#Region "Carregar LISTA"
  ''' <summary>
  ''' Returns the list DBFatoCausador builds for the filter; maxReg and trans are passed as given.
  ''' </summary>
  Public Shared Function CarregaLista(ByVal Filtro As FiltroFatoCausador, Optional ByVal maxReg As Integer = 0, Optional ByVal trans As Object = Nothing) As System.Collections.Generic.List(Of BOFatoCausador)
    Return DBFatoCausador.CarregaLista(Filtro, maxReg, trans)
  End Function
#End Region

#Region "Salva / Remove  "
    ''' <summary>
    ''' In VB, a Nothing string compares equal to String.Empty, so both an unset and an empty Nome
    ''' stop the save before DBFatoCausador.Salva is reached.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFatosCausadoresColNOME")))
        DBFatoCausador.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' A record without CodFato is treated as never saved and cannot be removed.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodFato.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFATOS_CAUSADORESSingular").ToLower))
        DBFatoCausador.Remove(Me, Trans)
    End Sub

#End Region

#Region "DataTables"
  ''' <summary>
  ''' Being Shared, this ignores any instance's CurrentDB. The database comes only from UseDB, which
  ''' defaults to Producao.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroFatoCausador, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
    Return DBFatoCausador.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
  End Function
#End Region

End Class
