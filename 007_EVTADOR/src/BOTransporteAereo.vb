' Represents one air transport record. The properties enforce length limits on Nome and Telefone
' as values are set. The methods check required fields and then hand the object itself to
' DBTransporteAereo to load, save or remove it. Instance loaders fill this object, while the
' shared list loaders pass the caller's list and filter straight through. Remove runs only when
' both CodTranspAereo and Tstamp hold values.
Imports System.Collections.Generic

Public Class BOTransporteAereo

	''' <summary>
	''' CurrentDB only reads and writes this field. None of the methods shown pass it on: the list
	''' loaders take their own UseDB argument or use Producao.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Public Property CurrentDB As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Public Property Ativo() As System.Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(value As System.Nullable(Of Boolean))
			_Ativo = value
		End Set
	End Property

    Protected Friend _CodTranspAereo As System.Nullable(Of Integer)
    Public Property CodTranspAereo() As System.Nullable(Of Integer)
		Get
			Return _CodTranspAereo
		End Get
        Set(value As System.Nullable(Of Integer))
            _CodTranspAereo = value
        End Set
	End Property

    Protected Friend _Nome As String
    Public Property Nome() As String
		Get
			Return _Nome
		End Get
        Set(value As String)
            ' Up to 55 characters are accepted, so a 56-character name throws. Assigning Nothing
            ' fails at value.Length before this check runs.
            If value.Length > 55 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTransportesAereosColNOME"), "55", value))
            End If
            _Nome = value
        End Set
	End Property

    Protected Friend _Telefone As String
    Public Property Telefone() As String
		Get
			Return _Telefone
		End Get
        Set(value As String)
            ' The limit is 12 characters, so a 13-character number throws the localized size
            ' message.
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmTransportesAereosColTELEFONE"), "12", value))
            End If
            _Telefone = value
        End Set
	End Property

    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Public Property Tstamp() As System.Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As System.Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property

	''' <summary>
	''' Strings are reset to String.Empty rather than Nothing, so after a reset Salva rejects Nome
	''' and Telefone as unfilled.
	''' </summary>
	Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodTranspAereo = Nothing
        _Nome = String.Empty
        _Telefone = String.Empty
        _Tstamp = Nothing
	End Sub

    Public Function Carrega(ByVal [CodTranspAereo] As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTransporteAereo.Carrega(Me, [CodTranspAereo], Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTransporteAereo.CarregaAK1(Me, FiltroNome, Trans)
    End Function

	Public Shared Sub CarregaListaAK1(ByVal oList As Object, Filtro As FiltroTransporteAereo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Passing Nothing as the exception list makes this the plain form of the exception-aware
        ' loader. An nMaxReg of 0 is forwarded unchanged.
        DBTransporteAereo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTransporteAereo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Unlike CarregaListaAK1, this overload offers no database choice and always targets
        ' Producao.
        DBTransporteAereo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' VB string equality treats Nothing as equal to String.Empty, so an unset name also fails
        ' here. Checks run Nome, Telefone, Ativo, and only the first missing field is reported.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTransportesAereosColNOME")))
        End If
        If _Telefone = String.Empty Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTransportesAereosColTELEFONE")))
        End If
        ' Ativo must be explicitly True or False before saving.
        If _Ativo Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmTransportesAereosColATIVO")))
        End If

        DBTransporteAereo.Salva(Me, Trans)
	End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both guards raise the same message, so the caller cannot tell whether the code or the
        ' timestamp was missing.
        If _CodTranspAereo Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabTRANSPORTES_AEREOSSingular").ToLower))
        End If
        If _Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabTRANSPORTES_AEREOSSingular").ToLower))
        End If
        DBTransporteAereo.Remove(Me, Trans)
    End Sub

End Class
