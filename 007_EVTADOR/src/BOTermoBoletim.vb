' Represents a named text record with an Ativo flag, persisted through the static methods of
' DBTermoBoletim. Nome and Texto are length-checked when set. Salva requires Ativo and Nome but
' not Texto. CurrentDB defaults to Producao, and the static loaders take their own UseDB argument.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports SAPHDB

Public Class BOTermoBoletim

#Region " Declaracao de Campos "

    ''' <summary>
    ''' Database selector for this instance, exposed through CurrentDB.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodTermoBoletim As Nullable(Of Int32)
    Protected Friend _Nome As String
    Protected Friend _Texto As String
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

    ''' <summary>
    ''' Nullable, so Nothing means unset. Salva rejects Nothing but accepts False.
    ''' </summary>
    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get

        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property

    Public Property CodTermoBoletim() As Nullable(Of Int32)
        Get
            Return _CodTermoBoletim
        End Get

        Set(ByVal Value As Nullable(Of Int32))
            _CodTermoBoletim = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get

        Set(ByVal Value As String)
            ' Names over 50 characters throw and keep the previous value.
            If Value.Length > 50 Then
                Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Nome = Value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return _Texto
        End Get

        Set(ByVal Value As String)
            ' Up to 4000 characters are allowed; 4001 throws and the text is not changed.
            If Value.Length > 4000 Then
                Throw New ApplicationException(String.Format("Texto só pode aceitar valores de até 4000 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Texto = Value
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
    ''' Strings go back to String.Empty, which Salva treats the same as a Nothing Nome.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodTermoBoletim = Nothing
        _Nome = String.Empty
        _Texto = String.Empty
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Metodos da PK "

    Public Function Carrega(ByVal CodTermoBoletim As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBTermoBoletim.Carrega(Me, CodTermoBoletim, Trans)
    End Function

#End Region

#Region " Metodos de Chaves Alternativas "

    ''' <summary>
    ''' Loads the record by the name given in FiltroNome and returns the data layer's Boolean
    ''' result.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBTermoBoletim.CarregaAK1(Me, FiltroNome, Trans)
    End Function
    ''' <summary>
    ''' Passes Nothing as the exception list, so this shares the path of CarregaListaAK1Excecao;
    ''' UseDB defaults to Producao.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTermoBoletim, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoBoletim.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTermoBoletim, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoBoletim.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroTermoBoletim, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTermoBoletim()
        CarregaArray = DBTermoBoletim.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroTermoBoletim, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        CarregaDT = DBTermoBoletim.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region " Metodos de Alteracao "

    ''' <summary>
    ''' Ativo is checked first, then Nome; Texto may be empty. The first failure throws before
    ''' DBTermoBoletim.Salva is called.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Ativo.HasValue Then
            Throw New ApplicationException("Ativo: Campo obrigatório não preenchido.")
        End If
        If _Nome = String.Empty Then
            Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")
        End If

        DBTermoBoletim.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Deletion needs both the primary key and Tstamp; either missing throws the same
    ''' ApplicationException.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodTermoBoletim.HasValue Then
            Throw New ApplicationException("Este termoboletim ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Este termoboletim ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBTermoBoletim.Remove(Me, Trans)
    End Sub

#End Region

End Class
