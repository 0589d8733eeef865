' Holds one attachment's bytes, name, MessageID, origin, chamado code and dates, and passes every
' load, count, save and remove to DBAnexo. Instance loaders hand the object itself to DBAnexo,
' while shared loaders return arrays, counts or DataTables for a FiltroAnexo. Salva checks
' required fields before writing and then updates the chamado's BOAndamento record. TransfereBase
' moves one attachment between databases inside two transactions by swapping CodAnexo and
' CurrentDB between the save and remove calls.
Option Explicit On

Imports EVTADOR.BOUsuario
Imports EVTADOR.BOAndamento
Public Class BOAnexo
    ''' <summary>
    ''' Target database for this instance. It starts at Producao and is what CurrentDB reads and
    ''' writes, so TransfereBase changes it to point the object at the new base.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodAnexo As Integer?
    Protected Friend _MessageID As String
    Protected Friend _CodChamado As Integer?
    Protected Friend _Origem As Integer?
    Protected Friend _Anexo As Byte()
    Protected Friend _NomeAnexo As String
    Protected Friend _Data As Date?
    Protected Friend _DatahoraVisualizacao As Date?

    Public Property Anexo() As Byte()
        Get
            Return _Anexo
        End Get
        Set(ByVal Value As Byte())
            _Anexo = Value
        End Set
    End Property
    Public Property CodAnexo() As Integer?
        Get
            Return _CodAnexo
        End Get
        Set(ByVal Value As Integer?)
            _CodAnexo = Value
        End Set
    End Property
    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As Integer?)
            _CodChamado = Value
        End Set
    End Property
    Public Property Origem() As Integer?
        Get
            Return _Origem
        End Get
        Set(ByVal Value As Integer?)
            _Origem = Value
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
    Public Property DatahoraVisualizacao() As Date?
        Get
            Return _DatahoraVisualizacao
        End Get
        Set(ByVal Value As Date?)
            _DatahoraVisualizacao = Value
        End Set
    End Property
    Public Property NomeAnexo() As String
        Get
            Return _NomeAnexo
        End Get
        Set(ByVal Value As String)
            ' Names over 200 characters are rejected, with the offending value in the message. For
            ' example, a 201-character name throws and leaves the previous name in place.
            If Value.Length > 200 Then Throw New ApplicationException(String.Format("NomeAnexo só pode aceitar valores de até 200 caracteres. O valor '{0}' não é válido.", Value))
            _NomeAnexo = Value
        End Set
    End Property
    Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal Value As String)
            ' The same length guard applies here with a 320-character limit: a 321-character value
            ' throws and the stored MessageID is unchanged.
            If Value.Length > 320 Then Throw New ApplicationException(String.Format("MessageID só pode aceitar valores de até 320 caracteres. O valor '{0}' não é válido.", Value))
            _MessageID = Value
        End Set
    End Property

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the object to an unloaded state. Nullable fields become Nothing, while the two
    ''' strings become String.Empty, which Salva's required-field checks also reject.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Anexo = Nothing
        _CodAnexo = Nothing
        _CodChamado = Nothing
        _Origem = Nothing
        _Data = Nothing
        _DatahoraVisualizacao = Nothing
        _NomeAnexo = String.Empty
        _MessageID = String.Empty
    End Sub
    ''' <summary>
    ''' The instance loaders pass this object to DBAnexo by a key and return DBAnexo's Boolean
    ''' result unchanged. The key is a code, the latest attachment for a chamado, or MessageID plus
    ''' name.
    ''' </summary>
    Public Function Carrega(ByVal CodAnexo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAnexo.Carrega(Me, CodAnexo, Trans)
    End Function
    Public Function CarregaUltimo(ByVal CodChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAnexo.CarregaUltimo(Me, CodChamado, Trans)
    End Function
    Public Function CarregaAK1(ByVal MessageID As String, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAnexo.CarregaAK1(Me, MessageID, Nome, Trans)
    End Function
    ''' <summary>
    ''' Behaves like CarregaListaAK1Excecao with Nothing as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBAnexo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAnexo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBAnexo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' The shared queries all forward the filter, row limit (0 by default), transaction and
    ''' database to DBAnexo, with an empty string as the last argument.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAnexo()
        Return DBAnexo.CarregaArray(Filtro, nMaxReg, Trans, UseDB, "")
    End Function
    Public Shared Function CarregaArraySemArquivo(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAnexo()
        Return DBAnexo.CarregaArraySemArquivo(Filtro, nMaxReg, Trans, UseDB, "")
    End Function
    Public Shared Function Conta(ByVal Filtro As FiltroAnexo, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer
        Return DBAnexo.Conta(Filtro, Trans, UseDB, "")
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBAnexo.CarregaDT(Filtro, nMaxReg, Trans, UseDB, "")
    End Function

    Public Shared Function CarregaDT2(ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBAnexo.CarregaDT2(Filtro, nMaxReg, Trans, UseDB, "")
    End Function
    ''' <summary>
    ''' Validation runs before anything is written and in this order, so the first missing field
    ''' (bytes, date, name, origin, MessageID) is the one reported. VB compares a Nothing string as
    ''' equal to String.Empty, so an unset name or MessageID fails too.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Anexo Is Nothing Then Throw New ApplicationException("Anexo: Campo obrigatório não preenchido.")
        If Not _Data.HasValue Then Throw New ApplicationException("Data: Campo obrigatório não preenchido.")
        If _NomeAnexo = String.Empty Then Throw New ApplicationException("Nome Anexo: Campo obrigatório não preenchido.")
        If Not _Origem.HasValue Then Throw New ApplicationException("Nome Tabela: Campo obrigatório não preenchido.")
        If _MessageID = String.Empty Then Throw New ApplicationException("MessageID: Campo obrigatório não preenchido.")
        DBAnexo.Salva(Me, Trans)
        ' After the attachment is stored, a linked chamado's BOAndamento found by CarregaAK1 gets
        ' TipoTransferencia 9 and is saved with no transaction argument. Any exception in this
        ' block is swallowed, so it never reaches the caller after the attachment has been
        ' written.
        Try
            If Me._CodChamado.HasValue Then
                Dim BOA As New BOAndamento
                If BOA.CarregaAK1(Me._CodChamado) Then
                    BOA.TipoTransferencia = 9
                    BOA.Salva()
                End If
            End If
        Catch
        End Try

    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A row can only be removed once it has a code, for example after a load or a save.
        If Not _CodAnexo.HasValue Then Throw New ApplicationException("Este anexo ainda não foi salvo no banco de dados para poder ser removido.")
        DBAnexo.Remove(Me, Trans)
    End Sub
    ''' <summary>
    ''' Returns Nothing when ValidaUsuarioViewer rejects the credentials. Otherwise it queries the
    ''' chosen database (Producao by default). If that yields no rows, it repeats the same query
    ''' against DataWarehouse and returns that result even if it is also empty.
    ''' </summary>
    Public Shared Function CarregaDTViewer(ByVal Usuario As String, ByVal Senha As String, ByVal Filtro As FiltroAnexo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim dt As New DataTable
        If ValidaUsuarioViewer(Usuario, Senha) Is Nothing Then
            Return Nothing
        End If
        dt = DBAnexo.CarregaDT2(Filtro, nMaxReg, Trans, UseDB, "")
        If dt.Rows.Count < 1 Then
            UseDB = eDatabases.DataWarehouse
            dt = DBAnexo.CarregaDT2(Filtro, nMaxReg, Trans, UseDB, "")
        End If
        Return dt
    End Function
    Public Enum eOrigemAnexo
        Indeterminado = 0
        MailMonitor = 1
        Chamado = 2
        SOSUnimed = 3
        APP192 = 4
        SAPHUS = 5
        SAPHUSAPI = 6
    End Enum

    Public Sub TransfereBase(ByVal NovaBase As eDatabases)
        If Me.CodAnexo Is Nothing Then
            Throw New ApplicationException("Este anexo ainda não foi salvo no banco de dados!")
        Else
            Dim TransAntiga As Object = Nothing
            Dim TransNova As Object = Nothing
            ' The original code is kept because the save in the new base overwrites Me.CodAnexo,
            ' and the code must be put back to delete the old row.
            Dim nCodAnexoOriginal As Integer = CodAnexo.Value
            Try
                TransAntiga = DBControl.CriaTransacao(Me.CurrentDB)
                TransNova = DBControl.CriaTransacao(NovaBase)
                ' A separate object on the new base looks up an attachment with the same MessageID
                ' and name and deletes it first. This way the move replaces, rather than
                ' duplicates, that key.
                Dim BO As New EVTADOR.BOAnexo
                BO.CurrentDB = NovaBase
                If BO.CarregaAK1(Me.MessageID, Me.NomeAnexo, TransNova) Then
                    BO.Remove(TransNova)
                End If
                ' CodAnexo is cleared and CurrentDB switched before Salva. Whatever code Salva
                ' leaves in CodAnexo is captured as the new one.
                Me.CodAnexo = Nothing
                Me.CurrentDB = NovaBase
                Me.Salva(TransNova)
                Dim nCodAnexoNovo As Integer? = Me.CodAnexo

                Me.CodAnexo = nCodAnexoOriginal
                Me.Remove(TransAntiga)

                ' The new base is committed before the old one. Afterwards the object points at
                ' NovaBase and holds the new code.
                DBControl.FinalizaTransacao(TransNova, True)
                DBControl.FinalizaTransacao(TransAntiga, True)
                Me.CodAnexo = nCodAnexoNovo
            Catch ex As Exception
                Try
                    DBControl.FinalizaTransacao(TransAntiga, False)
                Catch
                End Try
                Try
                    DBControl.FinalizaTransacao(TransNova, False)
                Catch
                End Try
                Throw New ApplicationException("Não foi possível transferir o anexo!", ex)
            End Try
        End If
    End Sub

End Class
