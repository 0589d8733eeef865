''' <summary>
''' Binds FcmHelperBase to the SAPHMovel instance name, passing the computer name to the base. The
''' Credential getter fetches SAPHMovelFCMCredencial through BOParametro.CarregaAK1 when _credential
''' is blank, raising ApplicationException for a failed load or empty value, and decrypts it with
''' Cryptography before caching. A decryption exception is replaced by an ApplicationException
''' without its original details.
''' </summary>
Public Class FcmHelperSAPHMovel
    Inherits FcmHelperBase

    Public Sub New(ComputerName As String)
        MyBase.New(ComputerName)
    End Sub

    Public Overrides ReadOnly Property InstanceName As String
        Get
            Return "SAPHMovel"
        End Get
    End Property

    Public Overrides ReadOnly Property Credential As String
        Get
            If String.IsNullOrWhiteSpace(_credential) Then

                'Recupera a credencial do aplicativo
                Dim p As New BOParametro
                If Not p.CarregaAK1(eParametros.SAPHMovelFCMCredencial, Nothing, Nothing) OrElse String.IsNullOrWhiteSpace(p.ValorText) Then Throw New ApplicationException("Credencial do FCM não configurada!")

                'Descriptografa credencial
                Dim cc As New Cryptography
                cc.SetPassword = "<FCM_CRYPTO_PASSWORD>"
                Try
                    _credential = cc.DecryptString(p.ValorText)
                Catch ex As Exception
                    Throw New ApplicationException("Credencial do FCM mal configurada.")
                End Try
            End If

            Return Me._credential
        End Get
    End Property

End Class
