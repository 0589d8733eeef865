Imports TeldeRex

''' <summary>
''' Daily tally of address-lookup searches: one row per calendar day, found through CarregaAK1 by
''' date. Pesquisas counts every search and PesquisasDW only those flagged DW.
''' </summary>
Public Class BOGeocoderContador

    Protected Friend _CodGC As Nullable(Of Integer)
    Protected Friend _Data As Nullable(Of DateTime)
    Protected Friend _Pesquisas As Nullable(Of Integer)
    Protected Friend _PesquisasDW As Nullable(Of Integer)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Properties"

    Public Property CodGC() As Nullable(Of Integer)
        Get
            Return _CodGC
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodGC = Value
        End Set
    End Property

    Public Property Data() As Nullable(Of DateTime)
        Get
            Return _Data
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            ' Only the date part is stored, so all calls on one day reach the same row. For
            ' example, 14:35 on a given day is kept as midnight of that day.
            If (Value.HasValue) Then
                _Data = Value.Value.Date
            Else
                _Data = Nothing
            End If
        End Set
    End Property

    Public Property Pesquisas() As Nullable(Of Integer)
        Get
            Return _Pesquisas
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            ' Nothing passes so the object can be cleared, but Salva rejects it. Only negative
            ' numbers are refused.
            If (Value.HasValue) Then
                If (Value.Value < 0) Then
                    Throw New ApplicationException(String.Format("Valor inválido para Pesquisas: {0}", Value.Value.ToString()))
                End If
            End If
            _Pesquisas = Value
        End Set
    End Property

    Public Property PesquisasDW() As Nullable(Of Integer)
        Get
            Return _PesquisasDW
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If (Value.HasValue) Then
                If (Value.Value < 0) Then
                    Throw New ApplicationException(String.Format("Valor inválido para PesquisasDW: {0}", Value.Value.ToString()))
                End If
            End If
            _PesquisasDW = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

#End Region

    Protected Sub ZeraObjeto()
        _CodGC = Nothing
        _Data = Nothing
        _Pesquisas = Nothing
        _PesquisasDW = Nothing
        _Tstamp = Nothing

    End Sub

    Public Function Carrega(ByVal CodGC As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGeocoderContador.Carrega(Me, CodGC, Trans)
    End Function

    Public Function CarregaAK1(ByVal Data As Date, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGeocoderContador.CarregaAK1(Me, Data, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Data, Pesquisas and PesquisasDW must all be set before saving. _RegistraPesquisa sets
        ' the counts to 0 when it creates a new day's row.
        If Not _Data.HasValue Then _
           Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmGEOCODER_CONTADORColDATA")))
        If Not _Pesquisas.HasValue Then _
           Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmGEOCODER_CONTADORColPESQUISAS")))
        If Not _PesquisasDW.HasValue Then _
           Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmGEOCODER_CONTADORColPESQUISAS_DW")))

        DBGeocoderContador.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The key and Tstamp must both be present. Either one missing gives the same not-yet-saved
        ' message.
        If Not _CodGC.HasValue Then _
           Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabGEOCODER_CONTADORSingular").ToLower))
        If Not _Tstamp.HasValue Then _
           Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabGEOCODER_CONTADORSingular").ToLower))

        DBGeocoderContador.Remove(Me, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroGeocoderContador, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGeocoderContador()
        Return DBGeocoderContador.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Incrementa o contador de pesquisas geocoder.
    ''' </summary>
    ''' <param name="DW">Se marcado como verdadeiro, conta tb a pesquisa como memória de cálculo do DW.</param>
    ''' <param name="Pesquisas">Se não informado, incrementa sempre a pesquisa do dia corrente. Enviar um valor somente para forçar uma contagem ou acerto.</param>
    ''' <param name="Trans">Transação</param>
    ''' <remarks>Durante a execução deste procedimento, antes de rodar, ele tenta carregar um contador que ainda não existe. Como provoca erro no banco, a transação inteira seria desfeita. Por isso, nesse ponto 
    ''' o contador não joga erro no SQL, mas subsistem erros na finalização do Contador. Para evitar que outros processos que estejam rodando durante a criação do contador não joguem erro, simplesmente verificamos
    ''' se de fato gerou erro, e caso a resposta seja positiva, rodamos novamente o registro de pesquisa. Assim, os erros não existem mais, e nenhuma operação externa é prejudicada.
    ''' </remarks>
    Public Shared Sub RegistraPesquisa(Optional ByVal DW As Boolean = False, Optional ByVal Pesquisas As Nullable(Of Integer) = Nothing, Optional ByVal Trans As Object = Nothing)
        ' If the first attempt fails it runs exactly once more. A second failure reaches the
        ' caller as the ApplicationException thrown by _RegistraPesquisa.
        Try
            _RegistraPesquisa(DW, Pesquisas, Trans)
        Catch ex As Exception
            _RegistraPesquisa(DW, Pesquisas, Trans)
        End Try
    End Sub

    Private Shared Sub _RegistraPesquisa(Optional ByVal DW As Boolean = False, Optional ByVal Pesquisas As Nullable(Of Integer) = Nothing, Optional ByVal Trans As Object = Nothing)
        ' Declared outside the Try so the Catch can tell whether this call owns the transaction.
        Dim bTransExterna As Boolean = Not (Trans Is Nothing)
        Try
            Dim ContadorAtual As New BOGeocoderContador
            Dim DataHoraBanco As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)

            ' A transaction passed in belongs to the caller, who commits or rolls it back.
            ' Otherwise one is opened on Producao and ended here. Trans is ByVal, so the caller's
            ' variable stays Nothing.
            If (Trans Is Nothing) Then
                bTransExterna = False
                Trans = DBControl.CriaTransacao(eDatabases.Producao)
            Else
                bTransExterna = True
            End If

            ' If no row exists yet for today, a new one starts at zero for both counts.
            If Not (ContadorAtual.CarregaAK1(DataHoraBanco.Date, Trans)) Then
                ContadorAtual = New BOGeocoderContador With {.Data = DataHoraBanco.Date, _
                                                             .Pesquisas = 0, _
                                                             .PesquisasDW = 0}
            End If


            ' A given value replaces the count instead of adding to it. For example, a stored 7
            ' becomes 8 with no value, or 20 with Pesquisas = 20.
            If (Pesquisas.HasValue) Then
                ContadorAtual.Pesquisas = Pesquisas
            Else
                ContadorAtual.Pesquisas = ContadorAtual.Pesquisas + 1
            End If

            ' DW always adds exactly one, even when Pesquisas was forced.
            If (DW) Then ContadorAtual.PesquisasDW = ContadorAtual.PesquisasDW + 1
            ContadorAtual.Salva(Trans)

            If Not (bTransExterna) Then
                DBControl.FinalizaTransacao(Trans, True)
            End If

        Catch ex As Exception
            ' If the failure happened before a transaction was created, Trans is still Nothing and
            ' there is nothing to roll back.
            If Not (bTransExterna) And Not (Trans Is Nothing) Then
                DBControl.FinalizaTransacao(Trans, False)
            End If
            ' The original error is kept as the inner exception.
            Throw New ApplicationException("Não foi possível incrementar o contador de pesquisas", ex)
        End Try
    End Sub

End Class
