' Groups the regulation reports. Its constructor picks the base filters by report code before the
' derived constructor adds its own, and GeraListaRelatorios returns a new list of six report
' instances, each created with an empty name.
Imports SAPHPBO

Public Class RelatorioRegulacoes
    Inherits Relatorio

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)
        ' Codes 105 to 107 get no filters here. Code 210 gets Local, and code 410 gets Local,
        ' LocalOpcional and TipoSocorro. Any other code, such as 221, gets Local and TipoSocorro.
        Select Case cod
            Case 105, 106, 107
                '(ainda não há pares para filtrar)
            Case 210
                MeusFiltros.AddRange({Filtros.Local})
            Case 410
                MeusFiltros.AddRange({Filtros.Local, Filtros.LocalOpcional, Filtros.TipoSocorro})
            Case Else
                MeusFiltros.AddRange({Filtros.Local, Filtros.TipoSocorro})
        End Select

    End Sub

    ''' <summary>Cria a Lista dos Relatorios de Regulação.</summary>
    Public Shared Function GeraListaRelatorios() As List(Of Relatorio)
        ' The list is fixed, with no parameter check, and the reports appear in code order.
        Return New List(Of Relatorio) From {New Relatorio105("", 105), _
                                            New Relatorio106("", 106), _
                                            New Relatorio107("", 107), _
                                            New Relatorio210("", 210), _
                                            New Relatorio221("", 221), _
                                            New Relatorio410("", 410)}
    End Function


End Class
