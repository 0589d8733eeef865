' Holds one record with a code, a CodPais reference, a name of up to 40 characters, a Uf of up to
' two characters, an Ativo flag and a timestamp, and forwards every database operation to
' DBEstado. Records load by code with Carrega, by name with CarregaAK1 or by Uf with CarregaAK2,
' and several list fillers take filters. The Paises property lazily builds and caches a BOPais for
' CodPais on this record's database and reloads only when the codes diverge. Salva requires Ativo,
' CodPais, Nome and Uf all to be set.
Imports TeldeRex

''' <summary>
''' Binary serialization of this attribute-marked class includes every field, including _refCodPais
''' when it is set.
''' </summary>
<System.Serializable()> _
Public Class BOEstado
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Protected Friend _Ativo As Nullable(Of Boolean)
    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property


    Protected Friend _CodEstado As Nullable(Of Integer)
    Public Property CodEstado() As Nullable(Of Integer)
        Get
            Return _CodEstado
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEstado = value
        End Set
    End Property


    Protected Friend _CodPais As Nullable(Of Integer)
    Public Property CodPais() As Nullable(Of Integer)
        Get
            Return _CodPais
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodPais = value
        End Set
    End Property


    Protected Friend _refCodPais As BOPais
    ''' <summary>
    ''' Returns the cached BOPais while its CodPais matches this record's; otherwise it reloads with
    ''' Carrega, or swaps in a new empty BOPais if CodPais has no value. For example, after CodPais
    ''' changes from 1 to 2, the next read calls Carrega(2) on the cached object.
    ''' </summary>
    Public ReadOnly Property Paises() As BOPais
        Get
            Dim bLoad As Boolean = False
            If _refCodPais Is Nothing Then
                _refCodPais = New BOPais
                _refCodPais.CurrentDB = Me._DefaultDB
                bLoad = True
            End If

            ' These checks are reached only when the cache already existed. The nested If below
            ' keeps .Value from being read on a missing code.
            If Not bLoad And Not _CodPais.HasValue Then bLoad = True
            If Not bLoad And Not _refCodPais.CodPais.HasValue Then bLoad = True
            If Not bLoad Then If _refCodPais.CodPais.Value <> Me._CodPais.Value Then bLoad = True
            If bLoad Then
                If Not _CodPais.HasValue Then
                    _refCodPais = New BOPais
                    _refCodPais.CurrentDB = Me._DefaultDB
                Else
                    _refCodPais.CurrentDB = Me._DefaultDB
                    _refCodPais.Carrega(_CodPais.Value)
                End If
            End If
            Return _refCodPais
        End Get
    End Property

    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Passing Nothing makes Length throw NullReferenceException. A name of exactly 40
            ' characters passes.
            If value.Length > 40 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEstadosColNOME"), "40", value))
            End If

            _Nome = value
        End Set
    End Property


    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property


    Protected Friend _Uf As String
    Public Property Uf() As String
        Get
            Return _Uf
        End Get
        Set(ByVal value As String)
            ' Values of 0 to 2 characters pass. The empty string is accepted here and rejected
            ' later by Salva.
            If value.Length > 2 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEstadosColUF"), "2", value))
            End If

            _Uf = value
        End Set
    End Property

    ''' <summary>
    ''' Resets Ativo and CodPais to no value, so Salva rejects the object until they are set again.
    ''' _DefaultDB is left as it is.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodEstado = Nothing
        _CodPais = Nothing
        _refCodPais = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _Uf = String.Empty
    End Sub
    ''' <summary>
    ''' Clears the cached BOPais after the load, so Paises resolves against the CodPais just read.
    ''' CarregaAK1 and CarregaAK2 below do not clear it, but Paises still reloads when the codes
    ''' differ.
    ''' </summary>
    Public Function Carrega(ByVal CodEstado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBEstado.Carrega(Me, CodEstado, Trans)
        _refCodPais = Nothing
    End Function
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEstado.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    Public Function CarregaAK2(ByVal UF As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEstado.CarregaAK2(Me, UF, Trans)
    End Function

    ''' <summary>
    ''' Forwards UseDB, unlike CarregaListaAK1Excecao, which always passes Producao.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEstado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEstado.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroEstado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEstado.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEstado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEstado.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    ''' <summary>
    ''' Takes no filter, row limit, transaction or database argument; any selection is left to
    ''' DBEstado.CarregaListaUF.
    ''' </summary>
    Public Shared Sub CarregaListaUF(ByVal oList As Object)
        DBEstado.CarregaListaUF(oList)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroEstado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEstado()
        Return DBEstado.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The checks run in a fixed order: Ativo, then CodPais, Nome and Uf. An object missing
        ' several values reports only the first one.
        If Not _Ativo.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEstadosColATIVO")))
        End If

        If Not _CodPais.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEstadosColCOD_PAIS")))
        End If

        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEstadosColNOME")))
        End If

        If _Uf = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEstadosColUF")))
        End If


        DBEstado.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The code and the timestamp must both be set before DBEstado.Remove is called, and one
        ' message covers either one missing.
        If Not _CodEstado.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESTADOSSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESTADOSSingular").ToLower))
        End If


        DBEstado.Remove(Me, Trans)
    End Sub

End Class
