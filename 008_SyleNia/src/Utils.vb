' Shared text helpers that strip accents by character lookup and lowercase text so strings can be
' compared.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

''' <summary>
''' Classe com Utilidades uteis empregadas no Motor
''' </summary>
Public Class Utils
    ''' <summary>
    ''' Each character maps by position to the same index in ArraySemAcento, so both strings must
    ''' keep equal length and matching order.
    ''' </summary>
    Private Const ArrayOriginal As String = "ÁÀÂÃÄÉÈÊËÍÌÎÏÓÒÔÕÖÚÙÛÜÇÑáàâãäéèêëíìîïóòôõöúùûüçñ"
    Private Const ArraySemAcento As String = "AAAAAEEEEIIIIOOOOOUUUUCNaaaaaeeeeiiiiooooouuuucn"

    Public Shared Function RemoveAcentos(ByVal valor As String) As String
        Dim Temp As String = ""

        For i As Integer = 0 To valor.Length - 1 Step 1
            If ArrayOriginal.Contains(valor.Chars(i)) Then
                Temp = Temp & ArraySemAcento(ArrayOriginal.IndexOf(valor.Chars(i)))
            Else
                Temp = Temp & valor.Chars(i)
            End If
        Next

        Return Temp
    End Function


    Public Shared Function TextoNormalizado(ByVal valor As String) As String
        ' Nothing is returned unchanged, because calling ToLower on it would throw.
        If valor Is Nothing Then
            Return valor
        Else
            Return RemoveAcentos(valor.ToLower)
        End If

    End Function


End Class
