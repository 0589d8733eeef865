' Holds one operation log record in memory and hands loading, listing, saving and removal to
' DBLogOperacao. The caller's optional transaction object is passed through unchanged. Instance
' methods work on the record's own fields, while the shared methods return arrays or DataTables
' selected by a FiltroLogOperacao. Salva and Remove check the fields they depend on before any
' database call, so a rejected record never reaches DBLogOperacao. Pesquisa adds readable names
' for the raw numeric codes after the query returns.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic

Public Class BOLogOperacao
#Region " CLÁUSULAS DE PROPRIEDADES "

    ''' <summary>
    ''' Key of the record. Remove refuses to run while it is empty, so it must come from loading or
    ''' be assigned before removal.
    ''' </summary>
    Protected Friend _CodLo As System.Nullable(Of Integer)
    Protected Friend _CodUsuario As System.Nullable(Of Integer)
    ''' <summary>
    ''' The Horario property has no setter, so only code that can reach this Protected Friend field,
    ''' such as code in the same assembly, can give it a value.
    ''' </summary>
    Protected Friend _Horario As System.Nullable(Of DateTime)
    Protected Friend _Objeto As System.Nullable(Of Integer)
    Protected Friend _ObjetoReferencia As System.Nullable(Of Integer)
    Protected Friend _Operacao As System.Nullable(Of Integer)
    Protected Friend _Pk As System.Nullable(Of Integer)
    Protected Friend _PkReferencia As System.Nullable(Of Integer)
    Protected Friend _Texto As String

#End Region

#Region " PROPRIEDADES DE DADOS "

    Public Property CodLo() As System.Nullable(Of Integer)
        Get
            Return Me._CodLo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._CodLo = Value
        End Set
    End Property

    Public Property CodUsuario() As System.Nullable(Of Integer)
        Get
            Return Me._CodUsuario
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._CodUsuario = Value
        End Set
    End Property

    Public Property Objeto() As System.Nullable(Of Integer)
        Get
            Return Me._Objeto
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Objeto = Value
        End Set
    End Property

    Public Property ObjetoReferencia() As System.Nullable(Of Integer)
        Get
            Return Me._ObjetoReferencia
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._ObjetoReferencia = Value
        End Set
    End Property

    Public Property Operacao() As System.Nullable(Of Integer)
        Get
            Return Me._Operacao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Operacao = Value
        End Set
    End Property

    Public Property Pk() As System.Nullable(Of Integer)
        Get
            Return Me._Pk
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._Pk = Value
        End Set
    End Property

    Public Property PkReferencia() As System.Nullable(Of Integer)
        Get
            Return Me._PkReferencia
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            Me._PkReferencia = Value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return Me._Texto
        End Get
        Set(ByVal Value As String)
            Me._Texto = Value
        End Set
    End Property

    Public ReadOnly Property Horario() As System.Nullable(Of DateTime)
        Get
            Return Me._Horario
        End Get
    End Property

#End Region

#Region " ZERA OBJETO "

    ''' <summary>
    ''' Returns every field to its empty state. Texto becomes String.Empty rather than Nothing, so
    ''' reading it after a reset yields an empty string.
    ''' </summary>
    Protected Sub ZeraObjeto()

        Me._CodLo = Nothing
        Me._CodUsuario = Nothing
        Me._Horario = Nothing
        Me._Objeto = Nothing
        Me._ObjetoReferencia = Nothing
        Me._Operacao = Nothing
        Me._Pk = Nothing
        Me._PkReferencia = Nothing
        Me._Texto = String.Empty

    End Sub

#End Region

