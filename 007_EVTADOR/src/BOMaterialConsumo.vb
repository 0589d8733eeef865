''' <summary>
''' Holds one material-consumption record as nullable fields and hands every load, query, save and
''' delete to DBMaterialConsumo, keeping only input checks here. Each related entity (material type,
''' unit, manufacturer, prescription, prescription procedure) is kept twice: as a nullable code that
''' callers set, and as a cached object that the matching read-only property fetches from the MAT
''' database on demand. The cache is compared with the code on every read. So setting a code and
''' then reading the related object is enough to get the matching record, with no explicit refresh
''' call. Salva enforces the required codes and the quantity-or-not-used rule before any database
''' call, and Remove refuses a record whose CodMc is still empty.
''' </summary>
Public Class BOMaterialConsumo

    Protected Friend _Clone As BOMaterialInsumo

    ''' <summary>
    ''' Record key. Remove treats an empty value as a record that was never saved, and refuses to
    ''' delete it.
    ''' </summary>
    Protected Friend _CodMc As Nullable(Of Int32)
    ''' <summary>
    ''' Each _Cod field paired with a _ref field is the source of truth. The _ref object is only a
    ''' cache, rebuilt from the code whenever the two disagree.
    ''' </summary>
    Protected Friend _CodMt As Nullable(Of Int32)
    ''' <summary>
    ''' Starts as Nothing and is filled lazily by MaterialTipo. After that it is usually reloaded in
    ''' place, so a caller holding the returned object sees it change after a later read with a
    ''' different CodMt.
    ''' </summary>
    Protected Friend _refCodMt As BOMaterialTipo
    Protected Friend _CodUm As Nullable(Of Int32)
    Protected Friend _refCodUm As BOUnidadeMetrica
    ''' <summary>
    ''' May stay empty only when NaoUtilizado is True; Salva enforces that pairing.
    ''' </summary>
    Protected Friend _Quantidade As Nullable(Of Decimal)
    Protected Friend _CodUsuario As Nullable(Of Int32)
    Protected Friend _CodEquipe As Nullable(Of Int32)
    Protected Friend _CodFabricante As Nullable(Of Int32)
    Protected Friend _refCodFabricante As BOFabricante
    Protected Friend _CodPrescricao As Nullable(Of Int32)
    Protected Friend _refCodPrescricao As BOPrescricao
    Protected Friend _CodPrescricaoProcedimento As Nullable(Of Int32)
    Protected Friend _refCodPrescricaoProcedimento As BOPrescricaoProcedimento
    Protected Friend _CodPaciente As Nullable(Of Int32)
    ''' <summary>
    ''' Protected Friend lets other code in the assembly write this field and _Uid directly. That
    ''' skips the length checks in the property setters.
    ''' </summary>
    Protected Friend _Lote As String
    Protected Friend _DataValidade As Nullable(Of DateTime)
    Protected Friend _DatahoraRegistro As Nullable(Of DateTime)
    Protected Friend _NaoUtilizado As Nullable(Of Boolean)
    Protected Friend _Tstamp As Nullable(Of Int32)
    Protected Friend _Uid As String

