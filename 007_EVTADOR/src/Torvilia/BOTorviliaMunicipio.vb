' Holds one row linking a city code and a locality code to a municipality number with a synonym
' flag. Loading, listing, saving and removing are forwarded to the shared DBTorviliaMunicipio
' methods with the optional Trans object. Besides the main key, it offers two alternate-key
' lookups, by CodCidade and by CodLocalidade. Salva requires all four data fields, and Remove
' requires CodTorviliaMunicipio.
Imports TeldeRex

Namespace Torvilia
Public Class BOTorviliaMunicipio

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Dimensionamento dos membros da classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Friend _CodTorviliaMunicipio As Integer?
    ''' <summary>
    ''' Stored as Integer?, and CarregaAK1 takes a plain Integer for the same code.
    ''' </summary>
    Protected Friend _CodCidade As Integer?
    Protected Friend _CodLocalidade As Integer?
    ''' <summary>
    ''' Required by Salva. Only HasValue is checked, so any Integer, including 0, is accepted.
    ''' </summary>
    Protected Friend _Municipio As Integer?
    ''' <summary>
    ''' Boolean? has three states. Salva rejects Nothing, so False must be set explicitly for a
    ''' record that is not a synonym.
    ''' </summary>
    Protected Friend _Sinonimo As Boolean?

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Propriedades Publicas da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Property Municipio As Integer?
        Get
            Return _Municipio
        End Get
        Set(value As Integer?)
            _Municipio = value
        End Set
    End Property

    Public Property CodTorviliaMunicipio As Integer?
        Get
            Return _CodTorviliaMunicipio
        End Get
        Set(value As Integer?)
            _CodTorviliaMunicipio = value
        End Set
    End Property

    Public Property CodCidade As Integer?
        Get
            Return _CodCidade
        End Get
        Set(value As Integer?)
            _CodCidade = value
        End Set
    End Property


    Public Property CodLocalidade As Integer?
        Get
            Return _CodLocalidade
        End Get
        Set(value As Integer?)
            _CodLocalidade = value
        End Set
    End Property

    Public Property Sinonimo As Boolean?
        Get
            Return _Sinonimo
        End Get
        Set(value As Boolean?)
            _Sinonimo = value
        End Set
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Protegidos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Protected Sub ZeraObjeto()

        ' Clears all five fields. Sinonimo returns to Nothing rather than False, so Salva throws
        ' until it is set again.
        _CodTorviliaMunicipio = Nothing
        _CodCidade = Nothing
        _CodLocalidade = Nothing
        _Municipio = Nothing
        _Sinonimo = Nothing

    End Sub

    Public Function Carrega(CodTorviliaMunicipio As Integer, Optional Trans As Object = Nothing) As Boolean
        ' Returns the Boolean from DBTorviliaMunicipio.Carrega after handing it Me and the key.
        Return DBTorviliaMunicipio.Carrega(Me, CodTorviliaMunicipio, Trans)
    End Function

    Public Function CarregaAK1(CodCidade As Integer, Optional Trans As Object = Nothing) As Boolean
        ' First alternate lookup, by city code. It passes Me, so the result lands in this
        ' instance.
        Return DBTorviliaMunicipio.CarregaAK1(Me, CodCidade, Trans)
    End Function

    Public Function CarregaAK2(CodLocalidade As Integer, Optional Trans As Object = Nothing) As Boolean
        ' Second alternate lookup, by locality code. It also passes Me, so both alternate-key
        ' loads write into this same instance.
        Return DBTorviliaMunicipio.CarregaAK2(Me, CodLocalidade, Trans)
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Publicos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Shared Function CarregaArray(Filtro As FiltroTorviliaMunicipio, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaMunicipio()
        ' Forwards the filter, nMaxReg (default 0) and Trans and returns the resulting array as
        ' is.
        Return DBTorviliaMunicipio.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' Fields are checked in this order, so only the first missing one is reported. The key
        ' CodTorviliaMunicipio is not required, so a record without a key can still be saved.
        If Not _CodCidade.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaMunicipiosColCod_Cidade")))
        If Not _CodLocalidade.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaMunicipiosColCod_Localidade")))
        If Not _Municipio.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaMunicipiosColMunicipio")))
        ' Checking HasValue instead of the value lets False through. Only an unset flag is
        ' refused.
        If Not _Sinonimo.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaMunicipiosColSinonimo")))
        ' Runs once all four checks pass.
        DBTorviliaMunicipio.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' A record whose key was never set throws here before DBTorviliaMunicipio.Remove runs.
        If Not _CodTorviliaMunicipio.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_MUNICIPIOSingular")))
        DBTorviliaMunicipio.Remove(Me, Trans)
    End Sub

End Class
End Namespace
