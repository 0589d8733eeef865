' Holds one right record, made of a nullable code and a name, and hands every load, save, list
' fill and delete to DBDireito. It passes itself so that DBDireito can read and fill the Protected
' Friend fields directly. Salva and Remove check their preconditions here before delegating, and
' the optional Trans object is passed through unchanged.
Imports TeldeRex
Imports System.Collections.Generic
Imports SAPHPBO.Enumeradores


Public Class BODireito

#Region " Protected Vars "

    ''' <summary>
    ''' Defaults to the production database; CurrentDB exposes it so that related objects can be
    ''' pointed at the same database.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodDireito As Nullable(Of Integer)
    Protected Friend _Nome As String

#End Region

#Region " Public Properties "

    Public Property CodDireito() As Nullable(Of Integer)
        Get
            Return _CodDireito
        End Get
        Set(value As Nullable(Of Integer))
            _CodDireito = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            ' Names longer than 30 characters are rejected with a localized message that gives the
            ' field label, the limit and the value. For example, a 31-character name throws and
            ' leaves _Nome unchanged.
            If value.Length > 30 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmDireitosColNOME"), "30", value))
            _Nome = value
        End Set
    End Property

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

#End Region

#Region " Protected Methods "

    Protected Sub ZeraObjeto()
        _CodDireito = Nothing
        _Nome = String.Empty
    End Sub

#End Region


#Region " Public Methods "


    Public Function Carrega(ByVal CodDireito As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDireito.Carrega(Me, CodDireito, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDireito.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list; nMaxReg and Trans are forwarded as
    ''' given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroDireito, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireito.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroDireito, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBDireito.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In VB, comparing a Nothing string to String.Empty with = gives True, so both an unset
        ' name and an empty name block the save.
        If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmDireitosColNOME")))
        DBDireito.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Without a code there is no row to identify, so removal is refused before the call
        ' reaches DBDireito.
        If Not _CodDireito.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabDIREITOSSingular").ToLower))
        DBDireito.Remove(Me, Trans)
    End Sub

#End Region

End Class
