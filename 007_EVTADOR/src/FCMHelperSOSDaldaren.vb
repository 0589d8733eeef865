''' <summary>
''' FCM helper for SOSDaldaren, which reads the SOSDaldarenFCMCredencial system parameter.
''' </summary>
Public Class FcmHelperSOSDaldaren
    Inherits FcmHelperBase

    Public Sub New(ComputerName As String)
        MyBase.New(ComputerName)
    End Sub

    Public Overrides ReadOnly Property InstanceName As String
        Get
            Return "SOSDaldaren"
        End Get
    End Property

    Public Overrides ReadOnly Property Credential As String
        Get
            ' Loads and decrypts whenever the cached value is null, empty or whitespace, so a
            ' decryption yielding blank text is repeated on every read.
            If String.IsNullOrWhiteSpace(_credential) Then

                'Recupera a credencial do aplicativo
                Dim p As New BOParametro
                ' A failed parameter load and a blank stored value both raise the same "not
                ' configured" exception.
                If Not p.CarregaAK1(eParametros.SOSUnimedFCMCredencial, Nothing, Nothing) OrElse String.IsNullOrWhiteSpace(p.ValorText) Then Throw New ApplicationException("Credencial do FCM não configurada!")

                'Descriptografa credencial
                Dim cc As New Cryptography
                cc.SetPassword = "<FCM_CRYPTO_PASSWORD>"
                Try
                    ' Decryption exceptions are replaced, so callers see only the "badly
                    ' configured" message, without the inner cause.
                    _credential = cc.DecryptString(p.ValorText)
                Catch ex As Exception
                    Throw New ApplicationException("Credencial do FCM mal configurada.")
                End Try
            End If

            Return Me._credential
        End Get
    End Property

End Class
