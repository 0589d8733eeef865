Imports SyleNia
Imports SAPHDB
Imports System.Data.SqlClient

Public Class BOConsulta

    ''' <summary>
    ''' Each instance owns its own data-access object; loading, saving and removal of the
    ''' consultation row are delegated to it, passing Me so the results land in this object's
    ''' properties.
    ''' </summary>
    Private meuDB As New DBConsulta
    Public Sub New()

    End Sub

    Private _CodConsulta As Nullable(Of Integer)
    ''' <summary>
    ''' Remove and ExportaConsulta throw while this key has no value, the lazy child lists stay
    ''' Nothing, and Salva copies it into every child trecho and parameter it saves.
    ''' </summary>
    Public Property CodConsulta() As Nullable(Of Integer)
        Get
            Return _CodConsulta
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodConsulta = value
        End Set
    End Property

    Private _Nome As String
    ''' <summary>
    ''' Salva rejects a Nome that is null, empty or only whitespace.
    ''' </summary>
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    Private _Banco As Nullable(Of Integer)
    ''' <summary>
    ''' Required by Salva: a consultation without a Banco value fails validation.
    ''' </summary>
    Public Property Banco() As Nullable(Of Integer)
        Get
            Return _Banco
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Banco = value
        End Set
    End Property

    Private _CodDireito As Nullable(Of Integer)
    ''' <summary>
    ''' When set, only users holding this right get the consultation from
    ''' CarregaArrayFiltrandoPorDireitos; when empty, it is returned to everyone.
    ''' </summary>
    Public Property CodDireito() As Nullable(Of Integer)
        Get
            Return _CodDireito
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodDireito = value
        End Set
    End Property

    Private _Descricao As String
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            _Descricao = value
        End Set
    End Property

    Private _SQLBase As String
    ''' <summary>
    ''' Holds the consultation's SELECT. "@" followed by digits refers to a trecho by its CodTrecho,
    ''' and "@" followed by letters refers to a parameter by name, as parsed by the two Referencias
    ''' properties below.
    ''' </summary>
    Public Property SQLBase() As String
        Get
            Return _SQLBase
        End Get
        Set(ByVal value As String)
            _SQLBase = value
        End Set
    End Property

    Private _Ativo As Nullable(Of Boolean)
    Public Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

    Private _TStamp As Nullable(Of Integer)
    ''' <summary>
    ''' Remove and ExportaConsulta treat a missing value as a consultation that was never saved.
    ''' </summary>
    Public Property TStamp() As Nullable(Of Integer)
        Get
            Return _TStamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _TStamp = value
        End Set
    End Property

    Private _lstTrechos As List(Of BOConsultaTrecho_ConsultaCustomizada)
    Public Property lstTrechos() As List(Of BOConsultaTrecho_ConsultaCustomizada)
        Get
            ' Loaded lazily on first read and then cached. Later changes to CodConsulta do not
            ' reload it, and assigning the property replaces the cache.
            If _lstTrechos Is Nothing Then
                ' With no CodConsulta nothing is queried and the getter returns Nothing, so Salva
                ' falls back to an empty list.
                If Me.CodConsulta.HasValue Then
                    Dim filtro As New FiltroConsultaTrecho_ConsultaCustomizada
                    filtro.CodConsulta = Me.CodConsulta

                    Dim o As New BOConsultaTrecho_ConsultaCustomizada
                    Dim arr() As BOConsultaTrecho_ConsultaCustomizada = o.CarregaArray(filtro, Nothing, Nothing)

                    _lstTrechos = New List(Of BOConsultaTrecho_ConsultaCustomizada)(arr)
                End If
            End If
            Return _lstTrechos
        End Get
        Set(ByVal value As List(Of BOConsultaTrecho_ConsultaCustomizada))
            _lstTrechos = value
        End Set
    End Property

    Private _lstParametros As List(Of BOParametro_ConsultaCustomizada)
    Public Property lstParametros() As List(Of BOParametro_ConsultaCustomizada)
        Get
            ' Uses the same lazy, cached loading as lstTrechos, keyed by CodConsulta; it returns
            ' Nothing for an unsaved consultation.
            If _lstParametros Is Nothing Then
                If Me.CodConsulta.HasValue Then
                    Dim filtro As New FiltroParametro_ConsultaCustomizada
                    filtro.CodConsulta = Me.CodConsulta

                    Dim o As New BOParametro_ConsultaCustomizada
                    Dim arr() As BOParametro_ConsultaCustomizada = o.CarregaArray(filtro, Nothing, Nothing)

                    _lstParametros = New List(Of BOParametro_ConsultaCustomizada)(arr)
                End If
            End If
            Return _lstParametros
        End Get
        Set(ByVal value As List(Of BOParametro_ConsultaCustomizada))
            _lstParametros = value
        End Set
    End Property

    ''' <summary>
    ''' Lista com os códigos dos trechos utilizados nessa Consulta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReferenciasATrechos() As List(Of Integer)
        Get
            ' A null SQLBase is treated as empty and gives an empty list. Duplicates and order are
            ' kept: "SELECT a FROM @12 UNION SELECT a FROM @12" yields 12, 12.
            Dim matches As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(If(Me.SQLBase, String.Empty), "@[0-9]+")
            Dim retorno As New List(Of Integer)

            For Each match As Text.RegularExpressions.Match In matches
                ' Drops the leading "@" before converting; a digit run too large for an Integer
                ' makes CInt throw OverflowException.
                retorno.Add(CInt(match.Value.Substring(1)))
            Next

            Return retorno
        End Get
    End Property

    ''' <summary>
    ''' Lista com os nomes dos parâmetros utilizados no SQL Base nessa Consulta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReferenciasAParametrosNoSQLBase() As List(Of String)
        Get
            ' Only letters are captured, so "@Cod1" yields "Cod", "@Data_Ini" yields "Data", and
            ' "@12" yields nothing here. Each occurrence adds one entry.
            Dim matches As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(If(Me.SQLBase, String.Empty), "@[a-zA-Z]+")
            Dim retorno As New List(Of String)

            For Each match As Text.RegularExpressions.Match In matches
                retorno.Add(match.Value.Substring(1))
            Next

            Return retorno
        End Get
    End Property

    ''' <summary>
    ''' Fills this object's properties from the row with key Cod; the Boolean result comes straight
    ''' from the data-access call.
    ''' </summary>
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return meuDB.Carrega(Me, Cod, Trans)
    End Function
    ''' <summary>
    ''' Loads by the alternate key, the consultation name.
    ''' </summary>
    Public Function CarregaAK1(ByVal prmNomeConsulta As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return meuDB.CarregaAK1(Me, prmNomeConsulta, Trans)
    End Function

    ''' <summary>
    ''' nMaxReg and Trans are passed unchanged to the generic loader, which builds one BOConsulta
    ''' per row.
    ''' </summary>
    Public Function CarregaArray(ByVal Filtro As FiltroConsulta, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOConsulta()
        CarregaArray = meuDB.CarregaArray(Of BOConsulta, FiltroConsulta)(Filtro, nMaxReg, Trans)
    End Function

    Public Function CarregaDT(ByVal Filtro As FiltroConsulta, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As DataTable
        CarregaDT = meuDB.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Function CarregaArrayFiltrandoPorDireitos(ByVal prmDireitosUsuario As HashSet(Of Integer), ByVal Filtro As FiltroConsulta, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOConsulta()
        ' Loads with the ordinary filter first and then narrows in memory. nMaxReg therefore
        ' limits the rows before the rights filter, and the result can hold fewer rows than that
        ' limit.
        Dim todasConsultas() As BOConsulta = CarregaArray(Filtro, nMaxReg, Trans)
        Dim listaFiltrada As New List(Of BOConsulta)

        ' Example: with rights {5} and consultations whose CodDireito is Nothing, 5 and 7, the
        ' first two are kept. prmDireitosUsuario is only read for consultations that have a
        ' CodDireito.
        For Each ConsultaAtual In todasConsultas
            If Not ConsultaAtual.CodDireito.HasValue Then
                listaFiltrada.Add(ConsultaAtual)
            ElseIf prmDireitosUsuario.Contains(ConsultaAtual.CodDireito.Value) Then
                listaFiltrada.Add(ConsultaAtual)
            End If
        Next

        Return listaFiltrada.ToArray()
    End Function

    ''' <summary>
    ''' ctrlComItems is late-bound: any object whose Items collection supports Clear and Add works.
    ''' Each item shows Nome and carries CodConsulta as its value text, so every loaded row needs a
    ''' CodConsulta.
    ''' </summary>
    Public Sub CarregaLista(ByVal ctrlComItems As Object, Optional ByVal prmFiltro As FiltroConsulta = Nothing, Optional ByVal prmTrans As Object = Nothing)
        If prmFiltro Is Nothing Then prmFiltro = New FiltroConsulta

        ' The filter's MaxReg becomes the row limit; when it is unset, 0 is passed on.
        Dim nMaxReg As Integer = 0
        If prmFiltro.MaxReg.HasValue Then
            nMaxReg = prmFiltro.MaxReg.Value
        End If

        Dim arrObjetos() As BOConsulta = CarregaArray(prmFiltro, nMaxReg, prmTrans)

        ctrlComItems.Items.Clear()

        For Each obj As BOConsulta In arrObjetos
            ctrlComItems.Items.Add(New ListItem(obj.Nome, CStr(obj.CodConsulta.Value)))
        Next
    End Sub

    ''' <summary>
    ''' Shared by all instances and public, so adding or removing words affects every later Salva.
    ''' The words are matched whole and case-insensitively against SQLBase and every trecho.
    ''' </summary>
    Public Shared lstPalavrasReservadasProibidas As List(Of String) = New List(Of String)(New String() {"DROP", "ALTER", "CREATE", "INSERT", "DELETE", "UPDATE", "TRUNCATE", "EXEC", "EXECUTE", "MERGE"})
    ''' <summary>
    ''' Validates first, gathering every problem into a single ApplicationException message, and
    ''' only then writes. Passing a new trecho or parameter list makes it the full set to persist:
    ''' stored rows missing from it are removed and the rest are inserted or updated.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing,
                     Optional ByVal prmNovaListaDeTrechos As List(Of BOConsultaTrecho_ConsultaCustomizada) = Nothing,
                     Optional ByVal prmNovaListaDeParametros As List(Of BOParametro_ConsultaCustomizada) = Nothing)
        Dim sErros As String = String.Empty
        ' Errors accumulate with line breaks so the user sees all problems at once rather than
        ' only the first.
        If String.IsNullOrWhiteSpace(Me.Nome) Then sErros &= "O Nome da Consulta é de preenchimento obrigatório." & Environment.NewLine
        If String.IsNullOrWhiteSpace(Me.SQLBase) Then
            sErros &= "O SQL Base da Consulta é de preenchimento obrigatório." & Environment.NewLine
        ElseIf Not Me.SQLBase.ToUpper.StartsWith("SELECT ") Then
            sErros &= "O SQL Base da Consulta tem de começar pela palavra 'SELECT'." & Environment.NewLine
        End If
        If Not Me.Banco.HasValue Then sErros &= "O Banco onde a Consulta deve rodar é de preenchimento obrigatório." & Environment.NewLine

        For Each strPalavraReservada As String In lstPalavrasReservadasProibidas
            ' The \b boundaries make this a whole-word test. "UPDATE" is found in "LAST-UPDATE"
            ' but not in "UPDATED_AT", because letters, digits and underscore count as word
            ' characters.
            If Text.RegularExpressions.Regex.IsMatch(If(Me.SQLBase, String.Empty), "\b" & strPalavraReservada & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                sErros &= "A palavra reservada " & strPalavraReservada & " foi encontrada no SQL Base; por favor, corrija!" & Environment.NewLine
            End If
        Next

        'Validar a consistência do SQL Base
        Dim lstTrechosASalvar As List(Of BOConsultaTrecho_ConsultaCustomizada)
        ' References are checked against the list about to be saved. That is the caller's new list
        ' if one is given, otherwise the stored trechos, or an empty list for an unsaved
        ' consultation.
        If prmNovaListaDeTrechos Is Nothing Then
            lstTrechosASalvar = If(Me.lstTrechos, New List(Of BOConsultaTrecho_ConsultaCustomizada)())
        Else
            lstTrechosASalvar = prmNovaListaDeTrechos
        End If
        For Each intRef As Integer In Me.ReferenciasATrechos
            ' Matching is by CodTrecho: a reference @7 with no trecho whose CodTrecho is 7
            ' produces an error.
            If lstTrechosASalvar.Exists(Function(item) item.CodTrecho = intRef) = False Then
                sErros &= "SQL Base tem uma referência ao Trecho @" & intRef & " - Trecho @" & intRef & " não encontrado no cadastro de Trechos." & Environment.NewLine
            End If
        Next

        'Validar a consistência do SQL de cada trecho
        For Each strPalavraReservada As String In lstPalavrasReservadasProibidas
            For Each oTrecho As BOConsultaTrecho_ConsultaCustomizada In lstTrechosASalvar
                ' This also runs over trechos that SQLBase does not reference.
                If Text.RegularExpressions.Regex.IsMatch(oTrecho.TrechoSQL, "\b" & strPalavraReservada & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    sErros &= "A palavra reservada " & strPalavraReservada & " foi encontrada no Trecho " & oTrecho.CodTrecho & "; por favor, corrija!" & Environment.NewLine
                End If
            Next
        Next

        Dim lstParametrosASalvar As List(Of BOParametro_ConsultaCustomizada)
        If prmNovaListaDeParametros Is Nothing Then
            lstParametrosASalvar = If(Me.lstParametros, New List(Of BOParametro_ConsultaCustomizada)())
        Else
            lstParametrosASalvar = prmNovaListaDeParametros
        End If

        'Validar a consistência dos parâmetros utilizados no SQL Base
        For Each strParametro As String In Me.ReferenciasAParametrosNoSQLBase
            ' Parameter names are compared ignoring case, so @codcliente matches a parameter named
            ' CodCliente.
            If lstParametrosASalvar.Exists(Function(item) item.NomeParametro.ToUpper = strParametro.ToUpper) = False Then
                sErros &= "SQL Base tem uma referência ao Parâmetro @" & strParametro & " - Parâmetro @" & strParametro & " não encontrado no cadastro de Parâmetros." & Environment.NewLine
            End If
        Next

        'Validar a consistência dos parâmetros utilizados nos SQLs de Trecho também
        For Each oTrecho As BOConsultaTrecho_ConsultaCustomizada In lstTrechosASalvar
            ' Each trecho's parameter references come from its own ReferenciasAParametros and are
            ' checked against the same parameter list as SQLBase.
            For Each strParametro As String In oTrecho.ReferenciasAParametros
                If lstParametrosASalvar.Exists(Function(item) item.NomeParametro.ToUpper = strParametro.ToUpper) = False Then
                    sErros &= "Trecho " & oTrecho.CodTrecho & " tem uma referência ao Parâmetro @" & strParametro & " - Parâmetro @" & strParametro & " não encontrado no cadastro de Parâmetros." & Environment.NewLine
                End If
            Next
        Next

        ' Nothing has been written yet, so a validation failure leaves the database untouched.
        If sErros <> String.Empty Then Throw New ApplicationException(sErros)

        Dim bTransacaoPropria As Boolean = False
        Try
            ' A transaction is opened here only when child lists must be synchronised; a plain
            ' save with no Trans runs meuDB.Salva without one.
            If Trans Is Nothing Then
                If prmNovaListaDeTrechos IsNot Nothing Or prmNovaListaDeParametros IsNot Nothing Then
                    Trans = DBControl.CriaTransacao(eDatabases.Producao)
                    bTransacaoPropria = True
                End If
            End If

            ' The consultation row is saved before its children, so the CodConsulta copied into
            ' each child below is the value present after this save.
            meuDB.Salva(Me, Trans)

            If Not prmNovaListaDeTrechos Is Nothing Then
                'Remove tudo o que não veio dessa nova lista
                For Each oTrechoNoBanco As BOConsultaTrecho_ConsultaCustomizada In New BOConsultaTrecho_ConsultaCustomizada().CarregaArray(New FiltroConsultaTrecho_ConsultaCustomizada With {.CodConsulta = Me.CodConsulta}, 0, Nothing)
                    If prmNovaListaDeTrechos.Exists(Function(item) item.CodTrecho = oTrechoNoBanco.CodTrecho) = False Then
                        oTrechoNoBanco.Remove(Trans)
                    End If
                Next

                'Insere/Atualiza
                For Each oTrechoNovo As BOConsultaTrecho_ConsultaCustomizada In prmNovaListaDeTrechos
                    ' Links each new trecho to this consultation before saving it, whether that
                    ' save is an insert or an update.
                    oTrechoNovo.CodConsulta = Me.CodConsulta
                    oTrechoNovo.Salva(Trans)
                Next
            End If

            If Not prmNovaListaDeParametros Is Nothing Then
                'Remove tudo o que não veio dessa nova lista
                For Each oParametroNoBanco As BOParametro_ConsultaCustomizada In New BOParametro_ConsultaCustomizada().CarregaArray(New FiltroParametro_ConsultaCustomizada With {.CodConsulta = Me.CodConsulta}, 0, Nothing)
                    ' Unlike the validation above, this name comparison is case-sensitive. A
                    ' stored parameter whose name differs only in case from a new one is removed,
                    ' and the new one is then saved.
                    If prmNovaListaDeParametros.Exists(Function(item) item.NomeParametro = oParametroNoBanco.NomeParametro) = False Then
                        oParametroNoBanco.Remove(Trans)
                    End If
                Next

                'Insere/Atualiza
                For Each oParametroNovo As BOParametro_ConsultaCustomizada In prmNovaListaDeParametros
                    oParametroNovo.CodConsulta = Me.CodConsulta
                    oParametroNovo.Salva(Trans)
                Next
            End If

            ' Only a transaction created here is committed; one supplied by the caller is left
            ' open for the caller to finish.
            If bTransacaoPropria Then CType(Trans, SqlTransaction).Commit()

        Catch ex As Exception
            ' Rolls back only a transaction created here, and only while it still has a
            ' connection, which a committed or rolled-back SqlTransaction no longer has. The
            ' exception is then rethrown.
            If bTransacaoPropria AndAlso CType(Trans, SqlTransaction).Connection IsNot Nothing Then CType(Trans, SqlTransaction).Rollback()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Needs both a key and a timestamp. Children are removed first and the consultation row last,
    ''' all inside one transaction, which is created here when none is passed.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not Me.CodConsulta.HasValue Then
            Throw New ApplicationException("Este " & meuDB.NomeDoBO & " ainda não foi salvo no banco de dados para poder ser removido.")
        ElseIf Me.TStamp Is Nothing Then
            Throw New ApplicationException("Este " & meuDB.NomeDoBO & "  ainda não foi salvo no banco de dados para poder ser removido.")
        End If

        Dim bTransacaoPropria As Boolean = False
        Try
            If Trans Is Nothing Then
                Trans = DBControl.CriaTransacao(eDatabases.Producao)
                bTransacaoPropria = True
            End If

            ' The lazy lists load here if they have not been read yet. If they were assigned in
            ' memory, those assigned objects are the ones removed.
            For Each oTrecho As BOConsultaTrecho_ConsultaCustomizada In Me.lstTrechos
                oTrecho.Remove(Trans)
            Next

            For Each oParametro As BOParametro_ConsultaCustomizada In Me.lstParametros
                oParametro.Remove(Trans)
            Next

            ' The consultation row goes last, after every child row that refers to it.
            meuDB.Remove(Me, Trans)

            If bTransacaoPropria Then CType(Trans, SqlTransaction).Commit()

        Catch ex As Exception
            If bTransacaoPropria AndAlso CType(Trans, SqlTransaction).Connection IsNot Nothing Then CType(Trans, SqlTransaction).Rollback()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds one BOConsulta per DataTable row through the data-access object.
    ''' </summary>
    Public Function MontaListaAPartirDeDatatable(ByVal prmDatatable As DataTable) As List(Of BOConsulta)
        Return meuDB.MontaListaAPartirDeDatatable(Of BOConsulta)(prmDatatable)
    End Function

    ''' <summary>
    ''' Writes the stored consultation, its trechos and its parameters into one XML file. All three
    ''' are reloaded from the database rather than taken from this object's properties.
    ''' </summary>
    Public Sub ExportaConsulta(ByVal prmNomeArquivo As String)
        If Not Me.CodConsulta.HasValue Or Me.TStamp Is Nothing Then
            Throw New ApplicationException("Este " & meuDB.NomeDoBO & " ainda não foi salvo no banco de dados para poder ser exportado.")
        End If

        Try
            'DataTable com a Consulta
            Dim dtConsulta As DataTable
            Dim oConsulta As New BOConsulta
            Dim oFiltroConsulta As New FiltroConsulta With {.CodConsulta = Me.CodConsulta}
            dtConsulta = oConsulta.CarregaDT(oFiltroConsulta)
            ' Each table name becomes the element name of its rows in the written XML.
            dtConsulta.TableName = "Consulta"

            'DataTable com os Trechos
            Dim dtTrechos As DataTable
            Dim oTrecho As New BOConsultaTrecho_ConsultaCustomizada
            Dim oFiltroTrecho As New FiltroConsultaTrecho_ConsultaCustomizada With {.CodConsulta = Me.CodConsulta}
            dtTrechos = oTrecho.CarregaDT(oFiltroTrecho, 0, Nothing)
            dtTrechos.TableName = "Trechos"

            'DataTable com os Parâmetros
            Dim dtParametros As DataTable
            Dim oParametro As New BOParametro_ConsultaCustomizada
            Dim oFiltroParametro As New FiltroParametro_ConsultaCustomizada With {.CodConsulta = Me.CodConsulta}
            dtParametros = oParametro.CarregaDT(oFiltroParametro, 0, Nothing)
            dtParametros.TableName = "Parametros"


            'DataSet para exportar para XML
            Dim ds As New DataSet()
            ' The DataSet name becomes the root element of the file.
            ds.DataSetName = "ExportacaoConsultaCustomizada"
            ds.Tables.Add(dtConsulta)
            ds.Tables.Add(dtTrechos)
            ds.Tables.Add(dtParametros)
            ' WriteXml with a file name writes the data without a schema and creates or overwrites
            ' the file.
            ds.WriteXml(prmNomeArquivo)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
