' Represents a reason for keeping regulation, with a code, a name and a timestamp, and forwards
' loads, lists, saves and removals to DBMotivoManterRegulacao. Codes of zero or below mark special
' reasons that Salva and Remove refuse to change. CarregaListaAK1Cache keeps one shared list of
' items per database. It checks for changes at most every 15 minutes and rebuilds the list only
' when the data layer reports a changed maximum timestamp or row count.
Imports SyleNia
Imports TeldeRex

<Serializable()> _
Public Class BOMotivoManterRegulacao
   ''' <summary>
   ''' Defaults to Producao; CurrentDB reads and writes this field.
   ''' </summary>
   Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
   Public Property CurrentDB As eDatabases
      Set(value As eDatabases)
         _DefaultDB = value
      End Set
      Get
         Return _DefaultDB
      End Get
   End Property
   
   Protected Friend _CodMotMReg As Integer?
   Protected Friend _Nome As String
   Protected Friend _Tstamp As Integer?
   
   ''' <summary>
   ''' Refresh interval in seconds, 15 * 60 = 900, compared with TotalSeconds in
   ''' CarregaListaAK1Cache.
   ''' </summary>
   Private Const cCacheListaTempoMinimoRefresh As Integer = 15 * 60 ' 15min
   
   ' Constructor
   Public Sub New()
   End Sub 
   
   Public Property CodMotMReg As Integer?
      Get
         Return _CodMotMReg
      End Get
      Set(value As Integer?)
         _CodMotMReg = value
      End Set
   End Property
   
   Public Property Nome As String
      Get
         Return _Nome
      End Get
      Set(value As String)
         ' Reads value.Length, so the setter expects a string rather than Nothing; names of up to
         ' 50 characters pass.
         If value.Length > 50 Then
            Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmMotivosManterRegulacaoColNOME"), "30", value))
         End If
         _Nome = value
      End Set
   End Property
   
   Public Property Tstamp As Integer?
      Get
         Return _Tstamp
      End Get
      Set(value As Integer?)
         _Tstamp = value
      End Set
   End Property
   
   Protected Sub ZeraObjeto()
      
      _CodMotMReg = Nothing
      _Nome = String.Empty 
      _Tstamp = Nothing
      
   End Sub

   Public Function Carrega(CodMotMReg As Integer, Optional Trans As Object = Nothing) As Boolean
   
      Carrega = DBMotivoManterRegulacao.Carrega(Me, CodMotMReg, Trans)
      
   End Function

   Public Function CarregaAK1(FiltroNome As String, Optional Trans As Object = Nothing) As Boolean
      
      CarregaAK1 = DBMotivoManterRegulacao.CarregaAK1(Me, FiltroNome, Trans)
   
   End Function
    
   Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroMotivoManterRegulacao, _
                                     Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing, _
                                     Optional UseDB As eDatabases = eDatabases.Producao)
      ' Works like the exception-list variant with no exclusions, but this one uses the UseDB
      ' argument.
      DBMotivoManterRegulacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, _
                                                     nMaxReg, Trans, UseDB)   
   End Sub
   
   Public Shared Sub CarregaListaAK1Cache(oList As Object, 
                                          Optional UseDB As eDatabases = eDatabases.Producao)
      
      Dim InfoDados As CacheInfoDados
      
      ' Static locals in a Shared method last for the life of the process and are shared by all
      ' callers; the lock serializes both reading and rebuilding the cache for each database.
      Static cacheCarregaLista As New Dictionary(Of eDatabases, CacheListItemInfo)
      Static Lockeador As New Object
      
      Try
         
         SyncLock Lockeador
            Dim LocalCache As CacheListItemInfo
            Dim dtTemp As DateTime = BOMisc.DataHoraAtual
            
            If cacheCarregaLista.ContainsKey(UseDB) Then
               LocalCache = cacheCarregaLista.Item(UseDB)
            Else
               LocalCache = New CacheListItemInfo
            End If
            
            ' OrElse keeps Item(UseDB) from running on a first call, where the key is absent and
            ' oaItems is Nothing. Example: a check at 10:00 followed by a call at 10:10 is 600
            ' seconds, under 900, so the cached items are reused without a query.
            If LocalCache.oaItems Is Nothing OrElse dtTemp.Subtract(cacheCarregaLista.Item(UseDB).dtUltimaChecagem).TotalSeconds > cCacheListaTempoMinimoRefresh Then
               'Antes de qualquer processamento, altera a hora da última checagem, assim outra thread não vai entrar nesse processamento.
               LocalCache.dtUltimaChecagem = dtTemp
               
               Call DBMotivoManterRegulacao.InfoDados(InfoDados,  UseDB := UseDB)
               ' A rebuild happens on first load, when the maximum timestamp has changed, or when
               ' the row count differs from the cached item count; otherwise the old items stay
               ' and only the check time moves forward.
               If LocalCache.oaItems Is Nothing OrElse BOMisc.Mudou(InfoDados.nMaxTS, LocalCache.nMaxTS) OrElse BOMisc.Mudou(InfoDados.nConta, LocalCache.oaItems.Length) Then
                  Dim ao As New ArrayList
                  Dim liAux As New ListItem
                  ' A temporary combo box is filled by the data layer, and its items are copied
                  ' into a ListItem array that becomes the cached copy.
                  Dim cbTemp As New Global.SyleNia.TComboBox
                  
                  Call DBMotivoManterRegulacao.CarregaListaAK1Excecao(cbTemp,  UseDB := UseDB)
                  For Each liAux In cbTemp.Items
                     ao.Add(liAux)
                  Next
                  
                  LocalCache.oaItems = ao.ToArray(GetType(ListItem))
                  LocalCache.nMaxTS = InfoDados.nMaxTS
                  LocalCache.dtUltimaChecagem = dtTemp
               End If
            End If
            
            ' Each caller's list is cleared and refilled from the cached array; the dictionary
            ' entry is added only after the first build succeeds.
            oList.Items.Clear
            oList.Items.AddRange(LocalCache.oaItems)
            If cacheCarregaLista.ContainsKey(UseDB) = False Then
               cacheCarregaLista.Add(UseDB, LocalCache)
            End If
            
         End SyncLock
         
      Catch ex As Exception
         ' Any failure, including one from the data layer, is wrapped with the original kept as
         ' InnerException.
         Throw New ApplicationException("Erro ao carregar o cache da lista de motivos de manter regulação.", ex)
      End Try

   End Sub


   Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroMotivoManterRegulacao, oExceptionList As Object, _
                        Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
      ' Always queries Producao, unlike CarregaListaAK1, which takes UseDB.
      DBMotivoManterRegulacao.CarregaListaAK1Excecao( oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
   End Sub
    
   Public Shared Function CarregaArray(Filtro As FiltroMotivoManterRegulacao, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing, _
                                       Optional UseDB As eDatabases = eDatabases.Producao) As BOMotivoManterRegulacao()
   
      CarregaArray = DBMotivoManterRegulacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
      
   End Function
   
   Public Sub Salva(Optional Trans As Object = Nothing)
   
      ' A new reason with no code may be saved, but an existing code of 0 or below is rejected.
      ' Comparing _Nome with String.Empty also matches Nothing under VB string equality, so a
      ' missing name is rejected as well.
      If Me.CodMotMReg.HasValue AndAlso Me.CodMotMReg.Value <= 0 Then
         Throw New ApplicationException("Motivos especiais não podem ser alterados ou removidos.")
      End If
      
      If _Nome = String.Empty Then
         Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmMotivosManterRegulacaoColNOME")))
      End If
      
      DBMotivoManterRegulacao.Salva(Me, Trans)
      
   End Sub

   Public Sub Remove(Optional Trans As Object = Nothing)
   
      If Not _CodMotMReg.HasValue Then
         Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular").ToLower))
      End If
      
      If _CodMotMReg.Value <= 0 Then
         Throw New ApplicationException("Motivos especiais não podem ser alterados ou removidos.")
      End If
      
      ' Removal needs a code above zero and a stored Tstamp; a code with no timestamp gets the
      ' same not-yet-saved message.
      If Not _Tstamp.HasValue Then
         Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabMOTIVOS_MANTER_REGULACAOSingular").ToLower))
      End If
      
      DBMotivoManterRegulacao.Remove(Me, Trans)
      
   End Sub

End Class
