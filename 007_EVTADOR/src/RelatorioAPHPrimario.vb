' Groups the primary APH reports. Its constructor adds location filters by report code, and
' GeraListaRelatorios builds a new list of report instances, two of which depend on a stored
' parameter.
Imports SAPHPBO

Public Class RelatorioAPHPrimario
    Inherits Relatorio

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' Code 211 gets only Local; every other code also gets TipoSocorro.
        Select Case cod
            Case 211
                MeusFiltros.AddRange({Filtros.Local})
            Case Else
                MeusFiltros.AddRange({Filtros.Local, Filtros.TipoSocorro})
        End Select

    End Sub

    ''' <summary>Cria a Lista dos Relatorios de APH Primário.</summary>
    Public Shared Function GeraListaRelatorios() As List(Of Relatorio)
        ' The parameter is read once per call, and an empty value counts as False, which leaves
        ' reports 223 and 227 out of the list. Each report is created with an empty name and its
        ' own code, and the list keeps insertion order, so 510 to 516 always come last.
        Dim mUtilizarClienteIdentificado As Boolean = BOParametro.ExtraiValorBoolean(eParametros.UtilizarClienteIdentificado, Nothing, Nothing).GetValueOrDefault(False)
        Dim Lista As New List(Of Relatorio)

        Lista.Add(New Relatorio211("", 211))
        Lista.Add(New Relatorio212("", 212))
        Lista.Add(New Relatorio213("", 213))
        Lista.Add(New Relatorio215("", 215))
        Lista.Add(New Relatorio216("", 216))
        Lista.Add(New Relatorio217("", 217))
        Lista.Add(New Relatorio218("", 218))
        Lista.Add(New Relatorio219("", 219))
        Lista.Add(New Relatorio220("", 220))
        Lista.Add(New Relatorio222("", 222))

        If mUtilizarClienteIdentificado Then
            Lista.Add(New Relatorio223("", 223))
            Lista.Add(New Relatorio227("", 227))
        End If

        Lista.Add(New Relatorio510("", 510))
        Lista.Add(New Relatorio511("", 511))
        Lista.Add(New Relatorio512("", 512))
        Lista.Add(New Relatorio513("", 513))
        Lista.Add(New Relatorio514("", 514))
        Lista.Add(New Relatorio516("", 516))

        Return Lista
    End Function

End Class
