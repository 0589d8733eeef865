' Holds optional criteria for queue history queries; each field left Nothing adds no condition.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic

Namespace SOSGestao

	Public Class FiltroSOSFilaHistorico

		Public Fila As Integer?
		Public Intervalo As Integer?
		Public CodSosFilaHistorico As Integer?
		Public Datahora As Date?
		Public DatahoraI As Date?
		Public DatahoraF As Date?

	End Class

End Namespace
