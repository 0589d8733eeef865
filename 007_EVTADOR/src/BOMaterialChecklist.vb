''' <summary>
''' Holds one checklist line: a BOChecklist reached through CodChecklist, a BOMaterialEstoque
''' reached through CodMaterialEstoque, a Conforme flag and an EstoqueObservado amount. Both
''' referenced objects are cached and reloaded on read whenever their codes differ, and ZeraObjeto
''' drops both caches. Single-record work goes to DBMaterialChecklist. SalveAll saves a checklist
''' and then each line through one BOOpcoes built on a MAT transaction. It copies the checklist's
''' code into every line just before saving it, so lines can be built before their checklist has a
''' code.
''' </summary>
Public Class BOMaterialChecklist
    Protected Friend _CodChecklist As Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind Checklist, kept only while its CodChecklist equals _CodChecklist.
    ''' </summary>
    Protected Friend _refCodChecklist As BOChecklist
    Protected Friend _CodMaterialChecklist As Nullable(Of Integer)
    Protected Friend _CodMaterialEstoque As Nullable(Of Integer)
    ''' <summary>
    ''' Cache behind MaterialEstoque, kept only while its CodMaterialEstoque equals
    ''' _CodMaterialEstoque.
    ''' </summary>
    Protected Friend _refCodMaterialEstoque As BOMaterialEstoque
    Protected Friend _Conforme As Nullable(Of Boolean)
    Protected Friend _EstoqueObservado As Nullable(Of Decimal)
    Protected Friend _Tstamp As Nullable(Of Integer)

