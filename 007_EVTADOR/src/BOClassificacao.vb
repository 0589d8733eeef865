' Holds the fields of one classification record and passes loading, listing, saving and removal to
' EVTADOR.DBClassificacao, handing over the object itself so that class can fill or read its
' fields. The property setters check values as they are assigned, while Salva and Remove check the
' fields the database call needs before they delegate. A failed check throws ApplicationException
' with a formatted message and leaves the object unchanged.
Imports TrueLog
Imports System.Data.SqlClient

Imports EVTADOR.TrueDT
Imports EVTADOR.TrueDate
Imports TeldeRex

Public Class BOClassificacao


#Region "Propriedades"
    ''' <summary>
    ''' Database selector for this object, Producao unless reassigned; objects that hold a
    ''' BOClassificacao copy their own value into it before loading.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            CurrentDB = _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Record key; it stays Nothing until a load or save supplies it, and Remove refuses to run
    ''' while it is Nothing.
    ''' </summary>
    Protected Friend _CodClassificacao As System.Nullable(Of Integer)
    Public Property CodClassificacao() As System.Nullable(Of Integer)
        Get
            CodClassificacao = _CodClassificacao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodClassificacao = Value
        End Set
    End Property

    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Nome = _Nome
        End Get
        Set(ByVal Value As String)
            ' Limit of 50 characters: a 51-character name throws before the field is set, so the
            ' old value stays.
            If Value.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClassificacoesColNOME"), "50", Value))
            _Nome = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional value; Nothing is accepted, otherwise only 1 to 12 is allowed.
    ''' </summary>
    Protected Friend _Ocorrencia As System.Nullable(Of Integer)
    Public Property Ocorrencia() As System.Nullable(Of Integer)
        Get
            Ocorrencia = _Ocorrencia
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            If Value.HasValue Then
                ' HasValue has already been checked, so these lifted comparisons give a real
                ' result: 0 and 13 throw, while 1 and 12 are stored.
                If (Value < 1) Or (Value > 12) Then
                    Throw New ApplicationException(String.Format(ML.Valor("WValorForaDoIntervalo"), ML.Valor("frmClassificacoesColOCORRENCIA"), Value))
                End If
            End If
            _Ocorrencia = Value
        End Set
    End Property

    ''' <summary>
    ''' Row stamp kept with the record; Remove requires it together with the key.
    ''' </summary>
    Protected Friend _TStamp As System.Nullable(Of Integer)
    Public Property TStamp() As System.Nullable(Of Integer)
        Get
            TStamp = _TStamp
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _TStamp = Value
        End Set
    End Property

#End Region

#Region "Metodos Locais Publicos"

#Region "Construtores"
    ''' <summary>
    ''' Returns the fields to the unsaved state; Nome becomes empty, so Salva rejects the object
    ''' until a name is set.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodClassificacao = Nothing
        _Nome = String.Empty
        _Ocorrencia = Nothing
        _TStamp = Nothing
    End Sub
#End Region

#Region "Carregas"
    Public Function Carrega(CodClassificacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return EVTADOR.DBClassificacao.Carrega(Me, CodClassificacao, Trans)
    End Function
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return EVTADOR.DBClassificacao.CarregaAK1(Me, FiltroNome, Trans)
    End Function
    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list, but the caller can choose the
    ''' database here.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroClassificacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        EVTADOR.DBClassificacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    ''' <summary>
    ''' Always reads from Producao, because no UseDB argument is passed through.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroClassificacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        EVTADOR.DBClassificacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub
    Public Shared Function CarregaArray(Filtro As FiltroClassificacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOClassificacao()
        Return EVTADOR.DBClassificacao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
#End Region

#Region "Save"
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The only required field is the name; the key and the stamp may be empty, as they are for
        ' a record that has not been saved yet.
        If Me._Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClassificacoesColNOME")))
        EVTADOR.DBClassificacao.Salva(Me, Trans)
    End Sub
#End Region

#Region "Remove"
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both checks throw the same message, so the text does not say whether the key or the
        ' stamp is missing.
        If Me._CodClassificacao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLASSIFICACOESSingular").ToLower))
        If Me._TStamp Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLASSIFICACOESSingular").ToLower))
        EVTADOR.DBClassificacao.Remove(Me, Trans)
    End Sub
#End Region

#End Region

End Class
