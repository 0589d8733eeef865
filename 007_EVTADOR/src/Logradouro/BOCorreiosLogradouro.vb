' Holds one row of CORREIOS_LOGRADOUROS as filled by DBCorreiosLogradouro.CarregaDR, and exposes
' the filtered query through CarregaList.
Namespace Logradouro
''' <summary>
''' Classe de Logradouros dos Correios
''' </summary>
Public Class BOCorreiosLogradouro

    ''' <summary>
    ''' An nMaxReg of zero or less returns every matching row; a positive value caps the count.
    ''' </summary>
    Public Shared Function CarregaList(Filtro As FiltroCorreiosLogradouro, Optional nMaxReg As Integer = 0) As List(Of BOCorreiosLogradouro)
        Return DBCorreiosLogradouro.CarregaList(Filtro, nMaxReg)
    End Function

#Region "Propriedades Públicas"
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    ''' <summary>
    ''' CarregaDR never leaves these Nothing: null numbers become 0, null text an empty string.
    ''' </summary>
    Public Property BaiNu As Integer
    Public Property LogNu As Integer
    Public Property LocNu As Integer
    Public Property MunNu As Integer
    Public Property UfeSg As String
    Public Property BaiNo As String
    Public Property LogNo As String
    Public Property TloTx As String

#Enable Warning IDE1006 ' Estilos de Nomenclatura
#End Region

End Class
End Namespace
