' Holds the connection status of one account, keyed by account number, with a status code and the
' time of that status. Loading, saving and removal are handed to DBStatusconnection. Salva
' requires the account number and the status, while the time may stay empty. Remove needs only the
' account number.
Imports System.Runtime.CompilerServices
Imports TeldeRex

Partial Public Class BOStatusconnection

    ''' <summary>
    ''' Defaults to AutotrackIntegra rather than Producao, so these records are read and written
    ''' there unless CurrentDB is changed.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.AutotrackIntegra
    Protected Friend _IiconAccountnumber As Integer?
    Protected Friend _IiconStatusconnection As Integer?
    Protected Friend _IiconTimestatus As DateTime?

#Region "Propriedades"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

	Public Property IiconAccountnumber() As Integer?
		Get
			Return _IiconAccountnumber
		End Get
		Set(value As Integer?)
			_IiconAccountnumber = value
		End Set
	End Property

	Public Property IiconStatusconnection() As Integer?
		Get
			Return _IiconStatusconnection
		End Get
		Set(value As Integer?)
			_IiconStatusconnection = value
		End Set
	End Property

	Public Property IiconTimestatus() As DateTime?
		Get
			Return _IiconTimestatus
		End Get
		Set(value As DateTime?)
			_IiconTimestatus = value
		End Set
	End Property

#End Region

    ''' <summary>
    ''' Clears the three data fields but leaves CurrentDB as it is.
    ''' </summary>
    Protected Sub ZeraObjeto()
		_IiconAccountnumber = Nothing
		_IiconStatusconnection = Nothing
		_IiconTimestatus = Nothing
	End Sub

    ''' <summary>
    ''' Loads by account number and returns the result reported by DBStatusconnection.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal IiconAccountnumber As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBStatusconnection.Carrega(Me, IiconAccountnumber, Trans)
    End Function


    ''' <summary>
    ''' Account number is checked before status, so when both are missing the error names the
    ''' account number. IiconTimestatus is not validated.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _IiconAccountnumber.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmStatusconnectionColIICON_AccountNumber")))
		End If
		If Not _IiconStatusconnection.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmStatusconnectionColIICON_StatusConnection")))
		End If
		DBStatusconnection.Salva(Me, Trans)
	End Sub

	''' <summary>
	''' Only the key is checked, because this record has no timestamp field to require.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _IiconAccountnumber.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabStatusConnection_IICONSingular").ToLower))
		End If
		DBStatusconnection.Remove(Me, Trans)
	End Sub


#Region "Metodos para acesso em Lote"


#End Region

End Class
