''' <summary>
''' Represents one link between a Chamado and a Terceirizada, holding the external chamado code, a
''' sync flag and the last sync time. Loading, saving and removal are forwarded to
''' DBChamadoTerceirizada, which receives this instance, or a filter for the shared list loaders.
''' Chamado and Terceirizada resolve lazily from the key fields and cache the loaded object. Every
''' Carrega variant drops both caches, so the next access reloads against the keys just read. Salva
''' requires CodChamado and CodTerceirizada to be set, and Remove requires CodChamadoTerceirizada.
''' </summary>
Public Class BOChamadoTerceirizada

    ''' <summary>
    ''' Defaults to Producao and is exposed through CurrentDB; ZeraObjeto leaves it untouched.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodChamado As Integer?
    Protected Friend _CodChamadoExt As Integer?
    ''' <summary>
    ''' Cache behind the Chamado property, reused only while its CodChamado equals _CodChamado.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _CodChamadoTerceirizada As Integer?
    Protected Friend _CodTerceirizada As Integer?
    ''' <summary>
    ''' Cache behind the Terceirizada property, reused only while its CodTerceirizada equals
    ''' _CodTerceirizada.
    ''' </summary>
    Protected Friend _refCodTerceirizada As BOTerceirizada
    Protected Friend _UltimoSincronismo As Date?
    Protected Friend _Sincronizado As Boolean?
    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value
        End Set
    End Property

    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set
            _CodChamado = Value
        End Set
    End Property

    Public Property CodChamadoExt() As Integer?
        Get
            Return _CodChamadoExt
        End Get
        Set(value As Integer?)
            _CodChamadoExt = value
        End Set
    End Property

    Public ReadOnly Property Chamado() As BOChamado
        Get
            ' Reload is decided in stages: there is no cached object, there is no key here, there
            ' is no key on the cached object, or the keys differ. For example, with _CodChamado =
            ' 7 and a cached CodChamado of 7, the cache is returned without a load; changing
            ' _CodChamado to 9 triggers Carrega(9).
            Dim Carrega As Boolean = False
            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado
                Carrega = True
            End If
            If Not Carrega And Not _CodChamado.HasValue Then
                Carrega = True
            End If
            If Not Carrega And Not _refCodChamado.CodChamado.HasValue Then
                Carrega = True
            End If
            If Not Carrega Then
                ' Both keys are known to hold values at this point, so .Value does not throw.
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                ' With no key, the result is an empty BOChamado rather than Nothing, so this
                ' getter never returns Nothing.
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado
                Else
                    ' Loads into the cached instance in place instead of creating a new one.
                    _refCodChamado.Carrega(_CodChamado.Value, Nothing, Nothing)
                End If
            End If
            Return _refCodChamado
        End Get
    End Property

    Public Property CodChamadoTerceirizada() As Integer?
        Get
            Return _CodChamadoTerceirizada
        End Get
        Set
            _CodChamadoTerceirizada = Value
        End Set
    End Property

    Public Property CodTerceirizada() As Integer?
        Get
            Return _CodTerceirizada
        End Get
        Set
            _CodTerceirizada = Value
        End Set
    End Property

    Public ReadOnly Property Terceirizada() As BOTerceirizada
        Get
            ' Follows the same staged rule as Chamado: reuse the cached BOTerceirizada only when
            ' its CodTerceirizada matches _CodTerceirizada; otherwise reload it, or return an
            ' empty object when there is no key.
            Dim Carrega As Boolean = False
            If _refCodTerceirizada Is Nothing Then
                _refCodTerceirizada = New BOTerceirizada
                Carrega = True
            End If
            If Not Carrega And Not _CodTerceirizada.HasValue Then
                Carrega = True
            End If
            If Not Carrega And Not _refCodTerceirizada.CodTerceirizada.HasValue Then
                Carrega = True
            End If
            If Not Carrega Then
                If _refCodTerceirizada.CodTerceirizada.Value <> _CodTerceirizada.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If Not _CodTerceirizada.HasValue Then
                    _refCodTerceirizada = New BOTerceirizada
                Else
                    _refCodTerceirizada.Carrega(_CodTerceirizada.Value, Nothing)
                End If
            End If
            Return _refCodTerceirizada
        End Get
    End Property

    Public Property Sincronizado() As Boolean?
        Get
            Return _Sincronizado
        End Get
        Set(value As Boolean?)
            _Sincronizado = value
        End Set
    End Property

    Public Property UltimoSincronismo() As Date?
        Get
            Return _UltimoSincronismo
        End Get
        Set
            _UltimoSincronismo = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears every data field and both caches but keeps _DefaultDB.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChamado = Nothing
        _CodChamadoExt = Nothing
        _refCodChamado = Nothing
        _CodChamadoTerceirizada = Nothing
        _CodTerceirizada = Nothing
        _refCodTerceirizada = Nothing
        _Sincronizado = Nothing
        _UltimoSincronismo = Nothing
    End Sub

