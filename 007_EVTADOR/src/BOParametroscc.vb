' Holds one parameter record with its value, default, minimum and maximum kept as strings, and
' hands all database work to DBParamCC, passing itself so that module can fill or read its fields.
' Carrega and CarregaAK1 fill the current instance, while the shared methods fill a
' caller-supplied list or return a DataTable. Salva checks the required fields before writing, and
' Remove only checks that the record is linked to a query. Each method passes the optional Trans
' object through to DBParamCC unchanged.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports EVTADOR.DBParamCC


Public Class BOParametroscc

    ''' <summary>
    ''' Starts as Producao for each new instance and is only read or changed through CurrentDB.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable so that Nothing can mean "not set"; Salva and Remove test HasValue on several of
    ''' these fields instead of treating zero as missing.
    ''' </summary>
    Protected Friend _cod_Parametro_cc As Nullable(Of Int32)
    Protected Friend _Cod_Consulta_Customizada_BD As Nullable(Of Int32)
    Protected Friend _nome As String
    Protected Friend _numero As Nullable(Of Int32)
    Protected Friend _descricao As String
    Protected Friend _tipo As Nullable(Of Int32)
    Protected Friend _form As Nullable(Of Int32)
    ''' <summary>
    ''' Three states (True, False, Nothing); Salva does not require it.
    ''' </summary>
    Protected Friend _nulo As Nullable(Of Boolean)
    ''' <summary>
    ''' Kept as strings whatever tipo says, so any numeric comparison against valor_minimo or
    ''' valor_maximo needs a conversion first.
    ''' </summary>
    Protected Friend _valor As String
    Protected Friend _valor_padrao As String
    Protected Friend _valor_minimo As String
    Protected Friend _valor_maximo As String


    Public Property nome() As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            _nome = value
        End Set
    End Property

    Public Property cod_parametrocc() As Nullable(Of Int32)
        Get
            Return _cod_Parametro_cc
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _cod_Parametro_cc = Value
        End Set
    End Property

    Public Property codconsltacustomizadabd() As Nullable(Of Int32)
        Get
            Return _Cod_Consulta_Customizada_BD
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Cod_Consulta_Customizada_BD = Value
        End Set
    End Property

    Public Property numero() As Nullable(Of Int32)
        Get
            Return _numero
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _numero = Value
        End Set
    End Property

    Public Property tipo() As Nullable(Of Int32)
        Get
            Return _tipo
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _tipo = Value
        End Set
    End Property

    Public Property form() As Nullable(Of Int32)
        Get
            Return _form
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _form = Value
        End Set
    End Property

    Public Property descricao() As String
        Get
            Return _descricao
        End Get
        Set(ByVal Value As String)
            _descricao = Value
        End Set
    End Property

    Public Property nulo() As Nullable(Of Boolean)
        Get
            Return _nulo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _nulo = Value
        End Set
    End Property

    Public Property valor() As String
        Get
            Return _valor
        End Get
        Set(ByVal Value As String)
            _valor = Value
        End Set
    End Property

    Public Property valor_padrao() As String
        Get
            Return _valor_padrao
        End Get
        Set(ByVal Value As String)
            _valor_padrao = Value
        End Set
    End Property

    Public Property valor_minimo() As String
        Get
            Return _valor_minimo
        End Get
        Set(ByVal Value As String)
            _valor_minimo = Value
        End Set
    End Property

    Public Property valor_maximo() As String
        Get
            Return _valor_maximo
        End Get
        Set(ByVal Value As String)
            _valor_maximo = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills this instance's fields by key and returns the Boolean that DBParamCC.Carrega reports.
    ''' </summary>
    Public Function Carrega(ByVal ParametroId As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBParamCC.Carrega(Me, ParametroId, Trans)
    End Function

    ''' <summary>
    ''' Defaults to the DataWarehouse database, unlike CarregaLista, which defaults to Producao. It
    ''' calls the Excecao variant with Nothing as its second argument. nMaxReg defaults to 0.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse)
        DBParamCC.CarregaListaAK1Excecao(oList, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    ''' <summary>
    ''' Looks up by name rather than by key. CBool converts the DBParamCC result, so a value that
    ''' CBool cannot convert raises an exception here.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBParamCC.CarregaAK1(Me, FiltroNome, Trans))
    End Function

    ''' <summary>
    ''' Fills oList with the records for one codCC value. Unless the caller picks another database,
    ''' it reads from Producao.
    ''' </summary>
    Public Shared Sub CarregaLista(ByVal oList As Object, ByVal codCC As Int32, Optional ByVal Trans As Object = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao)
        DBParamCC.CarregaLista(oList, codCC, Trans, useDB)
    End Sub
    ''' <summary>
    ''' Takes no database argument, so the database it reads is left entirely to
    ''' DBParamCC.CarregaDT.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As Int32, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBParamCC.CarregaDT(Filtro, nMaxReg, Trans)
    End Function


    ''' <summary>
    ''' Checks the fields in order and throws at the first one missing, so nothing is written. For
    ''' example, with numero set but descricao = "", the check on descricao fails and tipo and form
    ''' are never checked. nome, valor and the bounds are not validated.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Cod_Consulta_Customizada_BD.HasValue Then
            Throw New ApplicationException("Consulta não carregada")
        End If
        If Not _numero.HasValue Then
            Throw New ApplicationException("Número campo obrigatório")
        End If
        If String.IsNullOrEmpty(_descricao) Then
            Throw New ApplicationException("Prompt campo obritório")
        End If
        If Not _tipo.HasValue Then
            Throw New ApplicationException("Type campo obrigatório")
        End If
        If Not _form.HasValue Then
            Throw New ApplicationException("Form campo obrigatório")
        End If
        DBParamCC.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Only the query link is required; cod_parametrocc is not checked before delegating. The error
    ''' text is built by looking up two keys through TeldeRex.ML.Valor, with the second one
    ''' lowercased and inserted into the first.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _Cod_Consulta_Customizada_BD.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabACESSOSSingular").ToLower))
        End If
        DBParamCC.Remove(Me, Trans)
    End Sub
End Class
