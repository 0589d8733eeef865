' Represents one access-log entry (user, time, workstation, note, operation code, timestamp) and
' forwards loading, saving, removal and reports to DBAcesso. The related BOUsuario is loaded
' lazily and cached until Carrega clears it. RegistraAcesso is the shared entry point that builds,
' validates and saves an entry in one call. When CodChamado is given, it also saves an observation
' through BOObservacao with the same transaction object.
Imports TeldeRex

#If Not HideSAPH Then
Public Class BOAcesso

   Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

   Protected Friend _CodAcesso As Integer?
   Protected Friend _CodUsuario As Integer?
   Protected Friend _refCodUsuario As BOUsuario
   Protected Friend _DataHora As Date?
   Protected Friend _Estacao As String
   Protected Friend _Obs As String
   Protected Friend _Operacao As Integer?
   Protected Friend _Tstamp As Integer?
   Public SaveAs As Boolean = False

#Region "Properties"

   Public Property CurrentDB() As eDatabases
      Get
         Return _DefaultDB
      End Get
      Set(ByVal Value As eDatabases)
         _DefaultDB = Value
      End Set
   End Property


   Public Property CodAcesso() As Integer?
      Get
         Return _CodAcesso
      End Get
      Set(ByVal Value As Integer?)
         _CodAcesso = Value
      End Set
   End Property


   Public Property CodUsuario() As Integer?
      Get
         Return _CodUsuario
      End Get
      Set(ByVal Value As Integer?)
         _CodUsuario = Value
      End Set
   End Property
   ''' <summary>
   ''' Follows the same lazy rule as the other related objects. The cached user is reused only while
   ''' both codes are set and equal. Otherwise it is reloaded, or replaced by an empty BOUsuario
   ''' when _CodUsuario is empty.
   ''' </summary>
   Public ReadOnly Property Usuario() As BOUsuario
      Get
         Dim bDeveCarregarObj As Boolean = False

         If _refCodUsuario Is Nothing Then
            _refCodUsuario = New BOUsuario
            _refCodUsuario.CurrentDB = _DefaultDB
            bDeveCarregarObj = True
         End If

         If bDeveCarregarObj = False And Not _CodUsuario.HasValue Then bDeveCarregarObj = True
         If bDeveCarregarObj = False And Not _refCodUsuario.CodUsuario.HasValue Then bDeveCarregarObj = True

         If bDeveCarregarObj = False Then If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bDeveCarregarObj = True

         If bDeveCarregarObj Then
            If Not _CodUsuario.HasValue Then
               _refCodUsuario = New BOUsuario
               _refCodUsuario.CurrentDB = _DefaultDB
            Else
               _refCodUsuario.CurrentDB = _DefaultDB
               _refCodUsuario.Carrega(_CodUsuario)
            End If
         End If

         Return _refCodUsuario
      End Get
   End Property

   Public Property DataHora() As Date?
      Get
         Return _DataHora
      End Get
      Set(ByVal Value As Date?)
         _DataHora = Value
      End Set
   End Property


   Public Property Estacao() As String
      Get
         Return _Estacao
      End Get
      Set(ByVal Value As String)
         ' Values over 100 characters throw and leave the field unchanged. Value.Length is read
         ' directly, so a Nothing value raises NullReferenceException.
         If Value.Length > 100 Then
            Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAcessosColESTACAO"), "100", Value))
         Else
            _Estacao = Value
         End If
      End Set
   End Property


   Public Property Obs() As String
      Get
         Return _Obs
      End Get
      Set(ByVal Value As String)
         ' Long notes are truncated, not rejected. A 600-character value keeps its first 494
         ' characters plus the five-character marker (...), 499 in all, inside the 500 limit. As
         ' with Estacao, a Nothing value raises NullReferenceException.
         If Value.Length > 500 Then
            _Obs = String.Format("{0}(...)", Value.Substring(0, 494))
         Else
            _Obs = Value
         End If
      End Set
   End Property


   Public Property Operacao() As Integer?
      Get
         Return _Operacao
      End Get
      Set(ByVal Value As Integer?)
         _Operacao = Value
      End Set
   End Property


   Public Property Tstamp() As Integer?
      Get
         Return _Tstamp
      End Get
      Set(ByVal Value As Integer?)
         _Tstamp = Value
      End Set
   End Property

#End Region

#Region "Construtor"

#End Region


   Protected Sub ZeraObjeto()

      _CodAcesso = Nothing
      _CodUsuario = Nothing
      _refCodUsuario = Nothing

      _DataHora = Nothing
      _Estacao = String.Empty
      _Obs = String.Empty
      _Operacao = Nothing
      _Tstamp = Nothing
   End Sub
   ''' <summary>
   ''' Clearing the cached user makes Usuario reload from the code just read.
   ''' </summary>
   Public Function Carrega(ByVal CodAcesso As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      Carrega = DBAcesso.Carrega(Me, CodAcesso, Trans)

      _refCodUsuario = Nothing
   End Function
   ''' <summary>
   ''' Only user, time and operation are required, so Estacao and Obs may stay empty. Nothing
   ''' reaches DBAcesso when a check fails.
   ''' </summary>
   Public Sub Salva(Optional ByVal Trans As Object = Nothing)
      If Not _CodUsuario.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAcessosColCOD_USUARIO")))
      If Not _DataHora.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAcessosColDATA_HORA")))
      If Not _Operacao.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAcessosColOPERACAO")))
      DBAcesso.Salva(Me, Trans)
   End Sub
   Public Sub Remove(Optional ByVal Trans As Object = Nothing)
      If Not _CodAcesso.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabACESSOSSingular").ToLower))
   If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabACESSOSSingular").ToLower))
   DBAcesso.Remove(Me, Trans)
End Sub
   ''' <summary>
   ''' CarregaArray and CarregaDT run the same filter through DBAcesso, returning objects or a
   ''' DataTable, and both accept a target database. DiferencaLogin and UsuariosLogados below take
   ''' only a transaction.
   ''' </summary>
   Public Shared Function CarregaArray(ByVal Filtro As FiltroAcesso, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAcesso()
      CarregaArray = DBAcesso.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
   End Function
   Public Shared Function CarregaDT(ByVal Filtro As FiltroAcesso, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
      CarregaDT = DBAcesso.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
   End Function
   Public Shared Function DiferencaLogin(ByVal Filtro As FiltroAcesso, Optional ByVal Trans As Object = Nothing) As DataTable
      DiferencaLogin = DBAcesso.DiferencaLogin(Filtro, Trans)
   End Function
   Public Shared Function UsuariosLogados(Optional ByVal Trans As Object = Nothing) As Integer
      Return DBAcesso.UsuariosLogados(Trans)
   End Function

   ''' <summary>
   ''' Inside this shared method, the underscore names are the parameters, not the instance fields.
   ''' Building through the properties applies their rules: an Estacao over 100 characters throws,
   ''' and a long Obs is truncated on the saved entry.
   ''' </summary>
   Public Overloads Shared Sub RegistraAcesso(ByVal _CodUsuario As Integer,
                                        ByVal _DataHora As DateTime, ByVal _Estacao As String,
                                        ByVal _Obs As String, ByVal _Operacao As eOperacaoAcesso, ByVal CodChamado As Integer?, ByVal DatabaseDoChamado As eDatabases?,
                                        Optional ByVal _Trans As Object = Nothing)
      Dim Acesso As New BOAcesso With {
         .CodUsuario = _CodUsuario,
         .DataHora = _DataHora,
         .Estacao = _Estacao,
         .Obs = _Obs,
         .Operacao = _Operacao
      }
      ' Salva's checks pass here because user, time and operation come from non-nullable
      ' parameters.
      Acesso.Salva(_Trans)

      ' The observation text uses the _Obs parameter, so it is not truncated like the saved entry.
      ' Its time comes from BOMisc.DataHoraAtual rather than _DataHora. It runs only after the
      ' access entry was saved, with the same transaction object.
      If CodChamado.HasValue Then
         BOObservacao.SalvaObsAudio(CodChamado.Value, _CodUsuario,
                                                BOMisc.DataHoraAtual(),
                                                    $"{_Obs} deste Chamado.", DatabaseDoChamado, _Trans)
      End If
   End Sub
End Class
#End If
