' Represents a signature record attached to a BOTermoPaciente, with the signature bytes, the
' signer's name and document, and TipoPessoa. Every instance carries a database selector,
' CurrentDB, that the TermoPaciente property copies to the related object before creating or
' loading it. The static loaders take their own UseDB argument instead. The Documento and
' Responsavel setters enforce maximum lengths. Salva requires all five data fields before calling
' DBTermoAssinatura.Salva.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports SAPHDB

Public Class BOTermoAssinatura

#Region " Declaracao de Campos "

    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Database selector for this instance, defaulting to eDatabases.Producao; CurrentDB reads and
    ''' writes it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao


    Protected Friend _Assinatura As Byte()
    Protected Friend _CodTermoAssinatura As Nullable(Of Int32)
    Protected Friend _CodTermoPaciente As Nullable(Of Int32)
    Protected Friend _refCodTermoPaciente As BOTermoPaciente
    Protected Friend _Documento As String
    Protected Friend _Responsavel As String
    Protected Friend _TipoPessoa As Nullable(Of Int32)
    Protected Friend _Tstamp As Nullable(Of Int32)


#End Region

#Region " Declaracao de Propriedades "

    Public Property CurrentDB As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value

        End Set
    End Property

    Public Property Assinatura() As Byte()
        Get
            Return _Assinatura
        End Get

        Set(ByVal Value As Byte())
            _Assinatura = Value
        End Set
    End Property

    Public Property CodTermoAssinatura() As Nullable(Of Int32)
        Get
            Return _CodTermoAssinatura
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodTermoAssinatura = Value
        End Set
    End Property

    Public Property CodTermoPaciente() As Nullable(Of Int32)
        Get
            Return _CodTermoPaciente
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodTermoPaciente = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the related BOTermoPaciente. It is created when nothing is cached, and reloaded when
    ''' the stored or cached key is empty or the two differ. Example: CodTermoPaciente = 12 with a
    ''' cached object holding 12 is returned without a database read.
    ''' </summary>
    Public ReadOnly Property TermoPaciente As BOTermoPaciente
        Get
            Dim bRecarrega As Boolean = False
            If _refCodTermoPaciente Is Nothing Then
                _refCodTermoPaciente = New BOTermoPaciente
                ' A new related object gets this instance's database before any load.
                _refCodTermoPaciente.CurrentDB = Me._DefaultDB
                bRecarrega = True
            End If
            If (Not bRecarrega And Not _CodTermoPaciente.HasValue) Then bRecarrega = True
            If (Not bRecarrega And Not _refCodTermoPaciente.CodTermoPaciente.HasValue) Then bRecarrega = True
            If (Not bRecarrega) Then
                If _refCodTermoPaciente.CodTermoPaciente.Value <> _CodTermoPaciente.Value Then bRecarrega = True
            End If
            If bRecarrega Then
                If (Not _CodTermoPaciente.HasValue) Then
                    _refCodTermoPaciente = New BOTermoPaciente
                    _refCodTermoPaciente.CurrentDB = Me._DefaultDB
                Else
                    ' The database is copied again before each Carrega, so a CurrentDB change made
                    ' after caching still takes effect on the next reload.
                    _refCodTermoPaciente.CurrentDB = Me._DefaultDB
                    _refCodTermoPaciente.Carrega(_CodTermoPaciente.Value)
                End If
            End If
            Return _refCodTermoPaciente
        End Get
    End Property

    Public Property Documento() As String
        Get
            Return _Documento
        End Get

        Set(ByVal Value As String)
            ' A value longer than 20 characters throws and leaves the previous value in place;
            ' exactly 20 is accepted.
            If Value.Length > 20 Then
                Throw New ApplicationException(String.Format("Documento só pode aceitar valores de até 20 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Documento = Value
        End Set
    End Property

    Public Property Responsavel() As String
        Get
            Return _Responsavel
        End Get

        Set(ByVal Value As String)
            ' The limit is 100 characters; a 101-character name throws and the field is not
            ' changed.
            If Value.Length > 100 Then
                Throw New ApplicationException(String.Format("Responsavel só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Responsavel = Value
        End Set
    End Property

    Public Property TipoPessoa() As Nullable(Of Int32)
        Get
            Return _TipoPessoa
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _TipoPessoa = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

#End Region

#Region " Metodo ZeraObjeto "

    ''' <summary>
    ''' Strings are reset to String.Empty rather than Nothing. With VB string equality, Nothing also
    ''' equals String.Empty, so Salva's checks treat both the same.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Assinatura = Nothing
        _CodTermoAssinatura = Nothing
        _CodTermoPaciente = Nothing
        _refCodTermoPaciente = Nothing
        _Documento = String.Empty
        _Responsavel = String.Empty
        _TipoPessoa = Nothing
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Metodos da PK "

    ''' <summary>
    ''' Passes this instance and the key to DBTermoAssinatura.Carrega and returns its Boolean
    ''' result.
    ''' </summary>
    Public Function Carrega(ByVal CodTermoAssinatura As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBTermoAssinatura.Carrega(Me, CodTermoAssinatura, Trans)
    End Function

#End Region

#Region " Metodos de Chaves Alternativas "

    ''' <summary>
    ''' Loads by the alternate key of CodTermoPaciente and TipoPessoa.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodTermoPaciente As Nullable(Of Int32), ByVal TipoPessoa As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBTermoAssinatura.CarregaAK1(Me, CodTermoPaciente, TipoPessoa, Trans)
    End Function
    ''' <summary>
    ''' The static loaders choose the database from UseDB, which defaults to Producao, not from any
    ''' instance's CurrentDB.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTermoAssinatura, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoAssinatura.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTermoAssinatura, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoAssinatura.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroTermoAssinatura, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTermoAssinatura()
        CarregaArray = DBTermoAssinatura.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroTermoAssinatura, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        CarregaDT = DBTermoAssinatura.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region " Metodos de Alteracao "

    ''' <summary>
    ''' Checks Assinatura, CodTermoPaciente, Documento, Responsavel and TipoPessoa in order; the
    ''' first one missing throws. Assinatura is tested only for Nothing, so a zero-length array
    ''' passes. Documento and Responsavel fail whether they are Nothing or empty.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Assinatura Is Nothing Then
            Throw New ApplicationException("Assinatura: Campo obrigatório não preenchido.")
        End If
        If Not _CodTermoPaciente.HasValue Then
            Throw New ApplicationException("Termo Paciente : Campo obrigatório não preenchido.")
        End If
        If _Documento = String.Empty Then
            Throw New ApplicationException("Documento: Campo obrigatório não preenchido.")
        End If
        If _Responsavel = String.Empty Then
            Throw New ApplicationException("Responsavel: Campo obrigatório não preenchido.")
        End If
        If Not _TipoPessoa.HasValue Then
            Throw New ApplicationException("Tipo Pessoa: Campo obrigatório não preenchido.")
        End If

        DBTermoAssinatura.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both checks throw the same message; DBTermoAssinatura.Remove runs only when both values are
    ''' present.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodTermoPaciente.HasValue Then
            Throw New ApplicationException("Esta assinatura ainda não foi salva no banco de dados para poder ser removida.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Esta assinatura ainda não foi salva no banco de dados para poder ser removida.")
        End If
        DBTermoAssinatura.Remove(Me, Trans)
    End Sub

#End Region

End Class
