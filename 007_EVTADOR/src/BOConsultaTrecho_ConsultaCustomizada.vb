' Wraps one stored SQL fragment (TrechoSQL) with its own code, the CodConsulta and CodTrecho pair,
' and a TStamp. Every load, save, remove and list-building call hands the work to the private
' meuDB object and passes Me along. ReferenciasAParametros scans TrechoSQL with a regex to list
' the "@" parameter names. CarregaLista fetches rows through CarregaArray and then fills a
' control's Items. Remove needs CodConsultaTrecho and TStamp to be set, so the object has to be
' loaded or saved first.
Imports System.Text.RegularExpressions
Imports SyleNia

Public Class BOConsultaTrecho_ConsultaCustomizada

	''' <summary>
	''' Each instance creates its own meuDB, and every data call passes Me so the data layer works
	''' against this object's properties.
	''' </summary>
	Private meuDB As New DBConsultaTrecho_ConsultaCustomizada

	Public Property CodConsultaTrecho As Integer?
	Public Property CodConsulta As Integer?
	Public Property CodTrecho As Integer?
	Public Property TrechoSQL As String
	Public Property TStamp As Integer?

	''' <summary>
	''' Atenção:
	''' Ao recuperar esta informação, todos os parametros devem ser removidos das palavras reservadas.
	''' Atenção:
	''' Os trechos de SQL sempre precedem os parametros por "@".
	''' Esta função retorna os nomes dos parametros referênciados no trecho que foram precedidos por "@".
	''' </summary>
	Public ReadOnly Property ReferenciasAParametros As List(Of String)
		Get
			' The pattern matches "@" followed by one or more ASCII letters only, so a digit or
			' underscore ends the name: "@cod_1" yields "cod". For example, "A=@Inicio AND B=@Fim"
			' gives ["Inicio", "Fim"], and a name used twice appears twice.
			Const recuperaTagParametroRegex As String = "@[a-zA-Z]+"

			' Regex.Matches throws ArgumentNullException when TrechoSQL is Nothing.
			Dim matches = Regex.Matches(TrechoSQL, recuperaTagParametroRegex)

			Dim vlRet As New List(Of String)
			For Each vlMatch As Match In matches
				' Substring(1) drops the leading "@", so only the bare name is returned.
				vlRet.Add(vlMatch.Value.Substring(1))
			Next

			Return vlRet
		End Get
	End Property

#Region "Carrega - Um"

	Public Shadows Function Carrega(Cod As Integer, Optional Trans As Object = Nothing) As Boolean
		Return meuDB.Carrega(Me, Cod, Trans)
	End Function

	''' <summary>
	''' Loads by the pair prmCodConsulta/prmCodTrecho rather than by the single CodConsultaTrecho
	''' code.
	''' </summary>
	Public Shadows Function CarregaAK1(prmCodConsulta As Integer, prmCodTrecho As Integer, Optional Trans As Object = Nothing) As Boolean
		Return meuDB.CarregaAK1(Me, prmCodConsulta, prmCodTrecho, Trans)
	End Function

#End Region

#Region "Carrega - Vários"

	Public Shadows Function CarregaArray(Filtro As FiltroConsultaTrecho_ConsultaCustomizada, _
									Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOConsultaTrecho_ConsultaCustomizada()
		Return meuDB.CarregaArray(Of BOConsultaTrecho_ConsultaCustomizada, FiltroConsultaTrecho_ConsultaCustomizada)(Filtro, nMaxReg, Trans)
	End Function

	Public Shadows Function CarregaDT(Filtro As FiltroConsultaTrecho_ConsultaCustomizada, _
			Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
		Return meuDB.CarregaDT(Filtro, nMaxReg, Trans)
	End Function

	Public Sub CarregaLista(ByVal ctrlComItems As Object, Optional ByVal prmFiltro As FiltroConsultaTrecho_ConsultaCustomizada = Nothing, Optional ByVal  prmTrans As Object = Nothing)
		' A missing filter becomes an empty one, so the call still works with no arguments.
		If prmFiltro Is Nothing Then prmFiltro = New FiltroConsultaTrecho_ConsultaCustomizada

		Dim vlnMaxReg As Integer = 0
		' An unset MaxReg leaves 0, which is the same default as CarregaArray's nMaxReg.
		If prmFiltro.MaxReg.HasValue Then vlnMaxReg = prmFiltro.MaxReg.Value

		Dim itens() As BOConsultaTrecho_ConsultaCustomizada = Me.CarregaArray(prmFiltro, vlnMaxReg, prmTrans)
		' ctrlComItems is late-bound and only needs Items.Clear and Items.Add. Clearing first
		' makes a reload replace the items instead of appending to them.
		ctrlComItems.Items.Clear()
		For Each vlItem As BOConsultaTrecho_ConsultaCustomizada In itens
			' .Value throws InvalidOperationException for a row without CodConsultaTrecho. The
			' code goes in as the first ListItem argument and TrechoSQL as the second.
			ctrlComItems.Items.Add(New ListItem(vlItem.CodConsultaTrecho.Value, vlItem.TrechoSQL))
		Next
	End Sub

#End Region

#Region "Salva"

	Public Shadows Sub Salva(Optional Trans As Object = Nothing)
		meuDB.Salva(Me, Trans)
	End Sub

#End Region

#Region "Remove"

	Public Shadows Sub Remove(Optional Trans As Object = Nothing)
		' Both the key and the timestamp must be present; either one missing means the object was
		' never persisted, and removal is refused.
		If (Not CodConsultaTrecho.HasValue) Then Throw New ApplicationException("Este " & meuDB.NomeDoBO & " ainda não foi salvo no banco de dados para poder ser removido.")
		If (Not TStamp.HasValue) Then Throw New ApplicationException("Este " & meuDB.NomeDoBO & "  ainda não foi salvo no banco de dados para poder ser removido.")

		meuDB.Remove(Me, Trans)
	End Sub

#End Region

#Region "DT para Lista"

	Public Shadows Function MontaListaAPartirDeDatatable(prmDatatable As DataTable) As List(Of BOConsultaTrecho_ConsultaCustomizada)
		Return meuDB.MontaListaAPartirDeDatatable(Of BOConsultaTrecho_ConsultaCustomizada)(prmDatatable)
	End Function

#End Region

End Class
