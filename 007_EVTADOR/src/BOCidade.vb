' Holds one Cidade record as a business object whose loading, saving and removal go through
' DBCidade, with the Nome setter and Salva checking length and required fields first. The state is
' exposed through Estado, a lazily loaded BOEstado kept in step with CodEstado, and Carrega drops
' that cached state so it is rebuilt for the reloaded record.
Imports TeldeRex
<System.Serializable()> _
Public Class BOCidade
''' <summary>
''' Database handed to the BOEstado that Estado creates or reloads.
''' </summary>
Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
Public Property CurrentDB() As eDatabases
Get
Return Me._DefaultDB
End Get
Set(ByVal Value As eDatabases)
Me._DefaultDB = Value
End Set
End Property

#Region "campos"	
Protected Friend _Ativo As System.Nullable(Of Boolean)
Public Property Ativo() As System.Nullable(Of Boolean)
Get
Return Me._Ativo
End Get
Set(ByVal Value As System.Nullable(Of Boolean))
Me._Ativo = Value
End Set
End Property

Protected Friend _CodCidade As System.Nullable(Of Integer)
Public Property CodCidade() As System.Nullable(Of Integer)
Get
Return Me._CodCidade
End Get
Set(ByVal Value As System.Nullable(Of Integer))
Me._CodCidade = Value
End Set
End Property

Protected Friend _CodEstado As System.Nullable(Of Integer)
Public Property CodEstado() As System.Nullable(Of Integer)
Get
Return Me._CodEstado
End Get
Set(ByVal Value As System.Nullable(Of Integer))
Me._CodEstado = Value
End Set
End Property

Protected Friend _refCodEstado As BOEstado
''' <summary>
''' Reuses the cached state only while it exists, CodEstado has a value and the cached CodEstado
''' matches it; otherwise it reloads. For example, a cached state 3 with CodEstado set to 5 is
''' reloaded with Carrega(5) on the same object. With no CodEstado, each access returns a new empty
''' BOEstado.
''' </summary>
Public ReadOnly Property Estado() As BOEstado
Get
Dim bLoad As Boolean = False
If Me._refCodEstado Is Nothing Then
Me._refCodEstado = New BOEstado
Me._refCodEstado.CurrentDB = Me._DefaultDB
bLoad = True
End If
If (Not bLoad) And Not Me._CodEstado.HasValue Then
bLoad = True
End If
If (Not bLoad) And Not Me._refCodEstado.CodEstado.HasValue Then
bLoad = True
End If
If Not bLoad Then
If Not Me._refCodEstado.CodEstado.Value = Me._CodEstado.Value Then bLoad = True
End If
If bLoad Then
If Not (Me._CodEstado.HasValue) Then
	Me._refCodEstado = New BOEstado
	Me._refCodEstado.CurrentDB = Me._DefaultDB
Else
	Me._refCodEstado.CurrentDB = Me._DefaultDB
	Me._refCodEstado.Carrega(Me._CodEstado)
End If
End If
Return Me._refCodEstado
End Get
End Property

Protected Friend _Nome As String
Public Property Nome() As String
Get
Return Me._Nome
End Get
Set(ByVal Value As String)
' Names longer than 50 characters are rejected with a localized message, and the old value stays.
If Value.Length > 50 Then
Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCidadesColNOME"), "50", Value))
End If
Me._Nome = Value
End Set
End Property

Protected Friend _Tstamp As System.Nullable(Of Integer)
Public Property Tstamp() As System.Nullable(Of Integer)
Get
Return Me._Tstamp
End Get
Set(ByVal Value As System.Nullable(Of Integer))
Me._Tstamp = Value
End Set
End Property

#End Region
''' <summary>
''' Clears the fields, leaving Nome as String.Empty and the database choice unchanged.
''' </summary>
Protected Sub ZeraObjeto()
Me._Ativo = Nothing
Me._CodCidade = Nothing
Me._CodEstado = Nothing
Me._refCodEstado = Nothing
Me._Nome = String.Empty
Me._Tstamp = Nothing
End Sub

''' <summary>
''' Dropping the cached state after loading makes the next Estado access rebuild it for the loaded
''' CodEstado.
''' </summary>
Public Function Carrega(ByVal CodCidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
Dim bRet As Boolean = DBCidade.Carrega(Me, CodCidade, Trans)
Me._refCodEstado = Nothing
Return bRet
End Function

''' <summary>
''' Loads by the pair of state code and name instead of by CodCidade.
''' </summary>
Public Function CarregaAK1(ByVal CodEstado As Integer, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Boolean
Return DBCidade.CarregaAK1(Me, CodEstado, Nome, Trans)
End Function

''' <summary>
''' This is the only list loader that passes UseDB on; the exception variant below always uses
''' Producao.
''' </summary>
Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
DBCidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
End Sub

Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
DBCidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
End Sub

Public Shared Function CarregaArray(ByVal Filtro As FiltroCidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCidade()
Return DBCidade.CarregaArray(Filtro, nMaxReg, Trans)
End Function

''' <summary>
''' Ativo, CodEstado and Nome are required and checked in that order, and the first missing one
''' throws before anything reaches DBCidade. A Nothing Nome equals String.Empty in VB, so it counts
''' as missing.
''' </summary>
Public Sub Salva(Optional ByVal Trans As Object = Nothing)
If Not Me._Ativo.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCidadesColATIVO")))
If Not Me._CodEstado.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCidadesColCOD_ESTADO")))
If Me._Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCidadesColNOME")))
DBCidade.Salva(Me, Trans)
End Sub

''' <summary>
''' Both CodCidade and Tstamp must be set, and each check fails with the same localized message.
''' </summary>
Public Sub Remove(Optional ByVal Trans As Object = Nothing)
If Not Me._CodCidade.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCIDADESSingular").ToLower))
If Not Me._Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCIDADESSingular").ToLower))
DBCidade.Remove(Me, Trans)
End Sub

End Class
