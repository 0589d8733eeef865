' Holds one appropriation record (code, date, situation and Tstamp) and delegates storage work to
' DBContaApropriacao, passing itself in. Carrega and CarregaArray store a Clona snapshot in
' _clone, and GeraLog and SalvaLog compare against it to log only the fields that changed. Salva
' checks required fields first, Remove accepts only open appropriations that have a key, and
' GeraAquivoTISS checks the target path before handing off.
Option Explicit On
Option Strict On

Imports System.Text
Public Class BOContaApropriacao

#Region "Variáveis internas"
    Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
    ''' <summary>
    ''' Snapshot of the last loaded state for differential logging; unlike BOConta's it is
    ''' Protected, not Protected Friend.
    ''' </summary>
    Protected _clone As BOContaApropriacao
    Protected Friend _CodApropriacao As Int32?
    Protected Friend _Data As Date?
    Protected Friend _Situacao As Int32?
    Protected Friend _Tstamp As Int32?
#End Region

#Region "Propriedades"
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodApropriacao() As Int32?
        Get
            Return _CodApropriacao
        End Get
        Set(ByVal Value As Int32?)
            _CodApropriacao = Value

        End Set
    End Property


    Public Property Data() As Date?
        Get
            Return _Data
        End Get
        Set(ByVal Value As Date?)
            _Data = Value

        End Set
    End Property

    Public Property Situacao() As Int32?
        Get
            Return _Situacao
        End Get
        Set(ByVal Value As Int32?)
            _Situacao = Value

        End Set
    End Property

    Public Property Tstamp() As Int32?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Int32?)
            _Tstamp = Value

        End Set
    End Property
#End Region