#Region "Properties"

    Public Property CodChecklist() As Nullable(Of Integer)
        Get
            Return _CodChecklist
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodChecklist = Value
        End Set
    End Property

    ''' <summary>
    ''' Reloads when there is no cache, no CodChecklist, a cached object without a code, or codes
    ''' that differ. For example, CodChecklist 7 over a cached 4 loads 7 into the same instance.
    ''' With CodChecklist Nothing, each read yields a fresh empty BOChecklist.
    ''' </summary>
    Public ReadOnly Property Checklist() As BOChecklist
        Get
            Dim bReload As Boolean = False
            If (_refCodChecklist Is Nothing) Then
                _refCodChecklist = New BOChecklist
                bReload = True
            End If
            If Not (bReload) And Not (_CodChecklist.HasValue) Then bReload = True
            If Not (bReload) And Not (_refCodChecklist.CodChecklist.HasValue) Then bReload = True
            If Not (bReload) Then If (_refCodChecklist.CodChecklist.Value <> _CodChecklist.Value) Then bReload = True

            If (bReload) Then
                If Not (_CodChecklist.HasValue) Then
                    _refCodChecklist = New BOChecklist
                Else
                    ' Passes Nothing for Opcoes, whatever options were used to load this line.
                    _refCodChecklist.Carrega(_CodChecklist.Value, Nothing)
                End If
            End If
            Return _refCodChecklist
        End Get
    End Property


    Public Property CodMaterialChecklist() As Nullable(Of Integer)
        Get
            Return _CodMaterialChecklist
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodMaterialChecklist = Value
        End Set
    End Property

    Public Property CodMaterialEstoque() As Nullable(Of Integer)
        Get
            Return _CodMaterialEstoque
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodMaterialEstoque = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same reload rule as Checklist, keyed on CodMaterialEstoque, so setting that code
    ''' is enough for the next read to fetch the matching BOMaterialEstoque.
    ''' </summary>
    Public ReadOnly Property MaterialEstoque() As BOMaterialEstoque
        Get
            Dim bReload As Boolean = False
            If (_refCodMaterialEstoque Is Nothing) Then
                _refCodMaterialEstoque = New BOMaterialEstoque
                bReload = True
            End If
            If Not (bReload) And Not (_CodMaterialEstoque.HasValue) Then bReload = True
            If Not (bReload) And Not (_refCodMaterialEstoque.CodMaterialEstoque.HasValue) Then bReload = True
            If Not (bReload) Then If (_refCodMaterialEstoque.CodMaterialEstoque.Value <> _CodMaterialEstoque.Value) Then bReload = True

            If (bReload) Then
                If Not (_CodMaterialEstoque.HasValue) Then
                    _refCodMaterialEstoque = New BOMaterialEstoque
                Else
                    _refCodMaterialEstoque.Carrega(_CodMaterialEstoque.Value, Nothing)
                End If
            End If
            Return _refCodMaterialEstoque
        End Get
    End Property

    Public Property Conforme() As Nullable(Of Boolean)
        Get
            Return _Conforme
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Conforme = Value
        End Set
    End Property

    Public Property EstoqueObservado() As Nullable(Of Decimal)
        Get
            Return _EstoqueObservado
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            _EstoqueObservado = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clears both caches along with the codes, so later reads rebuild them instead of returning
    ''' objects from the previous record.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChecklist = Nothing
        _refCodChecklist = Nothing
        _CodMaterialChecklist = Nothing
        _CodMaterialEstoque = Nothing
        _refCodMaterialEstoque = Nothing
        _Conforme = Nothing
        _EstoqueObservado = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodMaterialChecklist As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialChecklist.Carrega(Me, CodMaterialChecklist, Opcoes)
    End Function

    ''' <summary>
    ''' Both parts of the key are nullable and passed through as given, and neither is checked here.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChecklist As Nullable(Of Integer), ByVal CodMaterialEstoque As Nullable(Of Integer), Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBMaterialChecklist.CarregaAK1(Me, CodChecklist, CodMaterialEstoque, Opcoes)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMaterialChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        ' Calls the Excecao variant with Nothing as the exception list.
        DBMaterialChecklist.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub


    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialChecklist, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBMaterialChecklist.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialChecklist()
        Return DBMaterialChecklist.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBMaterialChecklist.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Checks run in order: CodChecklist, then CodMaterialEstoque, then Conforme.
        ' EstoqueObservado and Tstamp may stay Nothing.
        If Not _CodChecklist.HasValue Then _
           Throw New ApplicationException("Checklist : Campo obrigatório não preenchido.")

        If Not _CodMaterialEstoque.HasValue Then _
           Throw New ApplicationException("Material Estoque : Campo obrigatório não preenchido.")

        If Not _Conforme.HasValue Then _
           Throw New ApplicationException("Conforme: Campo obrigatório não preenchido.")

        DBMaterialChecklist.Salva(Me, Opcoes)
    End Sub

    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' CodMaterialChecklist marks a stored line, and the codes Salva requires are not checked
        ' here.
        If Not _CodMaterialChecklist.HasValue Then _
           Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        DBMaterialChecklist.Remove(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Each line's CodChecklist is overwritten with the saved checklist's code, whatever it held
    ''' before.
    ''' </summary>
    Public Shared Sub SalveAll(oChecklist As BOChecklist, ListaMateriaisChecklists As List(Of BOMaterialChecklist))
        ' The transaction is created here and wrapped in a BOOpcoes with bTExterna True, and that
        ' same oOpc is passed to every Salva and Carrega below.
        Dim oTrans As Object = DBControl.CriaTransacao(eDatabases.MAT)
        Dim oOpc As BOOpcoes = New BOOpcoes With {
            .Trans = oTrans,
            .bTExterna = True
        }
        Try
            oOpc.IniciaTransacao()
            oChecklist.Salva(oOpc)
            ' The checklist is reloaded right after saving. If CodChecklist still has no value,
            ' .Value throws inside the Try, so the rollback path runs.
            oChecklist.Carrega(oChecklist.CodChecklist.Value, oOpc)

            ' A Nothing or empty list skips the loop, so only the checklist is saved and
            ' committed.
            If (Not ListaMateriaisChecklists Is Nothing AndAlso ListaMateriaisChecklists.Count > 0) Then
                For Each MaterialChecklist As BOMaterialChecklist In ListaMateriaisChecklists
                    MaterialChecklist.CodChecklist = oChecklist.CodChecklist.Value
                    MaterialChecklist.Salva(oOpc)
                Next
            End If

            ' This line is reached only when the checklist and every line have saved, because the
            ' first failing line leaves the remaining lines unsaved.
            oOpc.CommitTransacao(True)
        Catch ex As Exception
            ' The rollback request covers the checklist and any lines saved before the failure,
            ' and the exception is then rethrown.
            oOpc.RollbackTransacao(True)
            Throw ex
        End Try

    End Sub

End Class
