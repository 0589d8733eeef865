' Holds one link between a solicitante code and a client-type code, with its own _cod_stc key, and
' forwards every database operation to DBSolicitantesTiposClientes. Instance methods load, save or
' remove a single link, checking first that both codes are present before saving or removing.
' Shared methods fill or save a late-bound list for one side of the link, given the code on the
' other side.
Imports TeldeRex

Public Class BOSolicitantesTiposClientes

    ''' <summary>
    ''' CurrentDB reads and writes this field, which starts at Producao.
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

    Protected Friend _cod_stc As Nullable(Of Int32)
    Public Property CodStc As Nullable(Of Int32)
        Get
            Return _cod_stc
        End Get
        Set(value As Nullable(Of Int32))
            _cod_stc = value
        End Set
    End Property

    Protected Friend _CodSolicitante As Nullable(Of Int32)
    Public Property CodSolicitante As Nullable(Of Int32)
        Get
            Return _CodSolicitante
        End Get
        Set(value As Nullable(Of Int32))
            _CodSolicitante = value
        End Set
    End Property

    Protected Friend _CodTipoCl As Nullable(Of Int32)
    Public Property CodTipoCl As Nullable(Of Int32)
        Get
            Return _CodTipoCl
        End Get
        Set(value As Nullable(Of Int32))
            _CodTipoCl = value
        End Set
    End Property

    Protected Sub ZeraObjeto()
        _cod_stc = Nothing
        _CodSolicitante = Nothing
        _CodTipoCl = Nothing
    End Sub

    ''' <summary>
    ''' The single key passed on is named CodSolicitante; CarregaAK1 instead passes both codes,
    ''' either of which may be Nothing.
    ''' </summary>
    Public Function Carrega(ByVal CodSolicitante As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSolicitantesTiposClientes.Carrega(Me, CodSolicitante, Trans)
    End Function

    Public Function CarregaAK1(ByVal codSolicitante As Integer?, ByVal codtipoCL As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSolicitantesTiposClientes.CarregaAK1(Me, codSolicitante, codtipoCL, Trans)
    End Function

    ''' <summary>
    ''' Dentro, Filtro and nMaxReg are passed unchanged for the given client type;
    ''' SalvaListaCodSolicitante writes such a list back for that type and, like
    ''' SalvaListaCodTipoCliente, takes no transaction.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodSolicitantes(ByVal oList As Object, ByVal CodTipoCliente As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroSolicitantesTiposClientes, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBSolicitantesTiposClientes.CarregaListaFKCodSolicitantes(oList, CodTipoCliente, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Shared Sub SalvaListaCodSolicitante(ByVal oList As Object, ByVal CodTipoCliente As Integer?)
        DBSolicitantesTiposClientes.SalvaListaCodSolicitante(oList, CodTipoCliente)
    End Sub

    ''' <summary>
    ''' Mirror of CarregaListaFKCodSolicitantes with the roles swapped, forwarding to
    ''' CarregaListaFKCodTipoClientes; the list is saved back with SalvaListaCodTipoCliente.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodTiposClientes(ByVal oList As Object, ByVal CodSolicitante As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroSolicitantesTiposClientes, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBSolicitantesTiposClientes.CarregaListaFKCodTipoClientes(oList, CodSolicitante, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Shared Sub SalvaListaCodTipoCliente(ByVal oList As Object, ByVal CodSolicitante As Integer?)
        DBSolicitantesTiposClientes.SalvaListaCodTipoCliente(oList, CodSolicitante)
    End Sub

    ''' <summary>
    ''' Both codes are required, checked solicitante first; _cod_stc is not checked.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If _CodSolicitante Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColCOD_SOLICITANTE")))
        End If

        If _CodTipoCl Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSolicitantesColCOD_TIPO_CL")))
        End If

        DBSolicitantesTiposClientes.Salva(Me, Trans)

    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Remove checks the two codes rather than _cod_stc, and each missing code names its own
        ' table in the message.
        If _CodSolicitante Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSOLICITANTESSingular").ToLower))
        If _CodTipoCl Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOCLIENTESingular").ToLower))
        DBSolicitantesTiposClientes.Remove(Me, Trans)
    End Sub

End Class
