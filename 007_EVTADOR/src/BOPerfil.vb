' Holds one profile record (code, name and rights type) with input checks, and hands loading,
' listing, saving and removal to DBPerfil, passing itself and an optional transaction object.
' Failed checks raise ApplicationException, with message texts built from ML.Valor keys. The name
' length is checked when the name is set, but required fields are checked only in Salva, so a
' record can hold incomplete data until it is saved.
Imports TeldeRex

Public Class BOPerfil

#Region " Métodos"

    ''' <summary>
    ''' Backing field for CurrentDB; a new instance uses eDatabases.Producao until this is changed.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Protected Friend _CodPerfil As Nullable(Of Integer)
    Public Property CodPerfil() As Nullable(Of Integer)
        Get
            Return _CodPerfil
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPerfil = Value
        End Set
    End Property

    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Nothing is accepted. A 30-character name is stored, but a 31-character name throws
            ' and the field keeps its old value.
            If Value IsNot Nothing AndAlso Value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPerfisColNOME"), "30", Value))
            End If
            _Nome = Value
        End Set
    End Property

    Protected Friend _TipoDireito As Nullable(Of Integer)
    Public Property TipoDireito() As Nullable(Of Integer)
        Get
            Return _TipoDireito
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _TipoDireito = Value
        End Set
    End Property

    ''' <summary>
    ''' Puts the fields back to an unsaved state; the name becomes empty, which Salva would reject.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodPerfil = Nothing
        _Nome = String.Empty
        _TipoDireito = Nothing
    End Sub

    Public Function Carrega(ByVal CodPerfil As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBPerfil.Carrega(Me, CodPerfil, Trans)
    End Function

    ''' <summary>
    ''' The result of DBPerfil.CarregaAK1 is converted to Boolean with CType.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CType(DBPerfil.CarregaAK1(Me, FiltroNome, Trans), Boolean)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao, called with no exception list.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroPerfil, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBPerfil.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPerfil, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBPerfil.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' With the VB string = operator, Nothing also equals String.Empty, so a name that was
        ' never set is rejected here too.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPerfisColNOME")))
        End If
        If _TipoDireito Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPerfisColTIPO_DIREITO")))
        End If
        DBPerfil.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A record without a code cannot be removed; the message uses the table's singular label
        ' in lower case.
        If _CodPerfil Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPERFISSingular").ToLower))
        End If
        DBPerfil.Remove(Me, Trans)
    End Sub

#End Region

End Class
