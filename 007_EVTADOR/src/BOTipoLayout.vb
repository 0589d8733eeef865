' Holds one layout-type record in nullable fields and forwards each load, list, save and delete to
' DBTipoLayout, passing itself and the optional transaction object along unchanged. The instance
' methods Carrega and CarregaAK1 fill this object by code or by name. The shared methods fill a
' caller-supplied list, an array or a DataTable from a FiltroTipoLayout. Checks happen here before
' the DBTipoLayout call: the Nome setter caps the length, Salva requires Ativo and Nome, and
' Remove requires Cod and Tstamp.
Option Strict On
Option Explicit On

Imports System.Data
Imports SyleNia.Compatibilidade.VB6
Imports TeldeRex.ML

Public Class BOTipoLayout
    ''' <summary>
    ''' Each nullable field stays Nothing until it is set or loaded, so HasValue tells Salva and
    ''' Remove whether a value was ever supplied. Protected Friend lets subclasses and code in the
    ''' same assembly write these fields directly, which bypasses checks such as the Nome length
    ''' limit.
    ''' </summary>
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Protected Friend _Cod As System.Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _UltimaAlteracao As System.Nullable(Of Date)

    Public Property Ativo As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

    Public Property Cod As System.Nullable(Of Integer)
        Get
            Return _Cod
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Cod = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Names over 60 characters are rejected before assignment, so _Nome keeps its old
            ' value. A 60-character name is stored, while a 61-character one throws with the
            ' rejected text quoted in the message.
            If value.Length > 60 Then
                Throw New System.ApplicationException("Nome só pode aceitar valores de até 60 caracteres. O valor '" & value & "' não é válido.")
            Else
                _Nome = value
            End If
        End Set
    End Property

    Public Property Tstamp As System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    Public Property UltimaAlteracao As System.Nullable(Of Date)
        Get
            Return _UltimaAlteracao
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            _UltimaAlteracao = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to unset. _Nome becomes String.Empty rather than Nothing, and Salva
    ''' treats that as missing either way.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _Cod = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _UltimaAlteracao = Nothing
    End Sub

    ''' <summary>
    ''' Returns whatever DBTipoLayout.Carrega reports for this code, and Trans is handed on
    ''' unchanged.
    ''' </summary>
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoLayout.Carrega(Me, Cod, Trans)
    End Function

    ''' <summary>
    ''' Looks the record up by name instead of by code. The data layer's result goes through CBool
    ''' before it is returned.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBTipoLayout.CarregaAK1(Me, FiltroNome, Trans))
    End Function

    ''' <summary>
    ''' Behaves like CarregaListaAK1Excecao with no exclusion list. Both routes end in the same
    ''' DBTipoLayout call, with Nothing passed for the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoLayout, ByVal Ativo As Boolean, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoLayout.CarregaListaAK1Excecao(oList, Filtro, Ativo, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoLayout, ByVal Ativo As Boolean, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoLayout.CarregaListaAK1Excecao(oList, Filtro, Ativo, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' CarregaArray and CarregaDT take the same filter and nMaxReg but return the rows as objects
    ''' or as a DataTable.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoLayout, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTipoLayout()
        Return DBTipoLayout.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroTipoLayout, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBTipoLayout.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Ativo must be set and Nome must be non-empty. VB's = treats a Nothing string as equal to
    ''' String.Empty, so a Nome that was never assigned also fails here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Ativo.HasValue Then Throw New System.ApplicationException("Ativo: Campo obrigatório não preenchido.")
        If _Nome = String.Empty Then Throw New System.ApplicationException("Nome: Campo obrigatório não preenchido.")

        DBTipoLayout.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Cod and Tstamp must both be present. If either is missing, the same not-yet-saved message is
    ''' raised and DBTipoLayout.Remove is never reached.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _Cod.HasValue Then Throw New System.ApplicationException("Este tipo de layout ainda não foi salvo no banco de dados para poder ser removido.")
        If Not _Tstamp.HasValue Then Throw New System.ApplicationException("Este tipo de layout ainda não foi salvo no banco de dados para poder ser removido.")

        DBTipoLayout.Remove(Me, Trans)
    End Sub

End Class
