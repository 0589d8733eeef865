''' <summary>
''' Represents one parameter of a custom query as a business object, and hands its loading, saving
''' and removal to a per-instance data-access field together with the object itself and an optional
''' transaction. Two enumerations define the allowed parameter types and input forms. Shared helpers
''' turn each enumeration into either list items for a control or a two-column DataTable, so codes
''' and names come from one place. Single-record loads fill this instance's properties, while the
''' array, DataTable and list methods return or display many records chosen by a filter. Salva
''' truncates the date bounds to whole days before persisting.
''' </summary>
Public Class BOParametro_ConsultaCustomizada
    ''' <summary>
    ''' Each instance owns its own data-access object, and every instance method forwards to it with
    ''' Me so the data layer reads or fills these properties.
    ''' </summary>
    Private meuDB As New DBParametro_ConsultaCustomizada

    ''' <summary>
    ''' These integer values are the codes emitted by the list and table helpers below, so
    ''' renumbering a member changes the codes they produce.
    ''' </summary>
    Public Enum eTipoParametro
        Texto = 1
        Inteiro = 2
        Valor = 3
        Data = 4
        Booleano = 5
    End Enum

    ''' <summary>
    ''' oList is late-bound, so any object exposing Items with Clear and add works. The method
    ''' clears it, then adds one item per member in ascending value order, with the member name as
    ''' text and its integer code as value, for example Texto with 1.
    ''' </summary>
    Public Shared Sub CarregaListaTipoParametro(ByRef oList As Object)
        oList.Items.Clear()
        For Each eTipoParam As Integer In [Enum].GetValues(GetType(BOParametro_ConsultaCustomizada.eTipoParametro))
            Dim tipoParam As BOParametro_ConsultaCustomizada.eTipoParametro = eTipoParam
            Dim oItem As New SyleNia.ListItem(tipoParam.ToString, eTipoParam)
            oList.Items.add(oItem)
        Next
    End Sub

    ''' <summary>
    ''' Because the table is passed ByRef, it is replaced by a new one, and any table passed in is
    ''' discarded rather than filled. The description column has no DataType set, so it defaults to
    ''' String. The result holds five rows, from 1 Texto to 5 Booleano.
    ''' </summary>
    Public Shared Sub GeraTabelaTipoParametro(ByRef prmTabela As DataTable)
        prmTabela = New DataTable

        Dim codigo As New DataColumn
        codigo.ColumnName = "COD_TIPO_PARAMETRO"
        codigo.DataType = GetType(Integer)
        prmTabela.Columns.Add(codigo)
        Dim descricao As New DataColumn
        descricao.ColumnName = "DESCR_TIPO_PARAMETRO"
        prmTabela.Columns.Add(descricao)

        For Each eTipoParam As Integer In [Enum].GetValues(GetType(BOParametro_ConsultaCustomizada.eTipoParametro))
            Dim newRow As DataRow = prmTabela.NewRow
            newRow("COD_TIPO_PARAMETRO") = eTipoParam
            Dim tipoParam As BOParametro_ConsultaCustomizada.eTipoParametro = eTipoParam
            newRow("DESCR_TIPO_PARAMETRO") = tipoParam.ToString
            prmTabela.Rows.Add(newRow)
        Next

        prmTabela.TableName = "CONSULTAS_PARAMETROS_TIPOS"
    End Sub

    Public Enum eFormaParametro
        TextBox = 1
        ComboBox = 2
        CheckBox = 3
    End Enum

    ''' <summary>
    ''' Uses the same pattern as CarregaListaTipoParametro to produce three items, from TextBox 1 to
    ''' CheckBox 3.
    ''' </summary>
    Public Shared Sub CarregaListaFormaParametro(ByRef oList As Object)
        oList.Items.Clear()
        For Each eFormaParam As Integer In [Enum].GetValues(GetType(BOParametro_ConsultaCustomizada.eFormaParametro))
            Dim FormaParam As BOParametro_ConsultaCustomizada.eFormaParametro = eFormaParam
            Dim oItem As New SyleNia.ListItem(FormaParam.ToString, eFormaParam)
            oList.Items.add(oItem)
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh three-row table of code and member name, replacing any table the caller
    ''' passed.
    ''' </summary>
    Public Shared Sub GeraTabelaFormaParametro(ByRef prmTabela As DataTable)
        prmTabela = New DataTable

        Dim codigo As New DataColumn
        codigo.ColumnName = "COD_FORMA_PARAMETRO"
        codigo.DataType = GetType(Integer)
        prmTabela.Columns.Add(codigo)
        Dim descricao As New DataColumn
        descricao.ColumnName = "DESCR_FORMA_PARAMETRO"
        prmTabela.Columns.Add(descricao)

        For Each eFormaParam As Integer In [Enum].GetValues(GetType(BOParametro_ConsultaCustomizada.eFormaParametro))
            Dim newRow As DataRow = prmTabela.NewRow
            newRow("COD_FORMA_PARAMETRO") = eFormaParam
            Dim FormaParam As BOParametro_ConsultaCustomizada.eFormaParametro = eFormaParam
            newRow("DESCR_FORMA_PARAMETRO") = FormaParam.ToString
            prmTabela.Rows.Add(newRow)
        Next

        prmTabela.TableName = "CONSULTAS_PARAMETROS_FORMAS"
    End Sub

#Region " Campos "
    ''' <summary>
    ''' Nullable properties let HasValue mark unset values, and Remove depends on that for
    ''' CodConsultaParametro and TStamp.
    ''' </summary>
    Public Property CodConsultaParametro As Nullable(Of Integer)
    Public Property CodConsulta As Nullable(Of Integer)
    Public Property NomeParametro As String
    Public Property RotuloParametro As String
    Public Property CodTipoParametro As Nullable(Of Integer)
    Public Property CodFormaParametro As Nullable(Of Integer)
    Public Property Obrigatorio As Nullable(Of Boolean)
    Public Property MenorData As Nullable(Of DateTime)
    Public Property MaiorData As Nullable(Of DateTime)
    Public Property MenorDecimal As Nullable(Of Decimal)
    Public Property MaiorDecimal As Nullable(Of Decimal)
    Public Property ConsultaOrigemCombo As String
    Public Property TStamp As Nullable(Of Integer)
#End Region

#Region " Interface Pública"

    ''' <summary>
    ''' Returns the data layer's Boolean result of loading this instance by its code.
    ''' </summary>
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return meuDB.Carrega(Me, Cod, Trans)
    End Function

    Public Function CarregaAK1(ByVal prmDescricaoTipoInsumo As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return meuDB.CarregaAK1(Me, prmDescricaoTipoInsumo, Trans, Nothing)
    End Function

    Public Function CarregaArray(ByVal Filtro As FiltroParametro_ConsultaCustomizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOParametro_ConsultaCustomizada()
        Return meuDB.CarregaArray(Of BOParametro_ConsultaCustomizada, FiltroParametro_ConsultaCustomizada)(Filtro, nMaxReg, Trans)
    End Function

    Public Function CarregaDT(ByVal Filtro As FiltroParametro_ConsultaCustomizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return meuDB.CarregaDT(Of FiltroParametro_ConsultaCustomizada)(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' A missing filter becomes a default one. Its MaxReg, when set, is passed as the row cap, and
    ''' otherwise 0 is passed. Each item shows NomeParametro and carries the code as a string, and
    ''' .Value throws InvalidOperationException for a record with no CodConsultaParametro.
    ''' </summary>
    Public Sub CarregaLista(ByVal ctrlComItems As Object, Optional ByVal prmFiltro As FiltroParametro_ConsultaCustomizada = Nothing, Optional ByVal prmTrans As Object = Nothing)
        If prmFiltro Is Nothing Then prmFiltro = New FiltroParametro_ConsultaCustomizada

        Dim meusObjetos() As BOParametro_ConsultaCustomizada

        Dim nMaxReg As Integer = 0
        If prmFiltro.MaxReg.HasValue Then nMaxReg = prmFiltro.MaxReg.Value

        meusObjetos = CarregaArray(prmFiltro, nMaxReg, prmTrans)

        ctrlComItems.Items.Clear()
        For Each obj As BOParametro_ConsultaCustomizada In meusObjetos
            ctrlComItems.Items.Add(New SyleNia.ListItem(obj.NomeParametro, CStr(obj.CodConsultaParametro.Value)))
        Next
    End Sub

    ''' <summary>
    ''' Strips the time part of both date bounds in place before saving, so a bound at 15:30 becomes
    ''' midnight of the same day. The change remains on this instance after the call.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If MenorData.HasValue Then MenorData = MenorData.Value.Date

        If MaiorData.HasValue Then MaiorData = MaiorData.Value.Date

        meuDB.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both CodConsultaParametro and TStamp must be set, or this throws before the data layer is called.
        If Not Me.CodConsultaParametro.HasValue Then Throw New ApplicationException("Este " & meuDB.NomeDoBO & " ainda não foi salvo no banco de dados para poder ser removido.")
        If Not Me.TStamp.HasValue Then Throw New ApplicationException("Este " & meuDB.NomeDoBO & "  ainda não foi salvo no banco de dados para poder ser removido.")

        meuDB.Remove(Me, Trans)
    End Sub

#End Region

    ''' <summary>
    ''' Converts the table's rows into a list of this type through the generic data-layer method.
    ''' </summary>
    Public Function MontaListaAPartirDeDatatable(ByVal prmDatatable As DataTable) As List(Of BOParametro_ConsultaCustomizada)
        Return meuDB.MontaListaAPartirDeDatatable(Of BOParametro_ConsultaCustomizada)(prmDatatable)
    End Function

End Class
