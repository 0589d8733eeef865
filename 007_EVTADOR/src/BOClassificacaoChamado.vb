' Represents one link row between a chamado and a classification, carrying both keys and its own
' key, CodClassChamado. Loading, list queries, bulk saves, removal and the identity lookup are
' forwarded to EVTADOR.DBClassificacaoChamado, with the object itself passed in to be filled or
' read. The Chamado and Classificacao properties lazily load and cache the referenced BOChamado
' and BOClassificacao. Each reload follows the current key field and this object's CurrentDB.
' Carrega and ZeraObjeto drop these caches so that later reads fetch fresh copies.
Imports TrueLog
Imports System.Data.SqlClient

Imports EVTADOR.TrueDT
Imports EVTADOR.TrueDate
Imports TeldeRex

Public Class BOClassificacaoChamado


#Region "Propriedades"
    ''' <summary>
    ''' Passed on to the cached BOChamado and BOClassificacao each time they are created or
    ''' reloaded; a change here reaches a cached object only on its next reload.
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

    Protected Friend _CodChamado As System.Nullable(Of Integer)
    Public Property CodChamado() As System.Nullable(Of Integer)
        Get
            CodChamado = _CodChamado
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodChamado = Value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind the Chamado property; it is Nothing until the first read or after it is
    ''' cleared.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado
    Public ReadOnly Property Chamado() As BOChamado
        Get
            ' bExec records whether the cache must be rebuilt: when there is no cached object,
            ' when this key is empty, when the cached key is empty, or when the two keys differ.
            Dim bExec As Boolean = False
            If Me._refCodChamado Is Nothing Then
                Me._refCodChamado = New BOChamado()
                Me._refCodChamado.CurrentDB = Me._DefaultDB
                bExec = True
            End If
            ' Each step runs only while bExec is False, so by the time the keys are compared at
            ' Value, both are known to be non-Nothing.
            If Not bExec And Me._CodChamado Is Nothing Then
                bExec = True
            End If
            If Not bExec And Me._refCodChamado.CodChamado Is Nothing Then
                bExec = True
            End If
            If Not bExec Then
                ' Example: the cache holds chamado 5 and CodChamado is now 7, so the keys differ
                ' and chamado 7 is loaded into the same object.
                If Me._refCodChamado.CodChamado.Value <> Me._CodChamado.Value Then
                    bExec = True
                End If
            End If
            If bExec Then
                ' When there is no key, a blank BOChamado replaces the cache instead of being
                ' loaded, so callers still get an object rather than Nothing.
                If Me._CodChamado Is Nothing Then
                    Me._refCodChamado = New BOChamado()
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                    ' The cached object is reused and reloaded in place, and the Boolean result of
                    ' Carrega is not looked at here.
                    Me._refCodChamado.Carrega(Me._CodChamado.Value, Nothing, Nothing)
                End If
            End If
            Return Me._refCodChamado
        End Get
    End Property

    Protected Friend _CodClassChamado As System.Nullable(Of Integer)
    Public Property CodClassChamado() As System.Nullable(Of Integer)
        Get
            CodClassChamado = _CodClassChamado
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodClassChamado = Value
        End Set
    End Property

    Protected Friend _CodClassificacao As System.Nullable(Of Integer)
    Public Property CodClassificacao() As System.Nullable(Of Integer)
        Get
            CodClassificacao = _CodClassificacao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodClassificacao = Value
        End Set
    End Property

    Protected Friend _refCodClassificacao As BOClassificacao
    ''' <summary>
    ''' Follows the same caching rules as Chamado: a BOClassificacao is loaded by CodClassificacao
    ''' only when the cache is missing, either key is empty, or the keys differ. With
    ''' CodClassificacao 3 and a cached classification 3, for example, the cached object is returned
    ''' without touching the database.
    ''' </summary>
    Public ReadOnly Property Classificacao() As BOClassificacao
        Get
            Dim bExec As Boolean = False
            If Me._refCodClassificacao Is Nothing Then
                Me._refCodClassificacao = New BOClassificacao()
                Me._refCodClassificacao.CurrentDB = Me._DefaultDB
                bExec = True
            End If
            If Not bExec And Me._CodClassificacao Is Nothing Then
                bExec = True
            End If
            If Not bExec And Me._refCodClassificacao.CodClassificacao Is Nothing Then
                bExec = True
            End If
            If Not bExec Then
                If Me._refCodClassificacao.CodClassificacao.Value <> Me._CodClassificacao.Value Then
                    bExec = True
                End If
            End If
            If bExec Then
                If Me._CodClassificacao Is Nothing Then
                    Me._refCodClassificacao = New BOClassificacao()
                    Me._refCodClassificacao.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodClassificacao.CurrentDB = Me._DefaultDB
                    ' No transaction is passed on, so this reload runs outside any transaction the
                    ' caller may hold.
                    Me._refCodClassificacao.Carrega(Me._CodClassificacao.Value)
                End If
            End If
            Return Me._refCodClassificacao
        End Get
    End Property

