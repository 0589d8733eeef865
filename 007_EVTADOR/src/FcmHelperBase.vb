' Supplies the proxy settings an IFcmHelper exposes and reads each one from station parameters on
' first use. Each proxy property first looks up the parameter stored for the computer name given
' to the constructor. If there is none it falls back to the entry with an empty name, then keeps
' the result for the life of the instance. Subclasses supply InstanceName and Credential.
Imports SAPHPBO.DBControl
Imports System.Data.SqlClient
Imports FcmV1

Public MustInherit Class FcmHelperBase
	Implements IFcmHelper

	Public MustOverride ReadOnly Property InstanceName As String Implements FcmV1.IFcmHelper.InstanceName

	Private _domain As String
	Public ReadOnly Property Domain As String Implements FcmV1.IFcmHelper.Domain
		Get
			' A Static local in an instance property is kept per object, so each helper queries
			' this parameter once. If neither lookup finds a row, _domain stays Nothing and is not
			' looked up again.
			Static blnJaCarregado As Boolean = False
			If Not blnJaCarregado Then
				Dim boParam As New BOParametroEstacao()
				' The value for this station wins; the empty-name entry serves as the default for
				' any station without its own.
				If boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyDominio, _computerName, Nothing) Then
					_domain = boParam.ValorString
				ElseIf boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyDominio, String.Empty, Nothing) Then
					_domain = boParam.ValorString
				End If
				blnJaCarregado = True
			End If
			Return _domain
		End Get
	End Property

	Private _user As String
	Public ReadOnly Property User As String Implements FcmV1.IFcmHelper.User
		Get
			Static blnJaCarregado As Boolean = False
			If Not blnJaCarregado Then
				Dim boParam As New BOParametroEstacao
				If boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyUsuario, _computerName, Nothing) Then
					_user = boParam.ValorString
				ElseIf boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyUsuario, String.Empty, Nothing) Then
					_user = boParam.ValorString
				End If
				blnJaCarregado = True
			End If
			Return _user
		End Get
	End Property

	Private _password As String
	Public ReadOnly Property Password As String Implements FcmV1.IFcmHelper.Password
		Get
			Static blnJaCarregado As Boolean = False
			If Not blnJaCarregado Then
				Dim boParam As New BOParametroEstacao
				If boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxySenha, _computerName, Nothing) Then
					_password = boParam.ValorString
				ElseIf boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxySenha, String.Empty, Nothing) Then
					_password = boParam.ValorString
				End If
				blnJaCarregado = True
			End If
			Return _password
		End Get
	End Property

	Private _proxyUri As String
	Public ReadOnly Property ProxyUri As String Implements FcmV1.IFcmHelper.ProxyUri
		Get
			Static blnJaCarregado As Boolean = False
			If Not blnJaCarregado Then
				Dim boParam As New BOParametroEstacao
				If boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyServidor, _computerName, Nothing) Then
					_proxyUri = boParam.ValorString
				ElseIf boParam.CarregaAK1(BOParametroEstacao.eParametrosEstacao.ProxyServidor, String.Empty, Nothing) Then
					_proxyUri = boParam.ValorString
				End If
				blnJaCarregado = True
			End If
			Return _proxyUri
		End Get
	End Property

	Public ReadOnly Property IsProxyConfigured As Boolean Implements FcmV1.IFcmHelper.IsProxyConfigured
		Get
			' Reading ProxyUri here triggers its one-time load; Nothing, empty and whitespace all
			' count as no proxy.
			Return Not String.IsNullOrWhiteSpace(ProxyUri)
		End Get
	End Property

	' Decrypted credential kept by each helper's Credential property.
	Protected _credential As String
	Public MustOverride ReadOnly Property Credential As String Implements FcmV1.IFcmHelper.Credential

	Private _computerName As String
	''' <summary>
	''' The name is stored before any property can be read, because it is the first key each proxy
	''' lookup tries.
	''' </summary>
	Public Sub New(computerName As String)
		_computerName = computerName
	End Sub

End Class
