' Groups the secondary APH reports. Its constructor adds location filters by report code, and
' GeraListaRelatorios builds a new list of report instances, one of which depends on a stored
' parameter.
Imports SAPHPBO

Public Class RelatorioAPHSecundario
    Inherits Relatorio

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' Codes 410, 416 and 417 get Local and LocalOpcional; every other code also gets
        ' TipoSocorro.
        Select Case cod
            Case 410, 416, 417
                MeusFiltros.AddRange({Filtros.Local, Filtros.LocalOpcional})
            Case Else
                MeusFiltros.AddRange({Filtros.Local, Filtros.LocalOpcional, Filtros.TipoSocorro})
        End Select
    End Sub

    ''' <summary>Cria a Lista dos Relatorios de APH Secundário.</summary>
    Public Shared Function GeraListaRelatorios() As List(Of Relatorio)
        ' An empty parameter value counts as False, which leaves report 418 out of the list.
        ' Report 515 is added last in either case.
        Dim mUtilizarClienteIdentificado As Boolean = BOParametro.ExtraiValorBoolean(eParametros.UtilizarClienteIdentificado, Nothing, Nothing).GetValueOrDefault(False)

        Dim Lista As New List(Of Relatorio)

        Lista.Add(New Relatorio411("", 411))
        Lista.Add(New Relatorio412("", 412))
        Lista.Add(New Relatorio413("", 413))
        Lista.Add(New Relatorio415("", 415))
        Lista.Add(New Relatorio416("", 416))
        Lista.Add(New Relatorio417("", 417))

        If mUtilizarClienteIdentificado Then
            Lista.Add(New Relatorio418("", 418))
        End If

        Lista.Add(New Relatorio515("", 515))

        Return Lista
    End Function

End Class
