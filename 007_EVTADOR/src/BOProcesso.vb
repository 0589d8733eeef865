' Represents one process entry with a code, a description, a logging flag and a timestamp.
' Loading, saving and removal are passed to DBProcesso. GetID adds a shared lookup that is built
' on first use. It loads every process into two sorted dictionaries, one keyed by description and
' one by code, and later calls answer from memory. The cache is built under a lock and published
' only when it is complete.
Imports System.Collections.Generic

Imports SAPHPBO.Objetos
Imports TeldeRex

Public Class BOProcesso

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' Shared across all instances; these stay Nothing until GetID fills them, and no code in this
    ''' class clears them.
    ''' </summary>
    Protected Shared theProcessosSortedByDescricao As SortedDictionary(Of String, BOProcesso)
    Protected Shared theProcessosSortedByID As SortedDictionary(Of Integer, BOProcesso)
    Private Shared ReadOnly theProcessosLock As New Object

    Public Shared Function CarregaArray(Filtro As FiltroProcesso,
Optional ByVal nMaxReg As Integer = 0,
Optional Trans As Object = Nothing) As BOProcesso()
        Return DBProcesso.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _Cod As Int32?
    Public Property Cod() As Int32?
        Get
            Return _Cod
        End Get
        Set(ByVal value As Int32?)
            _Cod = value
        End Set
    End Property

    Protected Friend _Descricao As String
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' Length is read before any Nothing check, so Nothing raises a NullReferenceException;
            ' up to 1000 characters are accepted.
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmProcessosColDescricao"), "1000", value))
            End If
            _Descricao = value
        End Set
    End Property

    Protected Friend _Logar As Boolean?
    Public Property Logar() As Boolean?
        Get
            Return _Logar
        End Get
        Set(ByVal value As Boolean?)
            _Logar = value
        End Set
    End Property

    Protected Friend _Ts As Int32?
    Public Property Ts() As Int32?
        Get
            Return _Ts
        End Get
        Set(ByVal value As Int32?)
            _Ts = value
        End Set
    End Property

    Protected Sub ZeraObjeto()
        _Cod = Nothing
        _Descricao = String.Empty
        _Logar = Nothing
        _Ts = Nothing
    End Sub

    ''' <summary>
    ''' Despite the name, returns the whole cached BOProcesso whose description exactly matches
    ''' NomeDoProcesso, or Nothing when no process has that description.
    ''' </summary>
    Public Shared Function GetID(NomeDoProcesso As String) As BOProcesso
        SyncLock theProcessosLock
            If theProcessosSortedByDescricao Is Nothing Or theProcessosSortedByID Is Nothing Then
                ' A newly constructed FiltroProcesso is passed, so the cache holds whatever
                ' CarregaArray returns for that default filter.
                Dim oLista As BOProcesso() = CarregaArray(New FiltroProcesso)
                Dim oPorDescricao As New SortedDictionary(Of String, BOProcesso)
                Dim oPorID As New SortedDictionary(Of Integer, BOProcesso)
                For Each oBO As BOProcesso In oLista
                    ' A duplicate description or code makes Add throw; because the shared fields
                    ' are assigned only after the loop, the cache stays unset and the next call
                    ' tries again.
                    oPorDescricao.Add(oBO.Descricao, oBO)
                    oPorID.Add(oBO.Cod, oBO)
                Next
                ' Assigning both dictionaries only after they are full keeps readers outside the
                ' lock from seeing a partial cache.
                theProcessosSortedByID = oPorID
                theProcessosSortedByDescricao = oPorDescricao
            End If
        End SyncLock
        ' The lookup runs outside the lock, which relies on the dictionaries never being changed
        ' after they are published.
        If theProcessosSortedByDescricao.ContainsKey(NomeDoProcesso) Then
            Return theProcessosSortedByDescricao.Item(NomeDoProcesso)
        Else
            Return Nothing
        End If
    End Function

    Public Function Carrega(ByVal Cod As Int32,
Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBProcesso.Carrega(Me, Cod, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Logar is the only required field; Descricao and Cod are not checked before saving.
        If _Logar Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmProcessosColLogar")))
        End If
        DBProcesso.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _Cod Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPROCESSOSSingular").ToLower))
        End If
        DBProcesso.Remove(Me, Trans)
    End Sub

End Class
