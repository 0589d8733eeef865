Imports System.Security.Cryptography
''' <summary>
''' The stored value is the hash followed by the salt. Creating and validating must use the same
''' sizes. With 24 and 24, the value is 48 bytes and the salt starts at offset 24.
''' </summary>
Public Class Hasher

    ' O Rfc2898DeriveBytes tem como um de seus parâmetros opcionais o algoritmo HMAC. Por padrão é utilizado o
    ' HMACSHA1.

    Public Property SaltByteSize As Integer = 24
    Public Property HashByteSize As Integer = 24
    Public Property HashingIterationsCount As Integer = 1155

    ''' <summary>
    ''' These arguments replace the property defaults. Every Hasher instance is configured by the
    ''' caller.
    ''' </summary>
    Public Sub New(ByVal saltSize As Integer, ByVal hashSize As Integer, ByVal hashIterations As Integer)
        SaltByteSize = saltSize
        HashByteSize = hashSize
        HashingIterationsCount = hashIterations
    End Sub

    Public Function GenerateSalt() As Byte()
        ' Gerar Salt
        Using csprng As New RNGCryptoServiceProvider()
            Dim buffer(SaltByteSize - 1) As Byte

            ' Preenche o buffer com valores randômicos (salt).
            csprng.GetBytes(buffer)
            Return buffer
        End Using
    End Function

    Public Function ComputeHash(ByVal password As String, ByVal salt As Byte()) As Byte()
        ' IterationCount is set before GetBytes, so the derivation uses it.
        Using deriver As New Rfc2898DeriveBytes(password, salt)
            deriver.IterationCount = HashingIterationsCount
            ' Preenchendo um array de bytes responsável por armazenar uma hash gerada a partir da senha e do SALT.
            Dim hashhold As Byte() = deriver.GetBytes(HashByteSize)

            ' Concatena Hash + Salt
            Dim rv(HashByteSize + SaltByteSize - 1) As Byte
            Array.Copy(hashhold, 0, rv, 0, HashByteSize)
            ' salt must hold at least SaltByteSize bytes, or Array.Copy throws.
            Array.Copy(salt, 0, rv, HashByteSize, SaltByteSize)
            Return rv
        End Using
    End Function

    Public Function ExtractSalt(ByVal hash As Byte()) As Byte()

        ' Valida VALOR EM Bytes
        If hash.Length <> HashByteSize + SaltByteSize Then Return {}

        Dim buffer(SaltByteSize - 1) As Byte
        Array.Copy(hash, HashByteSize, buffer, 0, SaltByteSize)
        Return buffer
    End Function

    ''' <summary>
    ''' Any exception, including from an empty salt or a Nothing argument, returns False instead of
    ''' propagating.
    ''' </summary>
    Public Function ValidatePassword(ByVal password As String, ByVal hash As Byte()) As Boolean
        Try
            Dim salt As Byte() = ExtractSalt(hash)
            Dim MyHash() As Byte = ComputeHash(password, salt)
            ' The whole array, salt included, is compared, so the size settings must match the
            ' stored value.
            Return (hash.SequenceEqual(MyHash))

        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
