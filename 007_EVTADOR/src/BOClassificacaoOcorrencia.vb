' Holds one occurrence classification record (code, Nome, Ativo and TStamp) and hands all loading,
' listing, saving and removal to DBClassificacaoOcorrencia. Instance methods pass the object
' itself (Me), so the DB layer reads and fills its Protected Friend fields directly. The Nome
' setter caps length at 100. Salva requires a non-blank Nome and a set Ativo before delegating,
' and Remove requires both the code and TStamp. Nothing shown sets the code or TStamp itself, so
' they must come from the caller or the DB layer.
Imports TeldeRex
Imports comum.database
Public Class BOClassificacaoOcorrencia
	''' <summary>
	''' Protected Friend lets the DB classes in the same assembly assign these fields directly,
	''' bypassing the property setters and the Nome length check.
	''' </summary>
	Protected Friend _CodClassificacaoOcorrencia As Nullable(Of Integer)
	Protected Friend _Nome As String
	Protected Friend _Ativo As Nullable(Of Boolean)
	Protected Friend _TStamp As Nullable(Of Integer)
	Public Property CodClassificacaoOcorrencia As Nullable(Of Integer)
		Get
			Return _CodClassificacaoOcorrencia
		End Get

		Set(value As Nullable(Of Integer))
			_CodClassificacaoOcorrencia = value
		End Set
	End Property

	Public Property Nome As String
		Get
			Return _Nome
		End Get
		Set(value As String)
			' Nothing passes, 100 characters is accepted and 101 throws; on a throw the field
			' keeps its previous value because the assignment below is skipped.
			If value IsNot Nothing AndAlso value.Length > 100 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClassificacoesOcorrenciasColNome"), "100", value))
			End If
			_Nome = value
		End Set
	End Property

	Public Property Ativo As Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get

		Set(value As Nullable(Of Boolean))
			_Ativo = value
		End Set
	End Property

	Public Property TStamp As Nullable(Of Integer)
		Get
			Return _TStamp
		End Get

		Set(value As Nullable(Of Integer))
			_TStamp = value
		End Set
	End Property

	''' <summary>
	''' Resets every field. Nome becomes String.Empty rather than Nothing, so a reset object still
	''' fails Salva's Nome check.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodClassificacaoOcorrencia = Nothing
		_Nome = String.Empty
		_Ativo = Nothing
		_TStamp = Nothing
	End Sub
	''' <summary>
	''' The Boolean comes straight from the DB layer; Trans is forwarded so the load can join a
	''' caller's open transaction.
	''' </summary>
	Public Function Carrega(CodClassificacaoOcorrencia As Integer, Optional Trans As Object = Nothing) As Boolean
		Return DBClassificacaoOcorrencia.Carrega(Me, CodClassificacaoOcorrencia, Trans)
	End Function

	Public Function CarregaAK1(FiltroNome As String, Optional Trans As Object = Nothing) As Boolean
		Return DBClassificacaoOcorrencia.CarregaAK1(Me, FiltroNome, Trans)
	End Function

	''' <summary>
	''' Forwards to the exception-list variant with Nothing as the list, and unlike
	''' CarregaListaAK1Excecao lets the caller pick the database through UseDB.
	''' </summary>
	Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroClassificacaoOcorrencia, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
		DBClassificacaoOcorrencia.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroClassificacaoOcorrencia, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
		' The database is fixed to eDatabases.Producao here, whereas CarregaListaAK1 takes it as a
		' parameter.
		DBClassificacaoOcorrencia.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
	End Sub

	Public Shared Function CarregaList(Filtro As FiltroClassificacaoOcorrencia, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOClassificacaoOcorrencia)
		Return DBClassificacaoOcorrencia.CarregaList(Filtro, nMaxReg, Trans)
	End Function

	Public Sub Salva(Optional Trans As Object = Nothing)
		' Whitespace-only names such as "   " are rejected here even though the setter accepts
		' them. Nome is checked before Ativo, so when both are missing only the Nome error is
		' raised.
		If String.IsNullOrWhiteSpace(_Nome) Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClassificacoesOcorrenciasColNome")))
		End If
		If Not (_Ativo.HasValue) Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClassificacoesOcorrenciasColAtivo")))
		End If
		DBClassificacaoOcorrencia.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional Trans As Object = Nothing)
		' Both checks raise the same message, so the caller cannot tell a missing code from a
		' missing TStamp.
		If Not (_CodClassificacaoOcorrencia.HasValue) Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular").ToLower()))
		End If
		If Not (_TStamp.HasValue) Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLASSIFICACOES_OCORRENCIASSingular").ToLower()))
		End If
		DBClassificacaoOcorrencia.Remove(Me, Trans)
	End Sub
End Class
