''' <summary>
''' Specializes FcmHelperBase for the PCR instance, forwarding the computer name to the base
''' constructor. Credential reads PCRFCMCredencial on first use, failing with ApplicationException
''' if it cannot be loaded or is blank, decrypts it and stores it in _credential. Decryption
''' failures surface as a separate ApplicationException; a blank cached value is refetched.
''' </summary>
Public Class FcmHelperPCR
   Inherits FcmHelperBase

   Public Sub New(ComputerName As String)
      MyBase.New(ComputerName)
   End Sub

   Public Overrides ReadOnly Property InstanceName As String
      Get
         Return "PCR"
      End Get
   End Property

   Public Overrides ReadOnly Property Credential As String
      Get
         If String.IsNullOrWhiteSpace(_credential) Then

            'Recupera a credencial do aplicativo
            Dim p As New BOParametro
            If Not p.CarregaAK1(eParametros.PCRFCMCredencial, Nothing, Nothing) OrElse String.IsNullOrWhiteSpace(p.ValorText) Then Throw New ApplicationException("Credencial do FCM não configurada!")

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
