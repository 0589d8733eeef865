Imports System.Text

''' <summary>
''' Builds the link for the external client search: the base URL from a stored parameter, the client
''' code, and an MD5 of the code, today's date and COD_SUSEPE. The parameter is loaded once and kept
''' in a shared field.
''' </summary>
Public Class SFPesquisaExterna
    Private Shared _parametro As BOParametro
    Private Const COD_SUSEPE As String = "000000"

    Public Shared ReadOnly Property UtilizaPesquisaExterna() As Boolean
        Get
            If _parametro Is Nothing Then
                CarregaParametro()
            End If
            If _parametro Is Nothing Then
                Return False
            Else
                ' A blank or whitespace value means the feature is off. A load failure is rethrown
                ' by CarregaParametro and does not become False.
                Return Not String.IsNullOrWhiteSpace(_parametro.ValorString)
            End If
        End Get
    End Property

    Public Shared Function GeraURL(ByVal CodCliente As String) As String
        ' Does nothing once a parameter is cached, so later changes to the stored value are not
        ' seen.
        CarregaParametro()
        If String.IsNullOrWhiteSpace(_parametro.ValorString) Then
            Throw New ApplicationException("O sistema não está configurado para utilizar pesquisa externa de clientes.")
        End If
        Dim formato As String = "{0}|{1}|{2}"
        Dim codigo As String = CodCliente
        Dim hash As String
        Dim dataAtual As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)
        ' Only the date is kept, so the hash for a client is the same all day. For code 123 the
        ' hashed text is "123|", then the day as ddMMyyyy, then "|" and COD_SUSEPE.
        dataAtual = dataAtual.Date
        hash = GeraMD5(String.Format(formato, codigo, dataAtual.ToString("ddMMyyyy"), COD_SUSEPE))
        ' The placeholders are out of order: {2} is the client code (C) and {1} is the hash (H).
        Return String.Format("{0}?C={2}&H={1}", _parametro.ValorString, hash, CodCliente)
    End Function

    Public Shared Function GeraMD5(ByVal Arquivo As String) As String
        Dim resultado As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim bytes As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(Arquivo))
            Dim sb As New StringBuilder()
            For i As Integer = 0 To bytes.Length - 1
                ' X2 writes each byte as two uppercase hex digits, so the 16-byte MD5 becomes 32
                ' characters.
                sb.Append(bytes(i).ToString("X2"))
            Next
            resultado = sb.ToString()
        End Using
        Return resultado
    End Function

    Private Shared Sub CarregaParametro()
        If _parametro Is Nothing Then
            Try
                Dim parametro As New BOParametro
                parametro.CarregaAK1(eParametros.SFClientePesquisaExterna, Nothing, Nothing)
                _parametro = parametro
            Catch ex As Exception
                _parametro = Nothing
                ' The shared field stays Nothing, so the next caller retries the load.
                Throw
            End Try
        End If
    End Sub

End Class
