' Represents one Logradouro record with length-checked text fields, and hands loading, listing,
' saving and removal to DBLogradouro. The optional transaction object is passed through unchanged.
' A record can be loaded by key or by the combination of name, type and titles, and lists can be
' filled with or without an exclusion list. Salva and Remove check required values before calling
' DBLogradouro, so a rejected record is never sent to it.
Imports System.Data

Public Class BOLogradouro
#Region " CAMPOS "

    ''' <summary>
    ''' Exposed through CurrentDB and defaults to Producao. The shared CarregaDT takes its own UseDB
    ''' argument instead.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
#End Region

#Region " CLÁUSULAS DE PROPRIEDADES "

    Protected Friend _CodLogra As System.Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _Tipo As String
    Protected Friend _Titulos As String

#End Region

#Region " PROPRIEDADES DE DADOS "

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodLogra() As System.Nullable(Of Integer)
        Get
            Return Me._CodLogra
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._CodLogra = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return Me._Nome
        End Get
        Set(ByVal Value As String)
            ' The limits are 140 characters for Nome, 26 for Tipo and 100 for Titulos. A longer
            ' value throws with a localized message naming the column, the limit and the value,
            ' and the field keeps its old value.
            If Value.Length > 140 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLogradourosColNome"), "140", Value))
            End If
            Me._Nome = Value
        End Set
    End Property

    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Value As String)
            If Value.Length > 26 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLogradourosColTipo"), "26", Value))
            End If
            Me._Tipo = Value
        End Set
    End Property

    Public Property Titulos() As String
        Get
            Return Me._Titulos
        End Get
        Set(ByVal Value As String)
            If Value.Length > 100 Then
                Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLogradourosColTitulos"), "100", Value))
            End If
            Me._Titulos = Value
        End Set
    End Property

#End Region

#Region " ZERA OBJETO "

    ''' <summary>
    ''' Resets the text fields to String.Empty, which Salva treats as missing for Nome and Tipo.
    ''' </summary>
    Protected Sub ZeraObjeto()

        Me._CodLogra = Nothing
        Me._Nome = String.Empty
        Me._Tipo = String.Empty
        Me._Titulos = String.Empty

    End Sub

#End Region

#Region " CARREGA OBJETO "

    Public Function Carrega( _
        ByVal CodLogra As Integer _
         , Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        Return DBLogradouro.Carrega( _
            Me _
             , CodLogra _
             , Trans _
        )

    End Function


    ''' <summary>
    ''' Loads by the combination of name, type and titles instead of the key, converting
    ''' DBLogradouro's result to Boolean with CType.
    ''' </summary>
    Public Function CarregaAK1( _
        ByVal FiltroNome As String _
        , ByVal FiltroTipo As String _
        , ByVal FiltroTitulos As String _
         , Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        Return CType(DBLogradouro.CarregaAK1( _
            Me _
            , FiltroNome _
            , FiltroTipo _
            , FiltroTitulos _
             , Trans _
        ), Boolean)

    End Function

    ''' <summary>
    ''' Behaves like CarregaListaAK1Excecao with no exclusion list: Nothing is passed in its place.
    ''' </summary>
    Public Shared Sub CarregaListaAK1( _
        ByRef oList As Object _
        , ByVal Filtro As FiltroLogradouro _
        , Optional ByVal nMaxReg As Integer = 0 _
         , Optional ByVal Trans As Object = Nothing _
    )

        DBLogradouro.CarregaListaAK1Excecao( _
            oList _
            , Filtro _
            , Nothing _
            , nMaxReg _
             , Trans _
        )

    End Sub

    ''' <summary>
    ''' Fills oList from the filter, passing oExceptionList and nMaxReg through unchanged to
    ''' DBLogradouro.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao( _
        ByVal oList As Object _
        , ByVal Filtro As FiltroLogradouro _
        , ByVal oExceptionList As Object _
        , Optional ByVal nMaxReg As Integer = 0 _
         , Optional ByVal Trans As Object = Nothing _
    )

        DBLogradouro.CarregaListaAK1Excecao( _
            oList _
            , Filtro _
            , oExceptionList _
            , nMaxReg _
             , Trans _
        )

    End Sub

#End Region

#Region " SALVA OBJETO "

    Public Sub Salva( _
        Optional ByVal Trans As Object = Nothing _
    )

        ' VB string equality treats Nothing as equal to String.Empty, so a Nome or Tipo that was
        ' never assigned fails here just like an empty one. Titulos is optional.
        If Me._Nome = String.Empty Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogradourosColNome")))
        End If

        If Me._Tipo = String.Empty Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLogradourosColTipo")))
        End If

        DBLogradouro.Salva(Me, Trans)

    End Sub

#End Region

#Region " REMOVE OBJETO "

    Public Sub Remove( _
        Optional ByVal Trans As Object = Nothing _
    )

        ' Removal needs CodLogra, so an unloaded record is rejected before any database call.
        If Not Me._CodLogra.HasValue Then
            Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabLOGRADOUROSSingular").ToLower))
        End If

        DBLogradouro.Remove(Me, Trans)

    End Sub

#End Region

#Region " CARREGA DT "

    ''' <summary>
    ''' This method is shared, so there is no instance CurrentDB to use. The database comes from
    ''' UseDB, which defaults to Producao.
    ''' </summary>
    Public Shared Function CarregaDT( _
        ByVal Filtro As FiltroLogradouro _
        , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing _
        , Optional UseDB As eDatabases = eDatabases.Producao _
    ) As DataTable

        Return DBLogradouro.CarregaDT( _
            Filtro _
            , nMaxReg _
             , Trans _
            , UseDB _
        )

    End Function

#End Region

End Class
