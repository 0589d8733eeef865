' Converts eVinculoCadastro values to display texts taken from ML.Valor and back, and fills a list
' control with the three options.
Imports SAPHPBO
Imports TeldeRex
Imports SyleNia

Namespace Logradouro
''' <summary>
''' Classe de Vínculo de Cadastro de Logradouros
''' </summary>
Public Class BOVinculoCadastro

#Region "Carrega Lista Principais Recursos"
    ''' <summary>
    ''' oList is late-bound and must expose an Items collection that takes ListItem entries; it is
    ''' cleared first, and each entry's value is the enum's number as text.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New ListItem(ML.Valor("eVinculoCadastro_Desativado"), CStr(eVinculoCadastro.Desativado)))
        oList.Items.Add(New ListItem(ML.Valor("eVinculoCadastro_SAPH"), CStr(eVinculoCadastro.SAPH)))
        oList.Items.Add(New ListItem(ML.Valor("eVinculoCadastro_Torvilia"), CStr(eVinculoCadastro.Torvilia)))
    End Sub
#End Region

#Region "Valor2Texto"
    Public Shared Function Valor2Texto(Valor As eVinculoCadastro) As String
        Select Case Valor
            Case eVinculoCadastro.Desativado
                Return ML.Valor("eVinculoCadastro_Desativado")
            Case eVinculoCadastro.SAPH
                Return ML.Valor("eVinculoCadastro_SAPH")
            Case eVinculoCadastro.Torvilia
                Return ML.Valor("eVinculoCadastro_Torvilia")
            ' Values outside the three named members give an empty string.
            Case Else
                Return String.Empty
        End Select
    End Function
#End Region

#Region "Texto2Valor"
    ''' <summary>
    ''' Matches the exact strings ML.Valor returns for the keys Valor2Texto uses; text matching none
    ''' falls out of the Select and returns the enum's default value.
    ''' </summary>
    Public Shared Function Texto2Valor(Valor As String) As eVinculoCadastro
        Select Case Valor
            Case ML.Valor("eVinculoCadastro_Desativado")
                Return eVinculoCadastro.Desativado
            Case ML.Valor("eVinculoCadastro_SAPH")
                Return eVinculoCadastro.SAPH
            Case ML.Valor("eVinculoCadastro_Torvilia")
                Return eVinculoCadastro.Torvilia
        End Select
    End Function
#End Region
End Class
End Namespace
