' Represents one record that links a material type (CodMt) to a second material type
' (CodMtInsumo), with a unit and a quantity. Every load, query, save and delete goes to
' DBMaterialInsumo. The two material-type references and the unit are cached objects. The
' read-only properties reload them from the MAT database whenever a cache is missing or disagrees
' with its stored code. A record can be loaded by CodMi or by the CodMt and CodMtInsumo pair, and
' Salva checks all four required fields before writing.
Imports System
Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' Fields are Protected Friend, so other code in the same assembly can read and set them without
''' going through the property setters.
''' </summary>
Public Class BOMaterialInsumo

    Protected Friend _Clone As BOMaterialInsumo

    Protected Friend _CodMi As Nullable(Of Int32)
    Protected Friend _CodMt As Nullable(Of Int32)
    Protected Friend _refCodMt As BOMaterialTipo
    Protected Friend _CodMtInsumo As Nullable(Of Int32)
    ''' <summary>
    ''' A separate BOMaterialTipo cache from _refCodMt, so both material types can be held and read
    ''' at the same time.
    ''' </summary>
    Protected Friend _refCodMtInsumo As BOMaterialTipo
    Protected Friend _CodUm As Nullable(Of Int32)
    Protected Friend _refCodUm As BOUnidadeMetrica
    Protected Friend _Quantidade As Nullable(Of Decimal)
    Protected Friend _Tstamp As Nullable(Of Int32)

#Region "Propriedades"

    Public Property CodMi() As Nullable(Of Int32)
        Get
            Return Me._CodMi
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodMi = value
        End Set
    End Property

    Public Property CodMt() As Nullable(Of Int32)
        Get
            Return Me._CodMt
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodMt = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads on demand from the MAT database, following the same missing, empty or different-code
    ''' rule as BOMaterialConsumo.MaterialTipo.
    ''' </summary>
    Public ReadOnly Property MaterialTipo() As BOMaterialTipo
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodMt Is Nothing Then
                Me._refCodMt = New BOMaterialTipo
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodMt.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodMt.CodMt.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodMt.CodMt.Value <> Me._CodMt.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodMt.HasValue Then
                    Me._refCodMt = New BOMaterialTipo
                Else
                    Me._refCodMt.Carrega(Me._CodMt.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodMt
        End Get
    End Property

    Public Property CodMtInsumo() As Nullable(Of Int32)
        Get
            Return Me._CodMtInsumo
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodMtInsumo = value
        End Set
    End Property

    ''' <summary>
    ''' Caches a BOMaterialTipo but compares its CodMt with _CodMtInsumo. Example: CodMt = 4 and
    ''' CodMtInsumo = 9 give two separate objects, loaded with keys 4 and 9.
    ''' </summary>
    Public ReadOnly Property MaterialTipoInsumo() As BOMaterialTipo
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodMtInsumo Is Nothing Then
                Me._refCodMtInsumo = New BOMaterialTipo
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodMtInsumo.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodMtInsumo.CodMt.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodMtInsumo.CodMt.Value <> Me._CodMtInsumo.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodMtInsumo.HasValue Then
                    Me._refCodMtInsumo = New BOMaterialTipo
                Else
                    Me._refCodMtInsumo.Carrega(Me._CodMtInsumo.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodMtInsumo
        End Get
    End Property

    Public Property CodUm() As Nullable(Of Int32)
        Get
            Return Me._CodUm
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodUm = value
        End Set
    End Property

    ''' <summary>
    ''' Same check-and-reload rule, keyed on CodUm. An empty CodUm yields a new empty
    ''' BOUnidadeMetrica instead of Nothing.
    ''' </summary>
    Public ReadOnly Property UnidadeMetrica() As BOUnidadeMetrica
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodUm Is Nothing Then
                Me._refCodUm = New BOUnidadeMetrica
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodUm.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodUm.CodUm.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodUm.CodUm.Value <> Me._CodUm.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodUm.HasValue Then
                    Me._refCodUm = New BOUnidadeMetrica
                Else
                    Me._refCodUm.Carrega(Me._CodUm.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodUm
        End Get
    End Property

    Public Property Quantidade() As Nullable(Of Decimal)
        Get
            Return Me._Quantidade
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            Me._Quantidade = value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return Me._Tstamp
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._Tstamp = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Returns the object to its just-constructed state, including dropping all three caches. The
    ''' next read of a related object then starts from an empty cache.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodMi = Nothing
        Me._CodMt = Nothing
        Me._refCodMt = Nothing
        Me._CodMtInsumo = Nothing
        Me._refCodMtInsumo = Nothing
        Me._CodUm = Nothing
        Me._refCodUm = Nothing
        Me._Quantidade = Nothing
        Me._Tstamp = Nothing

        Me._Clone = Nothing
    End Sub

    Public Function Carrega(ByVal CodMi As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialInsumo.Carrega(Me, CodMi, Opcoes)
    End Function

    ''' <summary>
    ''' Alternate lookup by the (CodMt, CodMtInsumo) pair. Both arguments are nullable and are
    ''' passed to DBMaterialInsumo.CarregaAK1 as given.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodMt As System.Nullable(Of Int32), ByVal CodMtInsumo As System.Nullable(Of Int32), Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialInsumo.CarregaAK1(Me, CodMt, CodMtInsumo, Opcoes)
    End Function

    ''' <summary>
    ''' Uses the same path as CarregaListaAK1Excecao, passing Nothing as the exception list. oList
    ''' is typed Object, so what it must be is settled inside DBMaterialInsumo.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0)
        DBMaterialInsumo.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialInsumo, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0)
        DBMaterialInsumo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOMaterialInsumo()
        Return DBMaterialInsumo.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
        Return DBMaterialInsumo.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Checks run in order and throw on the first empty required field. For example, a record
    ''' lacking both CodMt and CodUm reports only the Material Tipo message.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not _CodMt.HasValue Then Throw New ApplicationException("Material Tipo: Campo obrigatório não preenchido.")
        If Not _CodMtInsumo.HasValue Then Throw New ApplicationException("Insumo: Campo obrigatório não preenchido.")
        If Not _CodUm.HasValue Then Throw New ApplicationException("Unidade: Campo obrigatório não preenchido.")
        If Not _Quantidade.HasValue Then Throw New ApplicationException("Quantidade: Campo obrigatório não preenchido.")
        DBMaterialInsumo.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only a record that already has a CodMi can be deleted.
        If Not Me._CodMi.HasValue Then Throw New ApplicationException("Este material compulsório ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialInsumo.Remove(Me, Opcoes)
    End Sub

#End Region

End Class
