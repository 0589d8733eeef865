''' <summary>
''' Decoding of the stored database passwords and encryption of files, both through Cryptography.
''' </summary>
Public Class BOSeguranca

    Public Enum AcaoCriptografia
        Encripta = 1
        Decripta = 2
    End Enum

    ''' <summary>
    ''' Decodes a password kept encrypted in the registry or in PARAMETROS. The key must be the one
    ''' the password was encrypted with, or Cryptography throws.
    ''' </summary>
    Public Shared Function Decodifica(ByVal Valor As String) As String
        Dim cripto As New Cryptography
        cripto.SetPassword = "<CHAVE_CRIPTOGRAFIA>"
        Return cripto.DecryptString(Valor)
    End Function

    ''' <summary>
    ''' Writes ArquivoDestino as the encrypted (or decrypted) copy of ArquivoOrigem under Chave.
    ''' With ApagaOrigem the source file is deleted afterwards.
    ''' </summary>
    Public Shared Sub EncriptaDecriptaArquivo(ByVal ArquivoOrigem As String, ByVal ArquivoDestino As String, ByVal Chave As String, ByVal Acao As AcaoCriptografia, ByVal ApagaOrigem As Boolean)
        Dim cripto As New Cryptography
        cripto.SetPassword = Chave
        If Acao = AcaoCriptografia.Encripta Then
            cripto.EncryptFile(ArquivoOrigem, ArquivoDestino)
        Else
            cripto.DecryptFile(ArquivoOrigem, ArquivoDestino)
        End If
        If ApagaOrigem Then IO.File.Delete(ArquivoOrigem)
    End Sub

End Class
