Option Strict On
Option Explicit On
#Region " Imports "

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

#End Region

''' <summary>
''' Encrypts and decrypts files, memory streams and strings with DES, using a password set through
''' SetPassword and a fresh random 8-byte salt for each encryption. Every encrypt path writes the
''' salt unencrypted as the first 8 bytes, then the ciphertext. Every decrypt path reads those 8
''' bytes back and derives the same key and IV from the password and salt before decrypting the
''' rest. All methods share one DES provider whose Key and IV are overwritten on each call, so the
''' password must be set first, and key material from one call does not carry over to the next.
''' </summary>
Public Class Cryptography

    ''' <summary>
    ''' Shared by every public method; SetKey replaces its Key and IV right before each
    ''' CreateEncryptor or CreateDecryptor call, so an encryptor always matches the salt of the data
    ''' it handles.
    ''' </summary>
    Private ClientDESCryptoServiceProvider As New DESCryptoServiceProvider
    ''' <summary>
    ''' Read by SetEncKey and SetDecKey on every call; if SetPassword was never called it stays
    ''' Nothing, and the Rfc2898DeriveBytes constructor in SetKey then throws.
    ''' </summary>
    Private _SwordFish As String

    ''' <summary>
    ''' Creates a new instance of the Cryptography class.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
    End Sub

    ''' <summary>
    ''' Sets the encryption / decryption password.
    ''' </summary>
    ''' <value>The password</value>
    ''' <remarks></remarks>
    Public WriteOnly Property SetPassword() As String
        Set(ByVal value As String)
            ' Nothing is derived here; the new password takes effect on the next encrypt or
            ' decrypt call.
            _SwordFish = value
        End Set
    End Property


    ''' <summary>
    ''' Encrypts a file.
    ''' </summary>
    ''' <param name="InputFileName">The file to encrypt</param>
    ''' <param name="OutputFileName">The encrypted file.</param>
    ''' <remarks></remarks>
    Public Sub EncryptFile(ByVal InputFileName As String, ByVal OutputFileName As String)
        Dim ClientOutFile As FileStream = Nothing
        Dim ClientBinaryWriter As BinaryWriter = Nothing
        Dim ClientCryptoTransform As ICryptoTransform = Nothing
        Dim ClientCryptoStream As CryptoStream = Nothing
        Dim ClientBinaryReader As BinaryReader = Nothing


        Dim bytFileByte As Byte
        Dim i As Integer
        Dim Salt() As Byte

        Try

            ClientOutFile = File.Create(OutputFileName)
            ClientBinaryWriter = New BinaryWriter(ClientOutFile)
            ' Besides returning the salt, this sets the provider's Key and IV, so it has to run
            ' before CreateEncryptor below.
            Salt = SetEncKey(_SwordFish)

            Try
                For i = 0 To Salt.Length - 1
                    ClientBinaryWriter.Write(Salt(i))

                Next i

                ' Flushing puts the salt into the FileStream before the CryptoStream starts
                ' writing ciphertext to the same stream, which keeps the salt at offset 0.
                ClientBinaryWriter.Flush()

            Catch
            End Try

            ClientCryptoTransform = ClientDESCryptoServiceProvider.CreateEncryptor
            ClientCryptoStream = New CryptoStream(ClientOutFile, ClientCryptoTransform, CryptoStreamMode.Write)
            ClientBinaryReader = New BinaryReader(File.OpenRead(InputFileName))

            Try

                ' The loop has no exit condition; it ends when ReadByte throws at the end of the
                ' input, and the Catch then completes the ciphertext.
                While True
                    bytFileByte = ClientBinaryReader.ReadByte
                    ClientCryptoStream.WriteByte(bytFileByte)
                End While
            Catch
                ' Writes the last block with the provider's default PKCS7 padding; for example, a
                ' 13-byte input gives 16 bytes of ciphertext and a 24-byte output file.
                ClientCryptoStream.FlushFinalBlock()
                ClientCryptoStream.Flush()
            End Try

            ClientCryptoStream.Close()
            ClientOutFile.Close()
            ClientBinaryReader.Close()

        Catch ex As Exception
            Throw ex

        Finally

            ' Closes the streams again in case an exception skipped the Close calls above; closing
            ' an already closed stream has no effect.
            If Not (ClientBinaryReader Is Nothing) Then
                ClientBinaryReader.Close()
            End If
            If Not (ClientOutFile Is Nothing) Then
                ClientOutFile.Close()
            End If
            ClientOutFile = Nothing
            bytFileByte = Nothing

            ClientBinaryWriter = Nothing

            If Not (ClientCryptoTransform Is Nothing) Then
                ClientCryptoTransform.Dispose()
            End If
            ClientCryptoTransform = Nothing

            ClientCryptoStream = Nothing
            ClientBinaryReader = Nothing

            OutputFileName = Nothing
            InputFileName = Nothing
            i = Nothing
            Salt = Nothing


        End Try


    End Sub

    ''' <summary>
    ''' Decrypts a file.
    ''' </summary>
    ''' <param name="InputFileName">The file to decrypt</param>
    ''' <param name="OutputFileName">The decrypted file.</param>
    ''' <remarks></remarks>
    Public Sub DecryptFile(ByVal InputFileName As String, ByVal OutputFileName As String)
        Dim ClientInFile As FileStream = Nothing
        Dim ClientCryptoTransform As ICryptoTransform = Nothing

        Dim ClientCryptoStream As CryptoStream = Nothing
        Dim ClientBinaryReader As BinaryReader = Nothing
        Dim ClientBinaryWriter As BinaryWriter = Nothing

        Dim bytFileByte As Byte
        Dim Salt(7) As Byte

        Dim i As Integer

        Try
            Try
                ClientInFile = File.OpenRead(InputFileName)

                ' ReadByte returns -1 past the end, and CByte(-1) throws OverflowException, so an
                ' input shorter than 8 bytes fails here and is rethrown.
                For i = 0 To 7
                    Salt(i) = CByte(ClientInFile.ReadByte())

                Next i

                SetDecKey(Salt)

            Catch ex As Exception
                Throw ex

            End Try

            ClientCryptoTransform = ClientDESCryptoServiceProvider.CreateDecryptor
            ' The FileStream is already past the salt, so only the ciphertext goes through the
            ' decryptor.
            ClientCryptoStream = New CryptoStream(ClientInFile, ClientCryptoTransform, CryptoStreamMode.Read)
            ClientBinaryReader = New BinaryReader(ClientCryptoStream)
            ClientBinaryWriter = New BinaryWriter(File.Create(OutputFileName))

            Try
                ' Ends on EndOfStreamException at the end of the plaintext; other exceptions, such
                ' as a CryptographicException from bad padding, reach the outer Catch and are
                ' rethrown.
                While True
                    bytFileByte = ClientBinaryReader.ReadByte
                    ClientBinaryWriter.Write(bytFileByte)
                End While
            Catch ex As EndOfStreamException
                ex = Nothing
                ClientBinaryWriter.Flush()
            End Try

            ClientBinaryWriter.Close()
            ClientInFile.Close()
            ClientBinaryReader.Close()


        Catch ex As Exception
            Throw ex

        Finally
            If Not (ClientBinaryWriter Is Nothing) Then
                ClientBinaryWriter.Close()
            End If
            If Not (ClientInFile Is Nothing) Then
                ClientInFile.Close()
            End If
            ClientInFile = Nothing

            If Not (ClientCryptoTransform Is Nothing) Then
                ClientCryptoTransform.Dispose()
            End If
            ClientCryptoTransform = Nothing

            ClientCryptoStream = Nothing
            ClientBinaryReader = Nothing
            ClientBinaryWriter = Nothing

            bytFileByte = Nothing
            Salt = Nothing

            i = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Dencrypts a file, returning the content as a string.
    ''' </summary>
    ''' <param name="InputFileName">The file to decrypt</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function DecryptFileToString(ByVal InputFileName As String) As String
        Dim ClientInFile As FileStream = Nothing
        Dim sb As New StringBuilder
        Dim ClientCryptoTransform As ICryptoTransform = Nothing

        Dim ClientCryptoStream As CryptoStream = Nothing
        Dim ClientBinaryReader As BinaryReader = Nothing
        Dim Salt(7) As Byte

        Dim i As Integer

        Try
            Try
                ' Reads the same salt header as DecryptFile, and an input shorter than 8 bytes
                ' fails in the same way.
                ClientInFile = File.OpenRead(InputFileName)

                For i = 0 To 7
                    Salt(i) = CByte(ClientInFile.ReadByte())

                Next i

                SetDecKey(Salt)

            Catch ex As Exception
                Throw ex
            End Try

            ClientCryptoTransform = ClientDESCryptoServiceProvider.CreateDecryptor
            ClientCryptoStream = New CryptoStream(ClientInFile, ClientCryptoTransform, CryptoStreamMode.Read)
            ClientBinaryReader = New BinaryReader(ClientCryptoStream)

            Dim DecryptedContent As New MemoryStream
            ' The whole decrypted payload is buffered in memory before it is decoded.
            ClientCryptoStream.CopyTo(DecryptedContent)
            ClientBinaryReader.Close()
            ' Decoded with the system default code page, so the text only comes back unchanged if
            ' the plaintext bytes were written in that encoding.
            Return Encoding.Default.GetString(DecryptedContent.ToArray())

        Catch ex As Exception
            Throw ex

        Finally
            If Not (ClientInFile Is Nothing) Then
                ClientInFile.Close()
            End If
            ClientInFile = Nothing
            ClientCryptoTransform = Nothing

            ClientCryptoStream = Nothing
            ClientBinaryReader = Nothing

            Salt = Nothing
            i = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Encrypts an in-memory stream (MemoryStream).
    ''' </summary>
    ''' <param name="InputStream">The stream to be encrypted.</param>
    ''' <returns>System.IO.MemoryStream</returns>
    ''' <remarks></remarks>
    Public Function EncryptStream(ByRef InputStream As System.IO.MemoryStream) As System.IO.MemoryStream
        Dim Salt() As Byte
        Dim DstStream As New System.IO.MemoryStream
        Dim SrcStream As BinaryReader

        Try
            Salt = SetEncKey(_SwordFish)
            ' Salt first, then ciphertext, the same layout as the file methods, so DecryptStream
            ' can read it back.
            DstStream.Write(Salt, 0, 8)
            ' Rewinding makes the whole input get encrypted, wherever the caller left the
            ' position.
            InputStream.Position = 0
            SrcStream = New BinaryReader(InputStream)
            ' This CryptoStream is never closed, which leaves DstStream open for the caller.
            Dim CStream As New CryptoStream(DstStream, ClientDESCryptoServiceProvider.CreateEncryptor, CryptoStreamMode.Write)
            CStream.Write(SrcStream.ReadBytes(CInt(InputStream.Length)), 0, CInt(InputStream.Length))
            CStream.FlushFinalBlock()
            ' The returned stream's Position is at its end after the writes, so a caller must
            ' rewind before reading it.
            Return DstStream

        Catch ex As Exception
            Throw ex

        Finally
            SrcStream = Nothing
            Salt = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Dencrypts an in-memory stream (MemoryStream).
    ''' </summary>
    ''' <param name="InputStream">The stream to be dencrypted.</param>
    ''' <returns>System.IO.MemoryStream</returns>
    ''' <remarks></remarks>
    Public Function DecryptStream(ByRef InputStream As System.IO.MemoryStream) As System.IO.MemoryStream
        Dim Salt(7) As Byte
        Dim CStream As CryptoStream = Nothing
        Dim DStream As BinaryReader = Nothing
        Dim DstStream As New System.IO.MemoryStream

        Try
            Try
                InputStream.Position = 0
                ' Reads the 8-byte salt header from the start, whatever position the caller left.
                InputStream.Read(Salt, 0, 8)

                SetDecKey(Salt)

            Catch ex As Exception
                ' A failure while reading the salt or setting the key returns an empty stream
                ' instead of throwing.
                Return DstStream

            End Try

            CStream = New CryptoStream(InputStream, ClientDESCryptoServiceProvider.CreateDecryptor, CryptoStreamMode.Read)
            DStream = New BinaryReader(CStream)
            Dim Writer As New BinaryWriter(DstStream)
            ' Asks for the ciphertext length, which is never less than the plaintext length, and
            ' ReadBytes stops at the end of the decrypted data; for example, a 24-byte input asks
            ' for 16 bytes and gets 13 if 13 were encrypted.
            Writer.Write(DStream.ReadBytes(CInt(InputStream.Length - Salt.Length)))
            Writer.Flush()

            ' As in EncryptStream, the Position is left at the end of the written data.
            Return DstStream

        Catch ex As Exception
            Throw ex

        Finally
            Salt = Nothing
            CStream = Nothing
            DStream = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Encrypts a string and returns the encrypted content as a Base64 string.
    ''' </summary>
    ''' <param name="InputString">The string to be encrypted.</param>
    ''' <returns>String</returns>
    ''' <remarks>Because of the .net framework's internal Unicode structure, this function can only handle Unicode encryption.</remarks>
    Public Function EncryptString(ByVal InputString As String) As String

        Dim Salt(7) As Byte
        Dim DstStream As New MemoryStream
        Dim CStream As CryptoStream


        Try
            Salt = SetEncKey(_SwordFish)
            DstStream.Write(Salt, 0, 8)
            DstStream.Flush()
            CStream = New CryptoStream(DstStream, ClientDESCryptoServiceProvider.CreateEncryptor, CryptoStreamMode.Write)
            ' A StreamWriter built on a stream encodes as UTF-8 without a byte order mark.
            Dim CStreamWriter As New StreamWriter(CStream)
            CStreamWriter.Write(InputString)
            CStreamWriter.Flush()
            ' The writer is flushed first so every encoded character has reached the CryptoStream
            ' before the padded final block is written.
            CStream.FlushFinalBlock()
            DstStream.Flush()

            ' GetBuffer can return more bytes than were written, so the length limits the output;
            ' for example, 5 ASCII characters give 8 salt bytes plus 8 cipher bytes, which is 24
            ' Base64 characters.
            Return Convert.ToBase64String(DstStream.GetBuffer, 0, CInt(DstStream.Length))

        Catch ex As Exception
            Throw ex

        Finally
            Salt = Nothing
            DstStream = Nothing
            CStream = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Dencrypts a string and returns the encrypted content as a Base64 string.
    ''' </summary>
    ''' <param name="InputString">The string to be dencrypted.</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function DecryptString(ByRef InputString As String) As String
        Dim Salt(7) As Byte
        Dim SrcStream As MemoryStream
        Dim CStream As CryptoStream

        Try
            ' Input that is not valid Base64 throws FormatException here, which the Catch
            ' rethrows.
            Dim buffer() As Byte = Convert.FromBase64String(InputString)
            SrcStream = New MemoryStream(buffer)
            SrcStream.Read(Salt, 0, 8)
            SetDecKey(Salt)
            CStream = New CryptoStream(SrcStream, ClientDESCryptoServiceProvider.CreateDecryptor, CryptoStreamMode.Read)
            ' StreamReader reads UTF-8 by default, which matches the encoding EncryptString writes
            ' with.
            Dim CStreamReader As New StreamReader(CStream)

            Return CStreamReader.ReadToEnd

        Catch ex As Exception
            Throw ex

        Finally
            Salt = Nothing
            SrcStream = Nothing
            CStream = Nothing

        End Try

    End Function

