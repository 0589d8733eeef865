' Wraps the database query for satisfaction-survey comments, reducing its rows to one per
' CodChamado and filling in the readable reason text before returning them; Ordena can then sort
' that list by CodChamado.
Option Strict On
Option Explicit On


Namespace SOSDaldaren

	Public Class BOSOSConsultaSatisfacaoComentario

		Private _CodChamado As Integer
		Public CodPaciente As Integer?
		Private _NomePaciente As String
		Public Motivo As Integer
		Private _MotivoStr As String
		Public CodSatisfacaoResposta As Integer
		Private _Comentario As String

		Public CurrentDB As eDatabases

#Region " Propriedades"

		Public Property CodChamado As Integer
			Get
				Return Me._CodChamado
			End Get
			Set(ByVal Value As Integer)
				Me._CodChamado = Value
			End Set
		End Property
		Public Property NomePaciente As String
			Get
				Return Me._NomePaciente
			End Get
			Set(ByVal Value As String)
				Me._NomePaciente = Value
			End Set
		End Property
		Public Property MotivoStr As String
			Get
				Return Me._MotivoStr
			End Get
			Set(ByVal Value As String)
				Me._MotivoStr = Value
			End Set
		End Property
		Public Property Comentario As String
			Get
				Return Me._Comentario
			End Get
			Set(ByVal Value As String)
				Me._Comentario = Value
			End Set
		End Property
#End Region

#Region "Funções Públicas"

		''' <summary>
		''' A row is kept only when its CodChamado differs from the last kept row, so duplicates are
		''' removed only when adjacent, and the result depends on the database returning rows
		''' grouped by CodChamado; for CodChamado 5, 5, 7 the result holds the first 5 and the 7.
		''' Only kept rows get useDB as CurrentDB and Motivo converted to text.
		''' </summary>
		Public Shared Function Consulta(ByVal filtro As FiltroSOSConsultaPesquisaSatisfacao, Optional ByVal maxReg As Integer? = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As List(Of BOSOSConsultaSatisfacaoComentario)
			Dim result As List(Of BOSOSConsultaSatisfacaoComentario) = DBSOSConsultaSatisfacaoComentario.Consulta(filtro, maxReg, useDB)
			Dim retorno As New List(Of BOSOSConsultaSatisfacaoComentario)
			Dim chamadoId As Integer = 0

			For Each obj As BOSOSConsultaSatisfacaoComentario In result
				If obj.CodChamado <> chamadoId Then
					obj.CurrentDB = useDB
					obj.MotivoStr = BOMotivo.Valor2Texto(CType(obj.Motivo, eMotivo))
					retorno.Add(obj)
					chamadoId = obj.CodChamado
				End If
			Next

			Return retorno
		End Function
		Public Shared Function Ordena(ByVal lista As List(Of BOSOSConsultaSatisfacaoComentario)) As List(Of BOSOSConsultaSatisfacaoComentario)
			' Returns a new list sorted by CodChamado; items with equal keys keep their relative
			' order.
			Return (From x In lista Order By x.CodChamado).ToList
		End Function
#End Region

	End Class
End Namespace
