''' <summary>
''' Classe gerada automaticamente pela ferramenta de desenvolvimento do SAPH, representa o BO de uma tabela relacional.
''' </summary>
Public Class BOGpsUltLeitura

#Region "ID Padrão de Base de Dados"
    ''' <summary>
    ''' Every new instance starts on eDatabases.GPS; CurrentDB reads and replaces the selector.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.GPS
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
#End Region

#Region "Propriedades do Objeto"
    ''' <summary>
    ''' This record's own key. Remove requires it to have a value.
    ''' </summary>
    Protected Friend _Cod As Integer?
    ''' <summary>
    ''' Codigo da tabela (Auto gerado)
    ''' </summary>
    Public Property Cod() As Integer?
        Get
            Return _Cod
        End Get
        Set(ByVal value As Integer?)
            _Cod = value
        End Set
    End Property

    ''' <summary>
    ''' Code of the BOGPSDado reading this record points to. BOGPSDado.Salva sets it, and Salva here
    ''' requires it.
    ''' </summary>
    Protected Friend _GpsDadosCod As Integer?
    ''' <summary>
    ''' Codigo do dado de GPS mais recente
    ''' </summary>
    Public Property GpsDadosCod() As Integer?
        Get
            Return _GpsDadosCod
        End Get
        Set(ByVal value As Integer?)
            _GpsDadosCod = value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind GpsDado. It is kept only while its Cod matches _GpsDadosCod.
    ''' </summary>
    Protected Friend _refGpsDadosCod As BOGPSDado
    ''' <summary>
    ''' Referência para o GPS Dado associado
    ''' </summary>
    Public ReadOnly Property GpsDado() As BOGPSDado
        Get
            ' The getter reloads when the cache is empty, when _GpsDadosCod is Nothing, when the
            ' cached reading has no Cod, or when the two codes differ. Example: cached Cod 5 with
            ' _GpsDadosCod 7 loads reading 7. With _GpsDadosCod Nothing it returns a new empty
            ' BOGPSDado.
            Dim bRecarrega As Boolean = False
            If _refGpsDadosCod Is Nothing Then
                _refGpsDadosCod = New BOGPSDado
                bRecarrega = True
            End If
            If Not bRecarrega And Not Me._GpsDadosCod.HasValue Then
                bRecarrega = True
            End If
            If Not bRecarrega And Not _refGpsDadosCod.Cod.HasValue Then
                bRecarrega = True
            End If
            ' Reached with bRecarrega False only when both codes have values, so both .Value reads
            ' run only then.
            If Not bRecarrega Then
                If _refGpsDadosCod.Cod.Value <> Me._GpsDadosCod.Value Then
                    bRecarrega = True
                End If
            End If
            If bRecarrega Then
                If Not Me._GpsDadosCod.HasValue Then
                    _refGpsDadosCod = New BOGPSDado
                Else
                    ' Loads into the existing cached instance without a transaction, even when the
                    ' caller is inside one.
                    _refGpsDadosCod.Carrega(Me._GpsDadosCod.Value)
                End If
            End If
            Return _refGpsDadosCod
        End Get
    End Property

    Protected Friend _GpsId As String
    ''' <summary>
    ''' Identificador do coletor GPS, visível externamente
    ''' </summary>
    Public Property GpsId() As String
        Get
            Return _GpsId
        End Get
        Set(ByVal value As String)
            ' Same 100-character limit as BOGPSDado.GpsId; longer values throw and leave _GpsId
            ' unchanged.
            If value.Length > 100 Then
                Throw New System.ApplicationException(String.Format("GpsId só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsId = value
        End Set
    End Property

#End Region

#Region "Construtores do Objeto"

    ''' <summary>
    ''' Also clears the cached reading, so the next GpsDado access rebuilds it.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Cod = Nothing
        _GpsDadosCod = Nothing
        _refGpsDadosCod = Nothing
        _GpsId = String.Empty
    End Sub
#End Region


#Region "Métodos da Classe"

    ''' <summary>
    ''' Clearing the cache after loading forces the next GpsDado access to follow the pointer just
    ''' read.
    ''' </summary>
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBGpsUltLeitura.Carrega(Me, Cod, Trans)
        Me._refGpsDadosCod = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Finds the record for a collector id; BOGPSDado.Salva uses this to locate the pointer. The
    ''' cache is not cleared here, but the code comparison in GpsDado still reloads it when the
    ''' pointer changed.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroGpsId As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGpsUltLeitura.CarregaAK1(Me, FiltroGpsId, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGpsUltLeitura.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGpsUltLeitura, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGpsUltLeitura.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGpsUltLeitura()
        Return DBGpsUltLeitura.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGpsUltLeitura.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDTGpsDados(ByVal Filtro As FiltroGpsUltLeitura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGpsUltLeitura.CarregaDTGpsDados(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' iMinutos, nMaxReg and Trans are forwarded unchanged to DBGpsUltLeitura.
    ''' </summary>
    Public Shared Function CarregaGPSIDComDadosRecentes(ByVal iMinutos As Integer, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGpsUltLeitura.CarregaGPSIDComDadosRecentes(iMinutos, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaMaxCodGPSDados(ByVal filtro As FiltroGpsUltLeitura, Optional ByVal Trans As Object = Nothing) As Integer?
        Return DBGpsUltLeitura.CarregaMaxCodGPSDados(filtro, Trans)
    End Function

    ''' <summary>
    ''' Both the pointer code and GpsId are required; an empty or Nothing GpsId fails. Exceptions
    ''' propagate here, but BOGPSDado.Salva catches them when it is the caller.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not Me._GpsDadosCod.HasValue Then
            Throw New System.ApplicationException("GpsUltLeitura.GpsDadosCod: Campo obrigatório não preenchido.")
        ElseIf _GpsId = String.Empty Then
            Throw New System.ApplicationException("GpsUltLeitura.GpsId: Campo obrigatório não preenchido.")
        Else
            DBGpsUltLeitura.Salva(Me, Trans)
        End If
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._Cod.HasValue = False Then
            Throw New System.ApplicationException("Esta gpsultleitura ainda não foi salva no banco de dados para poder ser removida.")
        Else
            DBGpsUltLeitura.Remove(Me, Trans)
        End If
    End Sub

    ''' <summary>
    ''' The GPS ids arrive as a single String and are forwarded unchanged; the result is a List(Of
    ''' String).
    ''' </summary>
    Public Shared Function VerificaGPSIDComLeitura(ByVal iMinutos As Integer, ByVal ListaGPSIDs As String, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of String)
        Return DBGpsUltLeitura.VerificaGPSIDComLeitura(iMinutos, ListaGPSIDs, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Here the exception list is a String, unlike the Object-typed exception lists of
    ''' CarregaListaAK1Excecao.
    ''' </summary>
    Public Shared Function BuscaGPSIDSEquipesVeiculos(ByVal iMinutos As Integer, oExceptionList As String, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of String)
        Return DBGpsUltLeitura.BuscaGPSIDSEquipesVeiculos(iMinutos, oExceptionList, nMaxReg, Trans)
    End Function

#End Region


End Class
