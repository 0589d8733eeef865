Option Strict On
Option Explicit On

Imports SyleNia.Compatibilidade.VB6
Imports TeldeRex.ML

''' <summary>
''' Other-event type record. Unlike the other types it has no Ativo field, so Salva checks only
''' Nome.
''' </summary>
Public Class BOTipoOutroEvento
       ''' <summary>
       ''' Starts as Producao and changes only through CurrentDB; ZeraObjeto leaves it untouched.
       ''' </summary>
       Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
       Protected Friend _CodTpoe As System.Nullable(Of Integer)
       Protected Friend _Nome As String
       Protected Friend _Tstamp As System.Nullable(Of Integer)

       ''' <summary>
       ''' CarregaListaAK1 and CarregaListaAK1Excecao are Shared, so neither reads this value: the
       ''' first takes UseDB and the second always passes Producao.
       ''' </summary>
       Public Property CurrentDB As eDatabases
           Get
               Return _defaultDB
           End Get
           Set(ByVal Value As eDatabases)
               _defaultDB = Value
           End Set
       End Property

       Public Property CodTpoe As System.Nullable(Of Integer)
		Get
			Return _CodTpoe
		End Get
		Set(ByVal value As System.Nullable(Of Integer))
			_CodTpoe = value
		End Set
	End Property

	Public Property Nome As String
		Get
			Return _Nome
		End Get
		Set(ByVal value As String)
			' Limit is 30 characters: 31 throws and keeps the previous name. Assigning Nothing
			' throws when Length is read.
			If value.Length > 30 Then
				Throw New System.ApplicationException(String.Format(Valor("WTamanhoMaiorQueOSuportado"), Valor("frmTiposOutrosEventosColNOME"), "30", value))
			Else
				_Nome = value
			End If
		End Set
	End Property

	Public Property Tstamp As System.Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(ByVal value As System.Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property

	''' <summary>
	''' Clears the record fields but sets Nome to an empty string rather than Nothing, so a later
	''' Salva fails the required-name check until Nome is assigned again.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodTpoe = Nothing
		_Nome = String.Empty
		_Tstamp = Nothing
	End Sub

	''' <summary>
	''' Passes this instance, the key and the optional transaction to the data layer; the Boolean
	''' comes straight from DBTipoOutroEvento.Carrega.
	''' </summary>
	Public Function Carrega(ByVal CodTpoe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBTipoOutroEvento.Carrega(Me, CodTpoe, Trans)
	End Function

	Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return CBool(DBTipoOutroEvento.CarregaAK1(Me, FiltroNome, Trans))
	End Function

       ''' <summary>
       ''' Only this overload lets the caller choose the database, with Producao as the default.
       ''' </summary>
       Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoOutroEvento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
           ' Passing Nothing as the exception list makes this the plain form of the
           ' exception-aware query; nMaxReg defaults to 0 and is forwarded unchanged.
           DBTipoOutroEvento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
       End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoOutroEvento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
           ' Always queries Producao, whatever CurrentDB holds.
           DBTipoOutroEvento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
       End Sub

	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' In VB the = operator treats Nothing as equal to an empty string, so a name that was
		' never assigned is rejected too; a name made only of spaces passes.
		If _Nome = String.Empty Then Throw New System.ApplicationException(String.Format(Valor("WCampoObrigatorioNaoPreenchido"), Valor("frmTiposOutrosEventosColNOME")))

		' Salva does no length check of its own; the 30-character limit is enforced only when Nome
		' is assigned.
		DBTipoOutroEvento.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both CodTpoe and Tstamp are required before removal.
		If Not _CodTpoe.HasValue Then Throw New System.ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabTIPOS_OUTRO_EVENTOSingular").ToLower))
		' This check uses the same message as the CodTpoe check, so the caller cannot tell which
		' of the two was missing.
		If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabTIPOS_OUTRO_EVENTOSingular").ToLower))

		DBTipoOutroEvento.Remove(Me, Trans)
	End Sub

End Class
