' Holds one row linking a CID-10 code to a specialty, a habilitation or a habilitation group.
' Every load, list, save and remove is forwarded to the shared DBTorviliaCid10 methods, along with
' the object itself and the optional Trans object. Callers set the properties first and then call
' Salva, which checks the object's own fields before handing it on. Remove needs CodTorviliaCid10
' to hold a value. The fields are nullable, so the checks can tell an unset value from zero.
Imports TeldeRex

Namespace Torvilia
Public Class BOTorviliaCid10

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Dimensionamento dos membros da classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Friend _CodTorviliaCid10 As Integer?
    ''' <summary>
    ''' Protected Friend lets code in the same assembly read and write these fields without going
    ''' through the properties.
    ''' </summary>
    Protected Friend _CodCid10 As Integer?
    ''' <summary>
    ''' Salva accepts the record only when exactly one of these three Guid fields is set.
    ''' </summary>
    Protected Friend _IdEspecialidade As Guid?
    Protected Friend _IdHabilitacao As Guid?
    Protected Friend _IdHabilitacaoGrupo As Guid?

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Propriedades Publicas da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Property CodTorviliaCid10 As Integer?
        Get
            Return _CodTorviliaCid10
        End Get
        Set(value As Integer?)
            _CodTorviliaCid10 = value
        End Set
    End Property

    Public Property CodCid10 As Integer?
        Get
            Return _CodCid10
        End Get
        Set(value As Integer?)
            _CodCid10 = value
        End Set
    End Property

    Public Property IdEspecialidade As Guid?
        Get
            Return _IdEspecialidade
        End Get
        Set(value As Guid?)
            _IdEspecialidade = value
        End Set
    End Property

    Public Property IdHabilitacao As Guid?
        Get
            Return _IdHabilitacao
        End Get
        Set(value As Guid?)
            _IdHabilitacao = value
        End Set
    End Property

    Public Property IdHabilitacaoGrupo As Guid?
        Get
            Return _IdHabilitacaoGrupo
        End Get
        Set(value As Guid?)
            _IdHabilitacaoGrupo = value
        End Set
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Protegidos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Protected Sub ZeraObjeto()

        ' Sets every field back to Nothing, so the HasValue checks in Salva and Remove fail until
        ' the fields are filled again.
        _CodTorviliaCid10 = Nothing
        _CodCid10 = Nothing
        _IdEspecialidade = Nothing
        _IdHabilitacao = Nothing
        _IdHabilitacaoGrupo = Nothing

    End Sub

    ''' <summary>
    ''' Hands Me and the key to DBTorviliaCid10.Carrega and returns its Boolean result unchanged.
    ''' </summary>
    Public Function Carrega(CodTorviliaCid10 As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBTorviliaCid10.Carrega(Me, CodTorviliaCid10, Trans)
    End Function

    ''' <summary>
    ''' Alternate lookup by CID-10 code. The parameter is a String, while the stored CodCid10 is
    ''' Integer?.
    ''' </summary>
    Public Function CarregaAK1(CodCid10 As String, Optional Trans As Object = Nothing) As Boolean
        Return DBTorviliaCid10.CarregaAK1(Me, CodCid10, Trans)
    End Function

    ''' <summary>
    ''' This Shared loader, like the two after it, only passes oList, the Guid and Trans to the
    ''' matching DBTorviliaCid10 method, so it needs no instance.
    ''' </summary>
    Public Shared Sub CarregaListaIdEspecialidade(oList As Object, IdEspecialidade As Guid, Optional Trans As Object = Nothing)
        DBTorviliaCid10.CarregaListaIdEspecialidade(oList, IdEspecialidade, Trans)
    End Sub

    Public Shared Sub CarregaListaIdHabilitacao(oList As Object, IdHabilitacao As Guid, Optional Trans As Object = Nothing)
        DBTorviliaCid10.CarregaListaIdHabilitacao(oList, IdHabilitacao, Trans)
    End Sub

    Public Shared Sub CarregaListaIdHabilitacaoGrupo(oList As Object, IdHabilitacaoGrupo As Guid, Optional Trans As Object = Nothing)
        DBTorviliaCid10.CarregaListaIdHabilitacaoGrupo(oList, IdHabilitacaoGrupo, Trans)
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Publicos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Shared Function CarregaArray(Filtro As FiltroTorviliaCid10, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaCid10()
        ' Returns the array from DBTorviliaCid10.CarregaArray. Filtro, nMaxReg (default 0) and
        ' Trans are passed on unchanged.
        Return DBTorviliaCid10.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' CodCid10 is checked first, so a record missing both it and a valid target reports only
        ' this field. The text ML.Valor returns for the key fills {0}.
        If Not _CodCid10.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaServicoCid10sColCod_Cid10")))

        ' Counts the Guids that are set and demands exactly one. Especialidade alone gives 1+0+0 =
        ' 1 and passes, none gives 0 and throws, and habilitação plus grupo gives 0+1+1 = 2 and
        ' throws.
        If IIf(_IdEspecialidade.HasValue, 1, 0) + IIf(_IdHabilitacao.HasValue, 1, 0) + IIf(_IdHabilitacaoGrupo.HasValue, 1, 0) <> 1 Then Throw New ApplicationException("É necessário que exista ou uma especialidade, ou uma habilitação ou um grupo de haabilitação informado.")

        ' Reached only after both checks pass, so DBTorviliaCid10.Salva never receives a record
        ' without CodCid10 or with anything other than one target.
        DBTorviliaCid10.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' A record whose key was never set cannot be removed. This check throws before
        ' DBTorviliaCid10.Remove is called.
        If Not _CodTorviliaCid10.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_CID10Singular")))
        DBTorviliaCid10.Remove(Me, Trans)
    End Sub

End Class
End Namespace