#Region "Propriedades"

    Public Property CodMc() As Nullable(Of Int32)
        Get
            Return Me._CodMc
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodMc = value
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
    ''' Returns the material type for the current CodMt. It goes to the database only when the cache
    ''' is missing, holds no code, or holds a different code than _CodMt.
    ''' </summary>
    Public ReadOnly Property MaterialTipo() As BOMaterialTipo
        Get
            ' Marks that the cache must be rebuilt. The checks below only ever set it to True,
            ' never back to False.
            Dim bCarreg As Boolean = False
            If Me._refCodMt Is Nothing Then
                Me._refCodMt = New BOMaterialTipo
                bCarreg = True
            End If
            ' Once a cache exists, an empty CodMt or an unloaded cached object forces the rebuild
            ' step. And evaluates both operands, which works here because _refCodMt can no longer
            ' be Nothing at this point.
            If Not bCarreg And Not Me._CodMt.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodMt.CodMt.HasValue Then bCarreg = True
            If Not bCarreg Then
                ' Reached only when both codes have values, so .Value cannot throw. Example:
                ' _CodMt = 5 and cached CodMt = 3 triggers Carrega(5) on the existing instance.
                ' Equal codes skip the database entirely.
                If Me._refCodMt.CodMt.Value <> Me._CodMt.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                ' With no code, a fresh empty object replaces the cache instead of a load, so the
                ' property never returns Nothing.
                If Not Me._CodMt.HasValue Then
                    Me._refCodMt = New BOMaterialTipo
                Else
                    ' Always reads from eDatabases.MAT, whatever options were used to load this
                    ' record itself.
                    Me._refCodMt.Carrega(Me._CodMt.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodMt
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
    ''' Same check-and-reload rule as MaterialTipo, keyed on CodUm and loading from the MAT
    ''' database.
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

    Public Property CodUsuario() As Nullable(Of Int32)
        Get
            Return Me._CodUsuario
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodUsuario = value
        End Set
    End Property

    Public Property CodEquipe() As Nullable(Of Int32)
        Get
            Return Me._CodEquipe
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodEquipe = value
        End Set
    End Property

    Public Property CodFabricante() As Nullable(Of Int32)
        Get
            Return Me._CodFabricante
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodFabricante = value
        End Set
    End Property

    ''' <summary>
    ''' Same check-and-reload rule, keyed on CodFabricante. An empty CodFabricante yields a new
    ''' empty BOFabricante rather than Nothing.
    ''' </summary>
    Public ReadOnly Property Fabricante() As BOFabricante
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodFabricante Is Nothing Then
                Me._refCodFabricante = New BOFabricante
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodFabricante.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodFabricante.CodFabricante.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodFabricante.CodFabricante.Value <> Me._CodFabricante.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodFabricante.HasValue Then
                    Me._refCodFabricante = New BOFabricante
                Else
                    Me._refCodFabricante.Carrega(Me._CodFabricante.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodFabricante
        End Get
    End Property

    Public Property CodPrescricao() As Nullable(Of Int32)
        Get
            Return Me._CodPrescricao
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodPrescricao = value
        End Set
    End Property

    ''' <summary>
    ''' Same check-and-reload rule, keyed on CodPrescricao. The prescription is also read from the
    ''' MAT database.
    ''' </summary>
    Public ReadOnly Property Prescricao() As BOPrescricao
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodPrescricao Is Nothing Then
                Me._refCodPrescricao = New BOPrescricao
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodPrescricao.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodPrescricao.CodPrescricao.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodPrescricao.CodPrescricao.Value <> Me._CodPrescricao.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodPrescricao.HasValue Then
                    Me._refCodPrescricao = New BOPrescricao
                Else
                    Me._refCodPrescricao.Carrega(Me._CodPrescricao.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodPrescricao
        End Get
    End Property

    Public Property CodPrescricaoProcedimento() As Nullable(Of Int32)
        Get
            Return Me._CodPrescricaoProcedimento
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodPrescricaoProcedimento = value
        End Set
    End Property

    ''' <summary>
    ''' Same check-and-reload rule, keyed on CodPrescricaoProcedimento, with the cached object's own
    ''' CodPrescricaoProcedimento as the comparison key.
    ''' </summary>
    Public ReadOnly Property PrescricaoProcedimento() As BOPrescricaoProcedimento
        Get
            Dim bCarreg As Boolean = False
            If Me._refCodPrescricaoProcedimento Is Nothing Then
                Me._refCodPrescricaoProcedimento = New BOPrescricaoProcedimento
                bCarreg = True
            End If
            If Not bCarreg And Not Me._CodPrescricaoProcedimento.HasValue Then bCarreg = True
            If Not bCarreg And Not Me._refCodPrescricaoProcedimento.CodPrescricaoProcedimento.HasValue Then bCarreg = True
            If Not bCarreg Then
                If Me._refCodPrescricaoProcedimento.CodPrescricaoProcedimento.Value <> Me._CodPrescricaoProcedimento.Value Then
                    bCarreg = True
                End If
            End If
            If bCarreg Then
                If Not Me._CodPrescricaoProcedimento.HasValue Then
                    Me._refCodPrescricaoProcedimento = New BOPrescricaoProcedimento
                Else
                    Me._refCodPrescricaoProcedimento.Carrega(Me._CodPrescricaoProcedimento.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
                End If
            End If
            Return Me._refCodPrescricaoProcedimento
        End Get
    End Property

    Public Property CodPaciente() As Nullable(Of Int32)
        Get
            Return Me._CodPaciente
        End Get
        Set(ByVal value As Nullable(Of Int32))
            Me._CodPaciente = value
        End Set
    End Property

    Public Property Lote() As String
        Get
            Return Me._Lote
        End Get
        Set(ByVal value As String)
            ' The limit is inclusive. A 30-character lot is stored; a 31-character one throws and
            ' leaves the previous value unchanged.
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format("Lote só pode aceitar valores de até 30 caracteres. O valor '{0}' não é válido.", value))
            End If
            Me._Lote = value
        End Set
    End Property

    Public Property DataValidade() As Nullable(Of DateTime)
        Get
            Return Me._DataValidade
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._DataValidade = value
        End Set
    End Property

    Public Property DatahoraRegistro() As Nullable(Of DateTime)
        Get
            Return Me._DatahoraRegistro
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._DatahoraRegistro = value
        End Set
    End Property

    Public Property NaoUtilizado() As Nullable(Of Boolean)
        Get
            Return Me._NaoUtilizado
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            Me._NaoUtilizado = value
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

    Public Property Uid() As String
        Get
            Return Me._Uid
        End Get
        Set(ByVal value As String)
            ' Same rule with a 36-character limit. The rejected value is echoed in the message.
            If value.Length > 36 Then
                Throw New ApplicationException(String.Format("Uid só pode aceitar valores de até 36 caracteres. O valor '{0}' não é válido.", value))
            End If
            Me._Uid = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Fills this instance from the record whose key is passed as CodMi. Returns the Boolean that
    ''' DBMaterialConsumo.Carrega reports.
    ''' </summary>
    Public Function Carrega(ByVal CodMi As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialConsumo.Carrega(Me, CodMi, Opcoes)
    End Function

    ''' <summary>
    ''' MaxReg defaults to 0 and is forwarded unchanged. How 0 is treated is decided by
    ''' DBMaterialConsumo.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOMaterialConsumo()
        Return DBMaterialConsumo.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function Existe(ByVal Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialConsumo.Existe(Filtro, Opcoes)
    End Function

    ''' <summary>
    ''' Overload that selects records by a list of prescription codes instead of a filter object.
    ''' </summary>
    Public Shared Function CarregaArray(lCodPrescricoes As List(Of Integer), Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialConsumo()
        Return DBMaterialConsumo.CarregaArray(lCodPrescricoes, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Returns the filter's selection as a DataTable rather than as business objects, for callers
    ''' that bind or iterate rows directly.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialConsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
        Return DBMaterialConsumo.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Checks run in this order and stop at the first failure, so nothing reaches the database
    ''' unless all three pass.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Not _CodMt.HasValue Then Throw New ApplicationException("Material Tipo: Campo obrigatório não preenchido.")
        If Not _CodUm.HasValue Then Throw New ApplicationException("Unidade: Campo obrigatório não preenchido.")
        ' GetValueOrDefault(False) treats an empty NaoUtilizado as False. Example: Quantidade
        ' empty with NaoUtilizado empty or False throws. Quantidade empty with NaoUtilizado True
        ' is saved.
        If Not _Quantidade.HasValue AndAlso Not _NaoUtilizado.GetValueOrDefault(False) Then Throw New ApplicationException("É necessário informar uma quantidade ou a marca de 'não utilizado'.")
        DBMaterialConsumo.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only a record that already has a CodMc can be deleted. The check runs before
        ' DBMaterialConsumo is called.
        If Not Me._CodMc.HasValue Then Throw New ApplicationException("Este materialconsumo ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialConsumo.Remove(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so the copy shares the cached related objects with
    ''' this instance. Changing a code on one and reading its related object reloads the shared
    ''' instance in place, which changes what the other one holds too.
    ''' </summary>
    Public Function Clone() As BOMaterialConsumo
        Return Me.MemberwiseClone
    End Function

#End Region

End Class
