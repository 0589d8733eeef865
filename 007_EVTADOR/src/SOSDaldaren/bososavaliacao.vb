Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Namespace SOSDaldaren

	''' <summary>
	''' Serializable, so both private fields go with the object when it is serialized.
	''' </summary>
	<Serializable()> _
	Public Class BOSOSAvaliacao
		Private _CodChamado As Integer
		Private _Data As DateTime

		Public Property CodChamado As Integer
			Get
				Return _CodChamado
			End Get
			Set(value As Integer)
				_CodChamado = value
			End Set
		End Property

		''' <summary>
		''' No validation on set; if never assigned, Data stays DateTime.MinValue, the default for a
		''' DateTime field.
		''' </summary>
		Public Property Data As DateTime
			Get
				Return _Data
			End Get
			Set(ByVal Value As DateTime)
				_Data = Value
			End Set
		End Property

		''' <summary>
		''' The database defaults to eDatabases.Producao. All arguments pass unchanged to
		''' DBSOSAvaliacao.Consulta.
		''' </summary>
		Public Shared Function Consulta(ByVal Filtro As FiltroSOSAvaliacao, Optional ByVal nMaxReg As Integer = 0, Optional database As eDatabases = eDatabases.Producao) As BOSOSAvaliacao()
			' The caller gets whatever array DBSOSAvaliacao.Consulta returns, with no extra checks
			' or copying here.
			Return DBSOSAvaliacao.Consulta(Filtro, nMaxReg, database)
		End Function

	End Class

End Namespace
