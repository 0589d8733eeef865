' Lists and converts weekdays using the current culture's localized day names, with each day's
' array index as its value.
Imports SAPHPBO.Enumeradores
Imports System.Threading
Imports SyleNia

Public Class BODiaDaSemana
#Region "Constructors"
#End Region

#Region "Protected Vars"

	''' <summary>
	''' Read once, from the culture of the thread that first uses the class; index 0 is Sunday.
	''' </summary>
	Protected Shared saDias() As String = Thread.CurrentThread.CurrentCulture.DateTimeFormat.DayNames

#End Region

#Region "Public Static Methods"

	Public Shared Sub CarregaLista(ByRef oList As Object)
		Dim sDia As String
		Dim i As Integer = 0

		' Limpa o ListBox/ComboBox 
		oList.Items.Clear()
		For Each sDia In saDias
			oList.Items.Add(New ListItem(sDia, CStr(i)))
			i += 1
		Next

	End Sub

	Public Shared Function Valor2Texto(Valor As eDiaDaSemana) As String
		Return saDias(Valor)
	End Function

	Public Shared Function Texto2Valor(Valor As String) As eDiaDaSemana
		' A name that is not found gives -1, which is converted to eDiaDaSemana.
		Return Array.IndexOf(saDias, Valor)
	End Function

#End Region

End Class