Public Function Carrega(ByVal CodChamadoTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) as Boolean
	' The caches are cleared after the load, so Chamado and Terceirizada re-resolve from the newly
	' read keys.
	Carrega = DBChamadoTerceirizada.Carrega(Me, CodChamadoTerceirizada, Trans)
    _refCodChamado = Nothing
    _refCodTerceirizada = Nothing
End Function

Public Function CarregaAK1(ByVal CodChamado As Integer, Optional ByVal Trans As Object = Nothing) as Boolean
    _refCodTerceirizada = Nothing
    _refCodChamado = Nothing
	CarregaAK1 = DBChamadoTerceirizada.CarregaAK1(Me, CodChamado, Trans)
End Function

Public Function CarregaAK2(ByVal CodChamadoExt As Integer, ByVal CodTerceirizada As Integer?, Optional ByVal Trans As Object = Nothing) as Boolean
    _refCodTerceirizada = Nothing
    _refCodChamado = Nothing
    ' CodTerceirizada must hold a value, because .Value on an empty Integer? throws
    ' InvalidOperationException before the lookup runs.
    CarregaAK2 = DBChamadoTerceirizada.CarregaAK2(Me, CodChamadoExt, CodTerceirizada.Value, Trans)
End Function

''' <summary>
''' Unlike CarregaDT, this loader takes a database selector, which defaults to Producao; nMaxReg
''' defaults to 0 and is forwarded unchanged.
''' </summary>
Public Shared Function CarregaArray(ByVal Filtro as FiltroChamadoTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) as BOChamadoTerceirizada()
	CarregaArray = DBChamadoTerceirizada.CarregaArray(Filtro, nMaxReg, database, Trans)
End Function

Public Shared Function CarregaDT(ByVal Filtro as FiltroChamadoTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) as Data.DataTable
    CarregaDT = DBChamadoTerceirizada.CarregaDT(Filtro, nMaxReg, Trans)
End Function

Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' Only the two foreign keys are validated here, so CodChamadoExt, Sincronizado and
    ' UltimoSincronismo may still be Nothing when saving.
    If Not _CodChamado.HasValue Then
        Throw New ApplicationException("Chamado : Campo obrigatório não preenchido.")
    End If
	If Not _CodTerceirizada.HasValue Then
		Throw New ApplicationException("Terceirizada : Campo obrigatório não preenchido.")
	End If
	DBChamadoTerceirizada.Salva(Me, Trans)
End Sub

Public Sub Remove(Optional ByVal Trans As Object = Nothing)
	' Removal is keyed on CodChamadoTerceirizada alone, with no timestamp check, unlike
	' BOTerceirizada.Remove.
	If Not _CodChamadoTerceirizada.HasValue Then
		Throw New ApplicationException("Este ChamadoTerceirizada ainda não foi salvo no banco de dados para poder ser removido.")
	End If
	DBChamadoTerceirizada.Remove(Me, Trans)
End Sub

End Class
