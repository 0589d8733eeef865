''' <summary>
''' Supplies the App192 instance name and FCM credential to FcmHelperBase, passing the computer name
''' through. Credential loads the APP192FCMCredencial parameter on first use, throwing
''' ApplicationException when it is absent or blank, then decrypts it and caches the result in the
''' inherited _credential field. Any decryption error becomes an ApplicationException; a blank
''' cached value triggers reloading.
''' </summary>
Public Class FCMHelperApp192
    Inherits FcmHelperBase

    Public Sub New(ComputerName As String)
        MyBase.New(ComputerName)
    End Sub

    Public Overrides ReadOnly Property InstanceName As String
        Get
            Return "App192"
        End Get
    End Property

    Public Overrides ReadOnly Property Credential As String
        Get
            If String.IsNullOrWhiteSpace(_credential) Then

                'Recupera a credencial do aplicativo
                Dim p As New BOParametro
                If Not p.CarregaAK1(eParametros.APP192FCMCredencial, Nothing, Nothing) OrElse String.IsNullOrWhiteSpace(p.ValorText) Then Throw New ApplicationException("Credencial do FCM não configurada!")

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
