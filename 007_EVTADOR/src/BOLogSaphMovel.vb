' Holds one log row with device, team and command data plus click and send timestamps, and passes
' loading, saving, removal and bulk purging to DBLogSaphMovel. The setters of the three string
' fields enforce maximum lengths, and Salva and Remove check required keys before they delegate.
' The Chamado property loads the linked BOChamado from CodChamado on demand and caches it in
' _refCodChamado. Carrega clears that cache so the next read reloads it. ApagaLogs purges old rows
' in batches: it first moves a code mark forward while counting, then removes rows using the same
' filters.
Imports TeldeRex

Public Class BOLogSaphMovel
       
   Protected Friend _AparelhoId As String
   
   Protected Friend _Cod As Integer?
                                                 
   Protected Friend _CodChamado As Integer?
   ''' <summary>
   ''' Cached BOChamado for CodChamado; Chamado fills it on demand, and Carrega and ZeraObjeto set
   ''' it back to Nothing.
   ''' </summary>
   Protected Friend _refCodChamado As BOChamado
                                                 
   Protected Friend _CodComando As Integer?
                 
                                                  
   Protected Friend _DataClique As DateTime?
                                           
   Protected Friend _DataCliqueDevice As DateTime?
                                           
   Protected Friend _DataEnvio As DateTime?
                                           
   Protected Friend _DataEnvioDevice As DateTime?
                                                 
   Protected Friend _EquipeId As String
   
   Protected Friend _TrueId As String
   
   ' Constructor
   Public Sub New()
   End Sub 
   
   Public Property AparelhoId As String
      Get
         Return _AparelhoId
      End Get
      Set(value As String)
         ' Reads value.Length, so the setter expects a string rather than Nothing; 100 characters
         ' pass and 101 throw.
         If value.Length > 100 Then
            Throw New ApplicationException($"AparelhoId só pode aceitar valores de até 100 caracteres. O valor '{value}' não é válido.")
         End If
         _AparelhoId = value
      End Set
   End Property
   
   Public Property Cod As Integer?
      Get
         Return _Cod
      End Get
      Set(value As Integer?)
         _Cod = value
      End Set
   End Property
   
   Public Property CodChamado As Integer?
      Get
         Return _CodChamado
      End Get
      Set(value As Integer?)
         _CodChamado = value
      End Set
   End Property
   
   Public ReadOnly Property Chamado As BOChamado
      Get
         ' bCarrega ends True when the cache is missing, the code is absent, the cached object has
         ' no code, or its code differs; for example, if CodChamado changes from 5 to 7 while the
         ' cache holds 5, Carrega(7) runs on the same instance.
         Dim bCarrega As Boolean = False
         
         If _refCodChamado Is Nothing Then
            _refCodChamado = New BOChamado()
            bCarrega = True
         End If
         
         If Not bCarrega Then
            If Not _CodChamado.HasValue Then
               bCarrega = True
            End If
         End If
         
         If Not bCarrega Then
            If Not _refCodChamado.CodChamado.HasValue Then
               bCarrega = True
            End If
         End If
         
         If Not bCarrega Then
            If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
               bCarrega = True
            End If
         End If
         
         ' With no CodChamado the cache becomes an empty BOChamado rather than Nothing, so every
         ' path returns an object; the Boolean result of Carrega is not checked here.
         If bCarrega Then
            If Not _CodChamado.HasValue Then
               _refCodChamado = New BOChamado
            Else
               _refCodChamado.Carrega(_CodChamado.Value)
            End If
         End If
         
         Return _refCodChamado
      End Get
   End Property
  
   Public Property CodComando As Integer?
      Get
         Return _CodComando
      End Get
      Set(value As Integer?)
         _CodComando = value
      End Set
   End Property
   
   Public Property DataClique As DateTime?
      Get
         Return _DataClique
      End Get
      Set(value As DateTime?)
         _DataClique = value
      End Set
   End Property
   
   Public Property DataCliqueDevice As DateTime?
      Get
         Return _DataCliqueDevice
      End Get
      Set(value As DateTime?)
         _DataCliqueDevice = value
      End Set
   End Property
   
   Public Property DataEnvio As DateTime?
      Get
         Return _DataEnvio
      End Get
      Set(value As DateTime?)
         _DataEnvio = value
      End Set
   End Property
   
   Public Property DataEnvioDevice As DateTime?
      Get
         Return _DataEnvioDevice
      End Get
      Set(value As DateTime?)
         _DataEnvioDevice = value
      End Set
   End Property
   
   Public Property EquipeId As String
      Get
         Return _EquipeId
      End Get
      Set(value As String)
         ' Same pattern as AparelhoId, with a 50-character limit; TrueId below allows 128.
         If value.Length > 50 Then
            Throw New ApplicationException($"EquipeId só pode aceitar valores de até 50 caracteres. O valor '{value}' não é válido.")
         End If
         _EquipeId = value
      End Set
   End Property
   
   Public Property TrueId As String
      Get
         Return _TrueId
      End Get
      Set(value As String)
         If value.Length > 128 Then
            Throw New ApplicationException($"TrueId só pode aceitar valores de até 128 caracteres. O valor '{value}' não é válido.")
         End If
         _TrueId = value
      End Set
   End Property
   
   Protected Sub ZeraObjeto()
      
      ' Strings are reset to String.Empty and nullable fields to Nothing; clearing _refCodChamado
      ' makes Chamado reload on its next read.
      _AparelhoId = String.Empty 
      _Cod = Nothing
      _CodChamado = Nothing
      _refCodChamado = Nothing
      _CodComando = Nothing
      _DataClique = Nothing
      _DataCliqueDevice = Nothing
      _DataEnvio = Nothing
      _DataEnvioDevice = Nothing
      _EquipeId = String.Empty 
      _TrueId = String.Empty 
      
   End Sub 

   Public Function Carrega(Cod As Integer, Optional Trans As Object = Nothing) As Boolean
        
      Carrega = DBLogSaphMovel.Carrega(Me, Cod, Trans)
      
      ' Dropping the cached BOChamado after loading makes the next Chamado read fetch the record
      ' for the newly loaded CodChamado.
      _refCodChamado = Nothing 
      
   End Function
   
   ''' <summary>
   ''' Passes the filter, record limit and optional transaction straight to the data layer;
   ''' CarregaDT below takes the same arguments but returns a DataTable.
   ''' </summary>
   Public Shared Function CarregaArray(Filtro As FiltroLogSaphMovel, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOLogSaphMovel()
   
      CarregaArray = DBLogSaphMovel.CarregaArray(Filtro, nMaxReg, Trans)
      
   End Function

   Public Shared Function CarregaDT(Filtro As FiltroLogSaphMovel, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
      
      CarregaDT = DBLogSaphMovel.CarregaDT(Filtro, nMaxReg, Trans)
      
   End Function
   
   Public Sub Salva(Optional Trans As Object = Nothing)
          
      ' CodComando is the only field Salva checks; every other field may be Nothing or empty when
      ' saved.
      If Not _CodComando.HasValue Then
         Throw New ApplicationException("Cod Comando: Campo obrigatório não preenchido.")
      End If
      
      DBLogSaphMovel.Salva(Me, Trans)
 
   End Sub

   Public Sub Remove(Optional Trans As Object = Nothing)
              
      ' A missing Cod means the row was never stored, so there is nothing to delete.
      If Not _Cod.HasValue Then
         Throw New ApplicationException("Este logsaphmovel ainda não foi salvo no banco de dados para poder ser removido.")
      End If
      
      DBLogSaphMovel.Remove(Me, Trans)
      
   End Sub

   Public Shared Function ApagaLogs(DiasMantidos As Integer, MaxRegistrosRemovidos As Integer) As Integer
     
      Try
         Dim NumRegRemover As Integer
         Dim Menor As Integer? = Nothing
         Dim Maior As Integer? = Nothing
         
         ' If Menor is still Nothing after MenorMaior, the whole block is skipped and the function
         ' returns 0.
         Call DBLogSaphMovel.MenorMaior(Menor, Maior)
         
         ' The date cutoff is DiasMantidos days before BOMisc.DataHoraAtual; DiasMantidos = 7 puts
         ' it one week back.
         Dim dtFim As Date = BOMisc.DataHoraAtual.AddDays( -DiasMantidos)
         
         If Menor.HasValue Then
            Dim CodMarca As Integer? 
            NumRegRemover = 0
            CodMarca = Nothing 
            
            ' The mark starts at Menor + Max - 1 and then moves forward by Max \ 2 until the two
            ' counts reach Max \ 2 or the mark passes Maior. Example: Menor 1000, Maior 5000, Max
            ' 200 gives 1199, then 1299; if the counts at 1299 total 150, the loop stops there.
            ' With Max below 2, Max \ 2 is 0, the loop never runs and CodMarca stays Nothing.
            Do While (Not CodMarca.HasValue OrElse CodMarca < Maior) AndAlso NumRegRemover < MaxRegistrosRemovidos \ 2
               
               If CodMarca.HasValue Then
                  CodMarca = CodMarca.Value + MaxRegistrosRemovidos \ 2
               Else
                  CodMarca = Menor.Value + MaxRegistrosRemovidos - 1
               End If
               
               NumRegRemover = DBLogSaphMovel.Conta ( New FiltroLogSaphMovel  With {.CodF = CodMarca, .DataEnvioF = dtFim} )
               ' The total adds rows that match the date filter to rows with CodComando 100, and
               ' both counts use the same CodF mark.
               NumRegRemover = NumRegRemover + DBLogSaphMovel.Conta ( New FiltroLogSaphMovel  With {.CodF = CodMarca, .CodComando = 100} )
            Loop
            
            ' If the last probe overshot, the mark moves back by the excess: counts totalling 260
            ' with Max 200 at mark 1299 give 1239.
            If NumRegRemover > MaxRegistrosRemovidos Then
               CodMarca = CodMarca - ( NumRegRemover - MaxRegistrosRemovidos)
            End If
            
            ' Removal reuses the filters of the final count, and the return value is the sum
            ' reported by both removal calls.
            NumRegRemover = DBLogSaphMovel.RemoveComFiltro ( New FiltroLogSaphMovel  With {.CodF = CodMarca, .DataEnvioF = dtFim} )
            NumRegRemover = NumRegRemover + DBLogSaphMovel.RemoveComFiltro ( New FiltroLogSaphMovel  With {.CodF = CodMarca, .CodComando = 100} )
         End If
         
         Return NumRegRemover
         
      Catch ex As Exception
         ' The rethrow keeps the original exception and its stack trace unchanged.
         Throw
      End Try
      
   End Function

End Class