#Region " CARREGA OBJETO "

    ''' <summary>
    ''' Fills this instance from the record with the given key, and returns the Boolean from
    ''' DBLogOperacao.Carrega as it is.
    ''' </summary>
    Public Function Carrega( _
        ByVal CodLo As Integer _
         , Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        Return DBLogOperacao.Carrega( _
            Me _
             , CodLo _
             , Trans _
        )

    End Function

#End Region

#Region " CARREGA ARRAY "

    Public Shared Function CarregaArray( _
        ByVal Filtro As FiltroLogOperacao _
         , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing _
    ) As BOLogOperacao()

        Return DBLogOperacao.CarregaArray( _
             Filtro _
             , nMaxReg _
             , Trans _
        )

    End Function

#End Region

#Region " CARREGA DT "

    Public Shared Function CarregaDT( _
        ByVal Filtro As FiltroLogOperacao _
         , Optional ByVal nMaxReg As Integer = 0 _
        , Optional ByVal Trans As Object = Nothing _
    ) As DataTable

        Return DBLogOperacao.CarregaDT( _
             Filtro _
             , nMaxReg _
             , Trans _
        )

    End Function

#End Region

#Region " SALVA OBJETO "

    Public Sub Salva( _
        Optional ByVal Trans As Object = Nothing _
    )

        ' CodUsuario and Operacao are the only required fields, and both checks run before
        ' DBLogOperacao.Salva. CodUsuario is tested first, so a record missing both reports only
        ' the user field.
        If Not Me._CodUsuario.HasValue Then
            Throw New System.ApplicationException(String.Concat("Cod Usuario: ", "Campo obrigatório não preenchido."))
        End If

        If Not Me._Operacao.HasValue Then
            Throw New System.ApplicationException(String.Concat("Operação: ", "Campo obrigatório não preenchido."))
        End If

        DBLogOperacao.Salva(Me, Trans)

    End Sub

#End Region

#Region " REMOVE OBJETO "

    Public Sub Remove( _
        Optional ByVal Trans As Object = Nothing _
    )

        ' Removal needs the key, so an instance that was never loaded or given a CodLo is rejected
        ' here.
        If Not Me._CodLo.HasValue Then
            Throw New System.ApplicationException("Este log operação ainda não foi salvo no banco de dados para poder ser removido.")
        End If

        DBLogOperacao.Remove(Me, Trans)

    End Sub

#End Region

#Region " PESQUISA "

    Public Shared Function Pesquisa( _
        ByVal Filtro As FiltroLogOperacao _
         , Optional ByVal nMaxReg As Integer = 0 _
         , Optional ByVal Trans As Object = Nothing _
    ) As DataTable

        Dim dt As DataTable = DBLogOperacao.Pesquisa( _
             Filtro _
             , nMaxReg _
             , Trans _
        )

        ' The three name columns are appended to whatever table the query returns.
        ' DataColumnCollection.Add throws DuplicateNameException if the table already has a column
        ' with one of these names.
        dt.Columns.Add("NOME_OPERACAO", GetType(System.String))
        dt.Columns.Add("NOME_OBJETO", GetType(System.String))
        dt.Columns.Add("NOME_OBJETO_REFERENCIA", GetType(System.String))
        Dim Row As DataRow
        ' Each row must have OPERACAO, OBJETO and OBJETO_REFERENCIA columns, because indexing a
        ' missing column throws. A DBNull code leaves its name column as DBNull instead of calling
        ' Valor2Texto. For example, a row with OPERACAO and OBJETO set and OBJETO_REFERENCIA null
        ' gets only NOME_OPERACAO and NOME_OBJETO filled.
        For Each Row In dt.Rows
            If Row("OPERACAO") IsNot DBNull.Value Then
                Row("NOME_OPERACAO") = BOOperacoes.Valor2Texto(CType(Row("OPERACAO"), eOperacoes))
            End If
            If Row("OBJETO") IsNot DBNull.Value Then
                Row("NOME_OBJETO") = BOObjeto.Valor2Texto(CType(Row("OBJETO"), eObjeto))
            End If
            If Row("OBJETO_REFERENCIA") IsNot DBNull.Value Then
                ' The reference code goes through the same eObjeto conversion as OBJETO, so both
                ' object name columns come from BOObjeto.Valor2Texto.
                Row("NOME_OBJETO_REFERENCIA") = BOObjeto.Valor2Texto(CType(Row("OBJETO_REFERENCIA"), eObjeto))
            End If
        Next

        Return dt

    End Function

#End Region

End Class