#Region " Private methods "

    ''' <summary>
    ''' Makes a new salt for each encryption, so encrypting the same data with the same password
    ''' gives different output every time.
    ''' </summary>
    Private Function SetEncKey(ByVal pwd As String) As Byte()

        Dim Salt(7) As Byte
        Try
            ' Uses a cryptographic random number generator so the salt cannot be predicted.
            Using Rng As New RNGCryptoServiceProvider
                Rng.GetBytes(Salt)
            End Using
            SetKey(_SwordFish, Salt)
            Return Salt

        Catch ex As Exception
            Throw ex

        Finally
            pwd = Nothing
            Salt = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Used on decryption, where the salt comes from the first 8 bytes of the data instead of being
    ''' generated.
    ''' </summary>
    Private Sub SetDecKey(ByVal Salt() As Byte)

        Try
            SetKey(_SwordFish, Salt)

        Catch ex As Exception
            Throw ex

        Finally
            Salt = Nothing

        End Try
    End Sub

    Private Sub SetKey(ByVal pwd As String, ByVal salt() As Byte)

        Dim PDB As Rfc2898DeriveBytes

        Try
            ' Derives bytes with PBKDF2 (HMAC-SHA1 and 1000 iterations by default); the same
            ' password and salt always give the same byte sequence.
            PDB = New Rfc2898DeriveBytes(pwd, salt)
            ' The largest legal DES key size is 64 bits, so this takes the first 8 derived bytes.
            ClientDESCryptoServiceProvider.Key = PDB.GetBytes(ClientDESCryptoServiceProvider.LegalKeySizes(0).MaxSize \ 8)
            ' Later GetBytes calls continue the same derived sequence, so the IV is the next 8
            ' bytes; taking the key before the IV is what makes encryption and decryption agree.
            ClientDESCryptoServiceProvider.IV = PDB.GetBytes(ClientDESCryptoServiceProvider.BlockSize \ 8)

        Catch ex As Exception
            Throw

        Finally
            PDB = Nothing

        End Try
    End Sub

#End Region

End Class
