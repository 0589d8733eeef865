''' <summary>
''' Represents one procedure record with a code, a description of up to 100 characters and a
''' timestamp, stored in the DataWarehouse database by default. Single loads, alternate-key loads by
''' description, list, array and DataTable queries, saving and removal all pass through
''' DBProcedimento with an optional transaction. Salva checks the description, and Remove checks
''' both the code and the timestamp, before the data layer is called. Their messages are fixed
''' Portuguese text rather than localized lookups.
''' </summary>
Public Class BOProcedimento

    Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Named special procedure value, with Orientacao fixed at -1.
    ''' </summary>
    Public Enum eProcedimentosEspeciais
        Orientacao = -1
    End Enum

#Region " Properties "

    Protected Friend _CodProcedimento As Integer?
    Public Property CodProcedimento() As Integer?
        Get
            Return _CodProcedimento
        End Get
        Set(ByVal value As Integer?)
            _CodProcedimento = value
        End Set
    End Property

    Protected Friend _Descricao As String
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' value.Length is read without a Nothing check, so assigning Nothing raises a
            ' NullReferenceException instead of this ApplicationException; 100 characters pass and
            ' 101 fail.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format("Descricao só pode aceitar valores de até 100 caracteres. O " & _
                                                             "valor '{0}' não é válido.", value))
            End If
            _Descricao = value
        End Set
    End Property

    ''' <summary>
    ''' Needed by Remove together with CodProcedimento; a record lacking either is treated as not
    ''' saved.
    ''' </summary>
    Protected Friend _Tstamp As Integer?
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region

#Region " Zera Objeto "

    Protected Sub ZeraObjeto()
        _CodProcedimento = Nothing
        ' A reset leaves Descricao as String.Empty, which Salva then rejects until a description
        ' is set.
        _Descricao = String.Empty
        _Tstamp = Nothing
    End Sub

#End Region

#Region " Carrega "

    Public Function Carrega(ByVal CodProcedimento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBProcedimento.Carrega(Me, CodProcedimento, Trans)
    End Function

#End Region

#Region " CarregaAK1 "

    ''' <summary>
    ''' FiltroDescricao is the alternate-key value handed to the data layer to find a single
    ''' procedure.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroDescricao As String, _
                               Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBProcedimento.CarregaAK1(Me, FiltroDescricao, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, _
                               ByVal Filtro As FiltroProcedimento, _
                               Optional ByVal nMaxReg As Integer = 0, _
                               Optional ByVal Trans As Object = Nothing)
        DBProcedimento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                               ByVal Filtro As FiltroProcedimento, _
                               ByVal oExceptionList As Object, _
                               Optional ByVal nMaxReg As Integer = 0, _
                               Optional ByVal Trans As Object = Nothing)
        DBProcedimento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

#End Region

#Region " CarregaArray "

    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimento, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOProcedimento()
        Return DBProcedimento.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

    ''' <summary>
    ''' Uses the same filter and limit as CarregaArray, but returns the rows as a DataTable instead
    ''' of objects.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimento, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As Data.DataTable
        Return DBProcedimento.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

#Region " Salva "

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        ' VB string equality treats Nothing as equal to String.Empty, so both an unset and an
        ' empty description stop the save here.
        If _Descricao = String.Empty Then
            Throw New ApplicationException("Descricao: Campo obrigatório não preenchido.")
        End If

        DBProcedimento.Salva(Me, Trans)

    End Sub

#End Region

#Region " Remove "

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        If _CodProcedimento Is Nothing Then
            Throw New ApplicationException("Este procedimento ainda não foi salvo no banco de dados para poder ser " & _
                                           "removido.")
        End If

        ' Both the code and the timestamp must be present, and either one missing gives the same
        ' message.
        If _Tstamp Is Nothing Then
            Throw New ApplicationException("Este procedimento ainda não foi salvo no banco de dados para poder ser " & _
                                           "removido.")
        End If

        DBProcedimento.Remove(Me, Trans)

    End Sub

#End Region

End Class
