''' <summary>
''' Groups the call-center reports. The constructor only forwards the name and code to Relatorio and
''' adds no filters, and GeraListaRelatorios returns a new list of reports 101, 102, 103, 104 and
''' 108, each created with an empty name.
''' </summary>
Public Class RelatorioLigacoes
    Inherits Relatorio

    Public Sub New(nome As String, cod As Integer)
        MyBase.New(nome, cod)
    End Sub


    ''' <summary>Cria a Lista dos Relatorios do Call Center.</summary>
    Public Shared Function GeraListaRelatorios() As List(Of Relatorio)
        Return New List(Of Relatorio) From {New Relatorio101("", 101), _
                                            New Relatorio102("", 102), _
                                            New Relatorio103("", 103), _
                                            New Relatorio104("", 104), _
                                            New Relatorio108("", 108)}
    End Function

End Class