#End Region

#Region "Metodos Locais Publicos"

#Region "Construtores"
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Clears the three keys and both caches; CurrentDB and SaveAs keep their current values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChamado = Nothing
        Me._refCodChamado = Nothing
        _CodClassChamado = Nothing
        _CodClassificacao = Nothing
        Me._refCodClassificacao = Nothing
    End Sub
#End Region

#Region "Carregas"
    Public Function Carrega(CodClassChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim blnReturn As Boolean = EVTADOR.DBClassificacaoChamado.Carrega(Me, CodClassChamado, Trans)

        ' The row was just reread, but a cached referenced object with the same key would
        ' otherwise be kept. Clearing both caches makes the next read of Chamado or Classificacao
        ' load fresh data.
        Me._refCodChamado = Nothing
        Me._refCodClassificacao = Nothing
        Return blnReturn
    End Function
    ''' <summary>
    ''' Unlike Carrega, this leaves the caches in place; the getters still reload whenever the
    ''' loaded keys differ from the cached ones.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChamado As System.Nullable(Of Integer), ByVal CodClassificacao As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Return EVTADOR.DBClassificacaoChamado.CarregaAK1(Me, CodChamado, CodClassificacao, Trans)
    End Function
    ''' <summary>
    ''' Passes Nothing as the exception list, so it matches CarregaListaAK1Excecao.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        EVTADOR.DBClassificacaoChamado.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroClassificacaoChamado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        EVTADOR.DBClassificacaoChamado.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    ''' <summary>
    ''' Of the list loaders, only this one lets the caller choose the database; Dentro goes through
    ''' to the database class unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodChamado(ByVal oList As Object, ByVal CodChamado As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        EVTADOR.DBClassificacaoChamado.CarregaListaFKCodChamado(oList, CodChamado, Dentro, Filtro, nMaxReg, Trans, UseDB)
    End Sub
    Public Shared Sub CarregaListaFKCodClassificacao(ByVal oList As Object, ByVal CodClassificacao As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        EVTADOR.DBClassificacaoChamado.CarregaListaFKCodClassificacao(oList, CodClassificacao, Dentro, Filtro, nMaxReg, Trans)
    End Sub
#End Region

#Region "SalvaLista"
    ''' <summary>
    ''' The bulk save methods take no transaction and pass along only the list and the shared key.
    ''' </summary>
    Public Shared Sub SalvaListaCodChamado(ByVal oList As Object, ByVal CodChamado As System.Nullable(Of Integer))
        EVTADOR.DBClassificacaoChamado.SalvaListaCodChamado(oList, CodChamado)
    End Sub
    Public Shared Sub SalvaListaCodClassificacao(ByVal oList As Object, ByVal CodClassificacao As System.Nullable(Of Integer))
        EVTADOR.DBClassificacaoChamado.SalvaListaCodClassificacao(oList, CodClassificacao)
    End Sub
#End Region

#Region "Save"
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both foreign keys are required before saving, while CodClassChamado may still be
        ' Nothing.
        If Me._CodChamado Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClassificacoesChamadosColCOD_CHAMADO")))
        If Me._CodClassificacao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClassificacoesChamadosColCOD_CLASSIFICACAO")))
        EVTADOR.DBClassificacaoChamado.Salva(Me, Trans)
    End Sub
#End Region

#Region "Remove"
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only the row key is required for removal; unlike BOClassificacao, no row stamp is
        ' checked.
        If Me._CodClassChamado Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLASSIFICACOES_CHAMADOSSingular").ToLower))
        EVTADOR.DBClassificacaoChamado.Remove(Me, Trans)
    End Sub
#End Region

    ''' <summary>
    ''' Returns the filtered rows as a DataTable rather than filling business objects.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return EVTADOR.DBClassificacaoChamado.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function GetIdentity() As Integer
        Return EVTADOR.DBClassificacaoChamado.GetIdentity()
    End Function

#End Region

End Class