#Region "Métodos"
    Protected Sub ZeraObjeto()
        _CodApropriacao = Nothing
        _Data = Nothing
        _Situacao = Nothing
        _Tstamp = Nothing
        _clone = Nothing
    End Sub


    ''' <summary>
    ''' On success the loaded fields are snapshotted; on failure the snapshot is cleared so the next
    ''' SalvaLog writes a full log.
    ''' </summary>
    Public Function Carrega(ByVal CodApropriacao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bResultado As Boolean
        bResultado = DBContaApropriacao.Carrega(Me, CodApropriacao, Trans)

        If bResultado Then
            _clone = Clona()
            Return bResultado
        Else
            _clone = Nothing
            Return bResultado
        End If
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroContaApropriacao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOContaApropriacao()
        Dim oResultado As BOContaApropriacao()
        oResultado = DBContaApropriacao.CarregaArray(Filtro, nMaxReg, Trans)
        ' A Nothing result passes through; otherwise each element gets its own snapshot.
        If Not oResultado Is Nothing Then
            For ContResultado As Int32 = 0 To oResultado.Length - 1
                oResultado(ContResultado)._clone = oResultado(ContResultado).Clona
            Next
        End If
        Return oResultado
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroContaApropriacao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBContaApropriacao.CarregaDT(Filtro, nMaxReg, Trans)
    End Function


    Public Shared Function CalculaTotal(ByVal Filtro As FiltroContaApropriacao, Optional ByVal Trans As Object = Nothing) As Decimal
        Return DBContaApropriacao.CalculaTotal(Filtro, Trans)
    End Function


    ''' <summary>
    ''' UseDB defaults to DataWarehouse and is passed on to the data layer together with an empty
    ''' exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroContaApropriacao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse)
        DBContaApropriacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub


    Public Sub Salva(ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
        ' Data and Situacao are required; CodApropriacao may still be empty here.
        If Not _Data.HasValue Then Throw New ApplicationException("Data: Campo obrigatório não preenchido.")
        If Not _Situacao.HasValue Then Throw New ApplicationException("Situacao: Campo obrigatório não preenchido.")

        DBContaApropriacao.Salva(Me, oLog, Trans)
    End Sub

    Public Sub Remove(ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
        ' The situation is checked first: only a Situacao equal to eSituacaoApropriacao.Aberto
        ' passes, and then both the key and Tstamp must be set.
        If Not _Situacao.HasValue OrElse _Situacao.Value <> eSituacaoApropriacao.Aberto Then
            Throw New ApplicationException("Esta apropriação ainda não está aberta e portanto não poder ser removida.")
        End If

        If Not _CodApropriacao.HasValue Then
            Throw New ApplicationException("Esta contaapropriacao ainda não foi salva no banco de dados para poder ser removida.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Esta contaapropriacao ainda não foi salva no banco de dados para poder ser removida.")
        End If

        DBContaApropriacao.Remove(Me, oLog, Trans)
    End Sub

    Public Function Clona() As BOContaApropriacao
        ' Copies the fields and the current _clone reference into a new object.
        Clona = New BOContaApropriacao
        With Clona
            ._clone = _clone
            ._CodApropriacao = _CodApropriacao
            ._Data = _Data
            ._Situacao = _Situacao
            ._Tstamp = _Tstamp

        End With
    End Function

    Public Function GeraLog(ByVal Diferencial As Boolean) As String
        Dim oSB As New StringBuilder
        ' Without a snapshot, differential mode falls back to a full log headed by a notice line.
        If Diferencial And _clone Is Nothing Then
            oSB.Append("Estado anterior do registro não encontrado. Criando um log completo.")
            Diferencial = False
        End If

        If Not Diferencial OrElse BOMisc.Mudou(_CodApropriacao, _clone._CodApropriacao) Then oSB.AppendFormat("COD_APROPRIACAO: {1}{0}", vbCrLf, BOMisc.ValorToString(_CodApropriacao))
        If Not Diferencial OrElse BOMisc.Mudou(_Data, _clone._Data) Then oSB.AppendFormat("DATA: {1}{0}", vbCrLf, BOMisc.ValorToString(_Data, BOMisc.eFormatoData.Data))
        ' Situacao is logged as text through BOSituacaoApropriacao and read with .Value, so it
        ' must be set whenever this line runs; Salva requires it. Tstamp is not logged.
        If Not Diferencial OrElse BOMisc.Mudou(_Situacao, _clone._Situacao) Then oSB.AppendFormat("SITUACAO: {1}{0}", vbCrLf, BOSituacaoApropriacao.Valor2Texto(CType(_Situacao.Value, eSituacaoApropriacao)))


        Return oSB.ToString()
    End Function

    Public Sub SalvaLog(ByVal oLogInfo As BOLogInfo, ByVal Tudo As Boolean, ByVal Trans As Object)
        Try
            Dim oLogOperacaoCM As BOLogOperacao
            oLogOperacaoCM = New BOLogOperacao
            oLogOperacaoCM.Operacao = oLogInfo.Operacao
            oLogOperacaoCM.Pk = CodApropriacao
            oLogOperacaoCM.Objeto = eObjeto.Apropriacao
            oLogOperacaoCM.CodUsuario = oLogInfo.CodUsuario

            ' Full log when there is no snapshot or Tudo is set; otherwise it is differential only
            ' if the snapshot had a CodApropriacao.
            If _clone Is Nothing Or Tudo Then
                oLogOperacaoCM.Texto = GeraLog(False)
            Else
                oLogOperacaoCM.Texto = GeraLog(_clone.CodApropriacao.HasValue)
            End If

            ' Empty text means nothing changed, so no log row is saved.
            If oLogOperacaoCM.Texto <> String.Empty Then
                oLogOperacaoCM.Salva(Trans)
            End If

            oLogOperacaoCM = Nothing

        Catch oExcept As Exception
            Throw New ApplicationException("Problemas na geração do log.", oExcept)
        End Try

    End Sub

    Public Shared Function GeraAquivoTISS(ByVal sPath As String, ByVal CodApropriacao As Long, Optional ByRef sConteudoXML As String = "") As Boolean
        ' An empty or Nothing path is rejected. sConteudoXML is ByRef, so the data layer can hand
        ' a value back through it, and no transaction is passed.
        If String.IsNullOrEmpty(sPath) Then Throw New ApplicationException("O path para gravaçao do arquivo não pode ser nulo.")

        Return DBContaApropriacao.GeraAquivoTISS(sPath, CodApropriacao, Nothing, sConteudoXML)
    End Function
#End Region

End Class
