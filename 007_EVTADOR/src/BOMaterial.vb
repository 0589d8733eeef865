''' <summary>
''' Holds one material record (code, description of up to 100 characters, and Tstamp) and hands
''' every database operation to DBMaterial, passing itself or the filter plus an optional
''' transaction object. The instance methods Carrega and CarregaAK1 fill this object through
''' DBMaterial and return its Boolean result. The shared methods return lists, arrays or a DataTable
''' for a FiltroMaterial. Salva and Remove check their required fields here before delegating, so
''' invalid objects never reach DBMaterial.
''' </summary>
Public Class BOMaterial

    ''' <summary>
    ''' Defaults to the DataWarehouse database. CurrentDB only reads or replaces this value.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _CodMaterial As Nullable(Of Int32)
    Protected Friend _Descricao As String
    Protected Friend _Tstamp As Nullable(Of Int32)

    Public Property CodMaterial As Nullable(Of Int32)
        Get
            Return _CodMaterial
        End Get
        Set(value As Nullable(Of Int32))
            _CodMaterial = value
        End Set
    End Property

    Public Property Descricao As String
        Get
            Return _Descricao
        End Get
        Set(value As String)
            ' Reading Length on Nothing throws, so Descricao cannot be set to Nothing. A
            ' 100-character value passes and a 101-character value raises the exception.
            If (value.Length > 100) Then
                Throw New ApplicationException(String.Format("Descricao só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Descricao = value
        End Set
    End Property

    Public Property Tstamp As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Int32))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the fields directly and skips the Descricao setter. Descricao becomes empty, not
    ''' Nothing, so a reset object still fails Salva's required-field check.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodMaterial = Nothing
        _Descricao = String.Empty
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodMaterial As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBMaterial.Carrega(Me, CodMaterial, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroDescricao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBMaterial.CarregaAK1(Me, FiltroDescricao, Trans)
    End Function

    ''' <summary>
    ''' Calls the exception-list variant with Nothing as the exception list, so both list loaders
    ''' share one DBMaterial routine.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMaterial, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBMaterial.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterial, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBMaterial.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterial, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOMaterial()
        Return DBMaterial.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterial, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As Data.DataTable
        Return DBMaterial.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In Visual Basic, the = operator treats Nothing as equal to String.Empty, so this check
        ' rejects both an unset and an empty description.
        If (_Descricao = String.Empty) Then
            Throw New ApplicationException("Descricao: Campo obrigatório não preenchido.")
        End If


        DBMaterial.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal needs both CodMaterial and Tstamp to have values. Either one missing gives the
        ' same message, and DBMaterial.Remove is never reached.
        If (Not _CodMaterial.HasValue) Then
            Throw New ApplicationException("Este material ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        If (Not _Tstamp.HasValue) Then
            Throw New ApplicationException("Este material ainda não foi salvo no banco de dados para poder ser removido.")
        End If

        DBMaterial.Remove(Me, Trans)
    End Sub

End Class
