' Holds one Terceirizada record, made up of an active flag, a key, a name and an integer
' timestamp. Loading, listing, saving and removal are forwarded to DBTerceirizada, which receives
' this instance for single-record calls and a filter for the shared ones. Name length is enforced
' on assignment, Ativo and Nome are checked before Salva, and Remove requires both the key and
' Tstamp. BOChamadoTerceirizada.Terceirizada caches an instance of this class and reloads it
' whenever CodTerceirizada differs from its own key.
Imports TeldeRex

Public Class BOTerceirizada

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Ativo As Boolean?
    Protected Friend _CodTerceirizada As Integer?
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Integer?    
Public Property CurrentDB() As eDatabases
    Get
        Return Me._DefaultDB
    End Get
    Set(value As eDatabases)
        Me._DefaultDB = value
    End Set
End Property

Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set
            _Ativo = Value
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


    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set
            ' Names of up to 50 characters are accepted: a 50-character name is stored, while a
            ' 51-character one throws with the rejected value quoted in the message.
            If Value.Length > 50 Then
                Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", Value))
            Else
                _Nome = Value
            End If
        End Set

    End Property
Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets Nome to String.Empty rather than Nothing, which Salva treats as missing; _DefaultDB
    ''' is kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
    _Ativo = Nothing
    _CodTerceirizada = Nothing
    _Nome = String.Empty
    _Tstamp = Nothing
    End Sub

Public Function Carrega(ByVal CodTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) as Boolean
	Carrega = DBTerceirizada.Carrega(Me, CodTerceirizada, Trans)
End Function

Public Function CarregaAK1(ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Boolean
    CarregaAK1 = DBTerceirizada.CarregaAK1(Me, Nome, Trans)
End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Forwards to CarregaListaAK1Excecao with Nothing as the third argument; here and in
        ' CarregaArray, the database selector comes last, after Trans.
        DBTerceirizada.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

Public Shared Function CarregaArray(ByVal Filtro as FiltroTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) as BOTerceirizada()
	CarregaArray = DBTerceirizada.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Ativo.HasValue Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTerceirizadasColAtivo")))
        End If
        ' VB string equality treats Nothing and String.Empty as equal, so an unset name fails this
        ' check just as an empty one does; the field labels in both messages come from ML.Valor.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTerceirizadasColNome")))
        End If
        DBTerceirizada.Salva(Me, Trans)
    End Sub
Public Sub Remove(Optional ByVal Trans As Object = Nothing)
	If Not _CodTerceirizada.HasValue Then
		Throw New ApplicationException("Esta terceirizada ainda não foi salvo no banco de dados para poder ser removido.")
	End If
	' Remove also requires Tstamp, so an object with only its key set cannot be removed; both
	' checks raise the same message.
	If Not _Tstamp.HasValue Then
		Throw New ApplicationException("Esta terceirizada ainda não foi salvo no banco de dados para poder ser removido.")
	End If
	DBTerceirizada.Remove(Me, Trans)
End Sub

End Class
