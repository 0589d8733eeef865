' Represents one patient record and moves it between memory and the database through DBPaciente.
' Each instance method passes itself and an optional transaction object. Property setters keep the
' field values, and some setters reject strings that are too long. Two read-only properties load
' the linked attention category and call objects on demand and keep them cached. Carrega fills the
' fields and drops those caches, Salva checks the required fields before writing, and Remove needs
' both the key and Tstamp. Shared functions wrap DBPaciente queries, and some of them reshape the
' returned DataTables for reports by turning codes into text and pivoting team events into
' columns. AdicionaPaciente and DecisaoEncaminharParaEnfermagem chain saves across patients,
' decisions and progress records.
Imports SAPHPBO.DBPropriedade
Imports SAPHPBO.Enumeradores
Imports TeldeRex

Public Class BOPaciente

#Region "Propriedades do Objeto"
    ''' <summary>
    ''' Database selector for this instance, Producao unless changed. It is copied into every
    ''' BOCategoriaAtencao and BOChamado created by the lazy properties, so those objects read from
    ''' the same database as the patient.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    '*******************************************************************************
    ' Gets e Sets da propriedade CurrentDB
    '*******************************************************************************
    Public Property CurrentDB() As eDatabases
        Get
            CurrentDB = Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value
        End Set
    End Property
#Region "Campo do objeto: Bandeiras - TAB: PACIENTES COL: BANDEIRAS"
    '*******************************************************************************
    ' 10/01/2009 - Bandeiras
    '*******************************************************************************
    Protected Friend _Bandeiras As String
    '*******************************************************************************
    ' Gets e Sets da propriedade Bandeiras
    '*******************************************************************************
    Public Property Bandeiras() As String
        Get
            Bandeiras = Me._Bandeiras
        End Get
        Set(value As String)
            ' The setter reads value.Length, so it requires a non-null string. An 11-character
            ' value raises a localized ApplicationException naming the column, the limit 10 and
            ' the rejected value, and the field keeps its previous content. A value of exactly 10
            ' characters is stored.
            If value.Length > 10 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPacientesColBANDEIRAS"), "10", value))
            End If
            Me._Bandeiras = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: CodCa - TAB: PACIENTES COL: COD_CA"
    '*******************************************************************************
    ' 08/04/2010 - Codigo Categoria de Atencao
    '*******************************************************************************
    Protected Friend _CodCa As System.Nullable(Of Int32)
    ''' <summary>
    ''' Cached linked object behind CategoriaAtencao. It is cleared by Carrega and ZeraObjeto, so
    ''' the next read rebuilds it from the current _CodCa.
    ''' </summary>
    Protected Friend _refCodCa As BOCategoriaAtencao
    '*******************************************************************************
    ' Gets e Sets da propriedade CodCa
    '*******************************************************************************
    Public Property CodCa() As System.Nullable(Of Int32)
        Get
            CodCa = Me._CodCa
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._CodCa = value
        End Set
    End Property
    '*******************************************************************************
    ' Retorna o Objeto Categoria de Atencao ligado a este Paciente
    '*******************************************************************************
    Public ReadOnly Property CategoriaAtencao() As BOCategoriaAtencao
        Get
            ' Decides whether the cached category must be (re)built. It reloads when there is no
            ' cached object, when the patient has no category key, when the cached object has no
            ' key, or when the two keys differ. For example, with _CodCa = 5 and a cached CodCA of
            ' 5, the cache is returned with no database access. After CodCa is set to 7, the keys
            ' differ and Carrega(7) runs on the same instance.
            Dim bCarrega As Boolean = False
            If Me._refCodCa Is Nothing Then
                Me._refCodCa = New BOCategoriaAtencao
                Me._refCodCa.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            ' The Not/And chain stops the later checks from running once bCarrega is already True.
            ' The .Value read on the next lines is then reached only when both keys have values.
            If Not bCarrega And Not Me._CodCa.HasValue Then bCarrega = True
            If Not bCarrega And Not Me._refCodCa.CodCA.HasValue Then bCarrega = True
            If Not bCarrega Then
                If Me._refCodCa.CodCA.Value <> Me._CodCa.Value Then bCarrega = True
            End If

            If bCarrega Then
                ' With no key, a new empty object is returned on every read. This means the caller
                ' never gets a category left over from an earlier key.
                If Not Me._CodCa.HasValue Then
                    'Foi solicitado para carrega-lo mas ele é nulo, então apenas cria o objeto
                    Me._refCodCa = New BOCategoriaAtencao
                    Me._refCodCa.CurrentDB = Me._DefaultDB
                Else
                    'Carrega o objeto
                    Me._refCodCa.CurrentDB = Me._DefaultDB
                    ' CurrentDB is set again just before loading because the cached object may
                    ' have been created before the patient's CurrentDB was changed.
                    Me._refCodCa.Carrega(Me._CodCa.Value)
                End If
            End If
            CategoriaAtencao = Me._refCodCa
        End Get
    End Property
#End Region
#Region "Campo do objeto: CodChamado - TAB: PACIENTES COL: COD_CHAMADO"
    '*******************************************************************************
    ' 08/01/2009 - Código do Chamado
    '*******************************************************************************
    Protected Friend _CodChamado As System.Nullable(Of Int32)
    ''' <summary>
    ''' Cached linked call object. Chamado refreshes it with the same four rules as
    ''' CategoriaAtencao, comparing _CodChamado with the cached object's CodChamado.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado
    '*******************************************************************************
    ' Gets e Sets da propriedade CodChamado
    '*******************************************************************************
    Public Property CodChamado() As System.Nullable(Of Int32)
        Get
            CodChamado = Me._CodChamado
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._CodChamado = value
        End Set
    End Property
    '*******************************************************************************
    ' Retorna o Objeto Chamado ligado a este Paciente
    '*******************************************************************************
    Public ReadOnly Property Chamado() As BOChamado
        Get
            ' Same reload decision as CategoriaAtencao. The call is reloaded only when it is not
            ' cached, either key is missing, or the keys differ. Otherwise the cached BOChamado is
            ' returned as is.
            Dim bCarrega As Boolean = False
            If Me._refCodChamado Is Nothing Then
                Me._refCodChamado = New BOChamado
                Me._refCodChamado.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not Me._CodChamado.HasValue Then bCarrega = True
            If Not bCarrega And Not Me._refCodChamado.CodChamado.HasValue Then bCarrega = True
            If Not bCarrega Then
                If Me._refCodChamado.CodChamado.Value <> Me._CodChamado.Value Then bCarrega = True
            End If

            If bCarrega Then
                ' A patient with no call key gets a fresh empty BOChamado on every read, with its
                ' database set from this patient.
                If Not Me._CodChamado.HasValue Then
                    'Foi solicitado para carrega-lo mas ele é nulo, então apenas cria o objeto
                    Me._refCodChamado = New BOChamado
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                Else
                    'Carrega o objeto
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                    Me._refCodChamado.Carrega(Me._CodChamado.Value)
                End If
            End If
            Chamado = Me._refCodChamado
        End Get
    End Property
#End Region
#Region "Campo do objeto: CodCliente - TAB: PACIENTES COL: COD_CLIENTE"
    '*******************************************************************************
    ' 16/03/2010 - Código de Cliente do Sistema que Está usando este Aplicativo
    '*******************************************************************************
    Protected Friend _CodCliente As String
    '*******************************************************************************
    ' Gets e Sets da propriedade CodCliente
    '*******************************************************************************
    Public Property CodCliente() As String
        Get
            CodCliente = Me._CodCliente
        End Get
        Set(value As String)
            Me._CodCliente = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: CodPaciente - TAB: PACIENTES COL: COD_PACIENTE"
    '*******************************************************************************
    ' 08/01/2009 - Código do Paciente
    '*******************************************************************************
    Protected Friend _CodPaciente As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade CodPaciente
    '*******************************************************************************
    Public Property CodPaciente() As System.Nullable(Of Int32)
        Get
            CodPaciente = Me._CodPaciente
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._CodPaciente = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Idade - TAB: PACIENTES COL: IDADE"
    '*******************************************************************************
    ' 08/01/2009 - Idade
    '*******************************************************************************
    Protected Friend _Idade As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Idade
    '*******************************************************************************
    Public Property Idade() As System.Nullable(Of Int32)
        Get
            Idade = Me._Idade
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Idade = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: IdentIgnorada - TAB: PACIENTES COL: IDENT_IGNORADA"
    '*******************************************************************************
    ' 08/01/2009 - Identificação foi Ignorada?
    '*******************************************************************************
    Protected Friend _IdentIgnorada As System.Nullable(Of Boolean)
    '*******************************************************************************
    ' Gets e Sets da propriedade IdentIgnorada
    '*******************************************************************************
    Public Property IdentIgnorada() As System.Nullable(Of Boolean)
        Get
            IdentIgnorada = Me._IdentIgnorada
        End Get
        Set(value As System.Nullable(Of Boolean))
            Me._IdentIgnorada = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: MaeNome - TAB: PACIENTES COL: MAE_NOME"
    '*******************************************************************************
    ' 08/01/2009 - Nome completo da Mãe
    '*******************************************************************************
    Protected Friend _MaeNome As String
    '*******************************************************************************
    ' Gets e Sets da propriedade MaeNome
    '*******************************************************************************
    Public Property MaeNome() As String
        Get
            MaeNome = Me._MaeNome
        End Get
        Set(value As String)
            ' Same rule as Bandeiras but with a limit of 100 characters. The value must not be
            ' Nothing, and a 101-character name is refused before it is stored.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPacientesColMAE_NOME"), "100", value))
            End If
            Me._MaeNome = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Meses - TAB: PACIENTES COL: MESES"
    '*******************************************************************************
    ' 08/01/2009 - Idade expressa em Meses (Quando é usado Idade abaixo de 1 ano)
    '*******************************************************************************
    Protected Friend _Meses As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Meses
    '*******************************************************************************
    Public Property Meses() As System.Nullable(Of Int32)
        Get
            Meses = Me._Meses
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Meses = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Municipio - TAB: PACIENTES COL: MUNICIPIO"
    '*******************************************************************************
    ' 10/01/2009 - Municipio
    '*******************************************************************************
    Protected Friend _Municipio As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Municipio
    '*******************************************************************************
    Public Property Municipio() As System.Nullable(Of Int32)
        Get
            Municipio = Me._Municipio
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Municipio = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Nome - TAB: PACIENTES COL: NOME"
    '*******************************************************************************
    ' 08/01/2009 - Nome
    '*******************************************************************************
    Protected Friend _Nome As String
    '*******************************************************************************
    ' Gets e Sets da propriedade Nome
    '*******************************************************************************
    Public Property Nome() As String
        Get
            Nome = Me._Nome
        End Get
        Set(value As String)
            ' Limit of 100 characters for the patient name. Strings longer than that raise the
            ' localized size message and leave _Nome unchanged.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPacientesColNOME"), "100", value))
            End If
            Me._Nome = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: NomeCliente - TAB: PACIENTES COL: NOME_CLIENTE"
    '*******************************************************************************
    ' 29/09/2009 - Nome do Cliente ao qual o Paciente Pertence
    '*******************************************************************************
    Protected Friend _NomeCliente As String
    '*******************************************************************************
    ' Gets e Sets da propriedade NomeCliente
    '*******************************************************************************
    Public Property NomeCliente() As String
        Get
            NomeCliente = Me._NomeCliente
        End Get
        Set(value As String)
            Me._NomeCliente = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Ordem - TAB: PACIENTES COL: ORDEM"
    '*******************************************************************************
    ' 08/01/2009 - Numero de Ordem (Lento de chamado)
    '*******************************************************************************
    Protected Friend _Ordem As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Ordem
    '*******************************************************************************
    Public Property Ordem() As System.Nullable(Of Int32)
        Get
            Ordem = Me._Ordem
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Ordem = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Sexo - TAB: PACIENTES COL: SEXO"
    '*******************************************************************************
    ' 08/01/2009 - Sexo (M/F)
    '*******************************************************************************
    Protected Friend _Sexo As String
    '*******************************************************************************
    ' Gets e Sets da propriedade Sexo
    '*******************************************************************************
    Public Property Sexo() As String
        Get
            Sexo = Me._Sexo
        End Get
        Set(value As String)
            ' Accepts at most one character, so "MF" is refused. An empty string passes this
            ' setter but is later rejected by Salva as a missing required field.
            If value.Length > 1 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmPacientesColSEXO"), "1", value))
            End If
            Me._Sexo = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Situacao - TAB: PACIENTES COL: SITUACAO"
    '*******************************************************************************
    ' 08/04/2010 - Situação do Paciente (1 - Novo | 2 - Em Apropriação | 3 - Encerrado | 4 - Removido)
    '*******************************************************************************
    Protected Friend _Situacao As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Situacao
    '*******************************************************************************
    Public Property Situacao() As System.Nullable(Of Int32)
        Get
            Situacao = Me._Situacao
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Situacao = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: TipoCliente - TAB: PACIENTES COL: TIPO_CLIENTE"
    '*******************************************************************************
    ' 22/03/2010 - Tipo do Cliente (1 - Titular | 2 - Dependente | 3 - Avulso | 4 - Outros S.A.M.U | 5 - Empresa)
    '*******************************************************************************
    Protected Friend _TipoCliente As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade TipoCliente
    '*******************************************************************************
    Public Property TipoCliente() As System.Nullable(Of Int32)
        Get
            TipoCliente = Me._TipoCliente
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._TipoCliente = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: CpfCnpj - TAB: PACIENTES COL: CPF_CNPJ"
    '*******************************************************************************
    ' 04/04/2011 - CPF - CNPJ do Paciente
    '*******************************************************************************
    Protected Friend _CpfCnpj As String
    '*******************************************************************************
    ' Gets e Sets da propriedade CpfCnpj
    '*******************************************************************************
    Public Property CpfCnpj() As String
        Get
            CpfCnpj = Me._CpfCnpj
        End Get
        Set(value As String)
            Me._CpfCnpj = value
        End Set
    End Property
#End Region
#Region "Campo do objeto: Tstamp - TAB: PACIENTES COL: TSTAMP"
    '*******************************************************************************
    ' 08/01/2009 - Timestamp
    '*******************************************************************************
    Protected Friend _Tstamp As System.Nullable(Of Int32)
    '*******************************************************************************
    ' Gets e Sets da propriedade Tstamp
    '*******************************************************************************
    Public Property Tstamp() As System.Nullable(Of Int32)
        Get
            Tstamp = Me._Tstamp
        End Get
        Set(value As System.Nullable(Of Int32))
            Me._Tstamp = value
        End Set
    End Property
#End Region

    Public SaveAs As Boolean = False
#End Region

    '*******************************************************************************
    ' Zera todas as propriedades deste objeto, retornando o objeto a estaca zero
    '*******************************************************************************
    Protected Sub ZeraObjeto()
        ' Most string fields are reset to String.Empty, but _CodCliente and _CpfCnpj go to
        ' Nothing. The Nullable fields go to Nothing. Clearing both cached references makes
        ' CategoriaAtencao and Chamado rebuild their objects on the next read.
        Me._Bandeiras = String.Empty
        Me._CodCa = Nothing
        Me._refCodCa = Nothing
        Me._CodChamado = Nothing
        Me._refCodChamado = Nothing
        Me._CodCliente = Nothing
        Me._CodPaciente = Nothing
        Me._Idade = Nothing
        Me._IdentIgnorada = Nothing
        Me._MaeNome = String.Empty
        Me._Meses = Nothing
        Me._Municipio = Nothing
        Me._Nome = String.Empty
        Me._NomeCliente = String.Empty
        Me._Ordem = Nothing
        Me._Sexo = String.Empty
        Me._Situacao = Nothing
        Me._TipoCliente = Nothing
        Me._CpfCnpj = Nothing
        Me._Tstamp = Nothing
    End Sub
#Region "Carrega"
    '*******************************************************************************
    ' Carrega um objeto BOPaciente com um registro específico da tabela de PACIENTES
    ' Parâmetros: CodPaciente - Chave Primária
    '             Trans - Transacao (Opcional)
    ' Retorno: True - Carregado com Sucesso
    ' False - Năo encontrado
    '*******************************************************************************
    Public Function Carrega(ByVal CodPaciente As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The Boolean from DBPaciente.Carrega becomes this function's result. The cached linked
        ' objects are dropped afterwards, so the category and the call are reloaded from the newly
        ' loaded keys when they are next read.
        Carrega = DBPaciente.Carrega(Me, CodPaciente, Trans)

        Me._refCodCa = Nothing
        Me._refCodChamado = Nothing
    End Function

#End Region
#Region "Salva"
    '*******************************************************************************
    ' Salva um objeto BOPaciente na Tabela de PACIENTES
    ' Se _CodPaciente é nulo, será inserido um Novo registro, caso contrário, o 
    ' registro atual será atualizado
    ' Parâmetros: Trans - Transacao (Opcional)
    ' Qualquer erro, apaga o objeto da memória 
    '*******************************************************************************
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The required fields are checked in this order: call, ignored identification, order, sex,
        ' situation, client type. Only the first missing field is reported, because each check
        ' throws. Nome, Idade and CodCa are not required here.
        If Not Me._CodChamado.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColCOD_CHAMADO")))
        End If
        If Not Me._IdentIgnorada.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColIDENT_IGNORADA")))
        End If
        If Not Me._Ordem.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColordem")))
        End If
        ' In Visual Basic, string = compares Nothing as equal to String.Empty, so both an unset
        ' and an empty Sexo stop the save.
        If Me._Sexo = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColSEXO")))
        End If
        If Not Me._Situacao.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColSITUACAO")))
        End If
        If Not Me._TipoCliente.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPacientesColTIPO_CLIENTE")))
        End If

        ' Runs only after every required-field check passes. Whether the row is inserted or
        ' updated is decided inside DBPaciente.Salva.
        DBPaciente.Salva(Me, Trans)

    End Sub

#End Region
#Region "Remove"
    '*******************************************************************************
    ' Remove um objeto BOPaciente na Tabela de PACIENTES
    ' Parâmetros: Trans - Transacao (Opcional)
    ' Qualquer erro, apaga o objeto da memória 
    '*******************************************************************************
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        'Verifica se Todas as Chaves estão preenchidas antes de usar o método Remove
        If Not Me._CodPaciente.HasValue Then
            ' Both the primary key and Tstamp must have values. A missing one produces the same
            ' localized message built from the singular table name in lower case.
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPACIENTESSingular").ToLower))
        End If
        If Not Me._Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPACIENTESSingular").ToLower))
        End If

        ' Deletion is handed to DBPaciente with the instance itself, so the key and Tstamp it
        ' holds are what DBPaciente receives.
        DBPaciente.Remove(Me, Trans)
    End Sub

#End Region


#Region "Carrega Array"
    '*******************************************************************************
    ' Carrega um Array de objetos BOPaciente que satisfaçam a uma expressão de filtro
    ' Parâmetros: - Filtro: Objeto Filtro com as propriedades possíveis de filtragem desta tabela
    '             - Trans - Transacao (Opcional)
    ' Retorno: Array de objetos. Nothing quando năo encontrado
    '*******************************************************************************
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPaciente, _
                                        Optional nMaxReg As Int32 = 0, _
                                        Optional ByVal Trans As Object = Nothing, _
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao _
                                        ) As BOPaciente()
        ' Shared helper that does not touch any instance state. The filter, the row limit, the
        ' transaction and the database choice (Producao by default) are passed unchanged to
        ' DBPaciente.
        Return DBPaciente.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region "CarregaDT"

    '*******************************************************************************
    ' Carrega um DataTable com Registros de BOPaciente que satisfaçam a uma
    ' expressão de filtro
    ' Parâmetros: - Filtro: Objeto Filtro com as propriedades possíveis de filtragem desta tabela
    '             - Trans - Transacao (Opcional)
    ' Retorno: DataTable com registros. Nothing quando năo encontrado
    '*******************************************************************************    
    Public Shared Function CarregaDT(ByVal Filtro As FiltroPaciente, _
                                     Optional nMaxReg As Int32 = 0, _
                                     Optional ByVal Trans As Object = Nothing, _
                                     Optional ByVal UseDB As eDatabases = eDatabases.Producao, _
                                     Optional sFiltroServicos As String = "" _
                                     ) As System.Data.DataTable
        ' Same parameters as CarregaArray plus sFiltroServicos, an extra filter text passed
        ' straight to DBPaciente. The result is a DataTable rather than BOPaciente objects.
        Return DBPaciente.CarregaDT(Filtro, nMaxReg, Trans, UseDB, sFiltroServicos)
    End Function

    Public Shared Function CarregaDTViewer(ByVal Usuario As String, ByVal Senha As String, ByVal Filtro As FiltroPaciente, _
                                     Optional nMaxReg As Int32 = 0, _
                                     Optional ByVal Trans As Object = Nothing _
                                     ) As System.Data.DataTable
        ' The viewer credentials are validated first. Data is loaded only when ValidaUsuarioViewer
        ' returns a user. A failed validation returns Nothing instead of throwing, so callers must
        ' treat Nothing as a refused login. This overload has no database parameter and always
        ' calls DBPaciente.CarregaDTViewer with the filter, limit and transaction only.
        Dim oBOUsuario As BOUsuario = BOUsuario.ValidaUsuarioViewer(Usuario, Senha)
        If Not oBOUsuario Is Nothing Then

            'Usuário validado, carregando a DataTable
            Return DBPaciente.CarregaDTViewer(Filtro, nMaxReg, Trans)

        Else

            'Não validou o usuário, retorna nulo
            Return Nothing

        End If
    End Function

#End Region

#Region "ConsultaChamadosObservacoes"

    ''' <summary>
    ''' Unlike the patient queries above, this one defaults to the DataWarehouse database. The date
    ''' range, the optional observation code (Nothing is allowed), the limit and the transaction are
    ''' forwarded unchanged.
    ''' </summary>
    Public Shared Function CarregaDTConsultaChObservacoes(ByVal dtInicio As Date, _
                                                          ByVal dtFim As Date, _
                                                          ByVal CodObs As Int32?, _
                                                          Optional nMaxReg As Int32 = 0, _
                                                          Optional ByVal Trans As Object = Nothing, _
                                                          Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse _
                                                          ) As System.Data.DataTable
        Return DBPaciente.CarregaDTConsultaChObservacoes(dtInicio, dtFim, CodObs, nMaxReg, Trans, UseDB)
    End Function

#End Region

#Region "ConsultaApropriacoes"

    '*******************************************************************************
    ' Carrega um DataTable com Registros da Consulta de Apropriaçőes
    '*******************************************************************************    
    Public Shared Function CarregaDTConsultaApropriacoes(ByVal dtInicio As Date, _
                                                         ByVal dtFim As Date, _
                                                         ByVal bNova As Boolean, _
                                                         ByVal CodApropriacao As Int32, _
                                                         ByVal sListaTiposClientes As String, _
                                                         Optional nMaxReg As Int32 = 0, _
                                                         Optional ByVal Trans As Object = Nothing, _
                                                         Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse _
                                                         ) As System.Data.DataTable
        ' Thin pass-through to DBPaciente. It also defaults to DataWarehouse, and
        ' sListaTiposClientes is forwarded as the same text it was given.
        Return DBPaciente.CarregaDTConsultaApropriacoes(dtInicio, dtFim, bNova, CodApropriacao, sListaTiposClientes, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDTConsultaApropriacoes2(ByVal dtInicio As Date, _
                                                         ByVal dtFim As Date, _
                                                         ByVal bNova As Boolean, _
                                                         ByVal CodApropriacao As Int32, _
                                                         ByVal sListaTiposClientes As String, _
                                                         Optional nMaxReg As Int32 = 0, _
                                                         Optional ByVal Trans As Object = Nothing, _
                                                         Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse _
                                                         ) As System.Data.DataTable
        ' Same signature and defaults as CarregaDTConsultaApropriacoes. It differs only in calling
        ' DBPaciente.CarregaDTConsultaApropriacoes2.
        Return DBPaciente.CarregaDTConsultaApropriacoes2(dtInicio, dtFim, bNova, CodApropriacao, sListaTiposClientes, nMaxReg, Trans, UseDB)
    End Function


#End Region

    ''' <summary>
    ''' Returns the team positions for one decision and service, with the numeric EVENTO code
    ''' replaced by readable text. EventoTipo is added and filled before EVENTO is removed, because
    ''' the translation reads the code column. COD_EQUIPE is also dropped, so the caller receives
    ''' only display columns.
    ''' </summary>
    Public Shared Function CarregaDTPosicaoEquipesDecisao(ByVal CodDecisao As Integer, ByVal CodServico As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable


        Try
            'Recupera os dados
            Dim dt As System.Data.DataTable = DBPaciente.CarregaDTPosicaoEquipesDecisao(CodDecisao, CodServico, Trans, UseDB)
            dt.Columns.Add("EventoTipo", GetType(String))

            'Ajusta datatable para o relatório de posição de equipe (remoção de colunas, etc)
            For Each row As DataRow In dt.Rows
                ' Rows with a null EVENTO keep DBNull in EventoTipo. Other codes are cast to
                ' eEventos and turned into text by BOEventos.Valor2Texto.
                If row("EVENTO") IsNot DBNull.Value Then row("EventoTipo") = BOEventos.Valor2Texto(CType(row("EVENTO"), SAPHPBO.Enumeradores.eEventos))
            Next
            dt.Columns.Remove(dt.Columns("EVENTO"))
            dt.Columns.Remove(dt.Columns("COD_EQUIPE"))

            Return dt

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Pivots team events into one row per distinct call/decision combination. DBPaciente returns
    ''' one row per team event. The fixed columns are reduced to distinct rows, three columns are
    ''' added for each distinct team, and each pivoted row is filled from the source rows that match
    ''' its cod_decisao and chamado.
    ''' </summary>
    Public Shared Function CarregaDTPosicaoEquipesNoHorario(ByVal dDataInicio As Date, ByVal dDataFim As Date, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable

        Try

            'Recupera os dados
            Dim dt As System.Data.DataTable = DBPaciente.CarregaDTPosicaoEquipesNoHorario(dDataInicio, dDataFim, Trans, UseDB)


            'Define as colunas fixas
            Dim dtNew As System.Data.DataTable = dt.DefaultView.ToTable(True, _
                                                                            "chamado", _
                                                                            "ChamadoDataInicio", _
                                                                            "ChamadoHoraInicio", _
                                                                            "paciente", _
                                                                            "regulador", _
                                                                            "tipo_decisao", _
                                                                            "DecisaoDataHora", _
                                                                            "Decisao", _
                                                                            "hora_Dec", _
                                                                            "tipo_socorro", _
                                                                            "cod_decisao" _
                                                                                       )

            dtNew.Columns.Add("DecisaoDescr", GetType(String))
            dtNew.Columns.Add("TipoDecisaoDescr", GetType(String))

            'Cria e define as colunas dinâmicas com base nas Equipes
            Dim sCAmpoDataHora As String
            Dim sCAmpoEvento As String
            Dim sCAmpoDescr As String

            ' Collects the distinct team values to name the dynamic columns. For teams A and B,
            ' six columns are added: A_DataHora, A_Evento, A_Descr, B_DataHora, B_Evento and
            ' B_Descr.
            Dim Equipes As System.Data.DataTable = dt.DefaultView.ToTable(True, "Equipe")
            For Each row As System.Data.DataRow In Equipes.Rows
                sCAmpoDataHora = String.Format("{0}_DataHora", row("Equipe"))
                sCAmpoEvento = String.Format("{0}_Evento", row("Equipe"))
                sCAmpoDescr = String.Format("{0}_Descr", row("Equipe"))
                dtNew.Columns.Add(sCAmpoDataHora, GetType(Date))
                dtNew.Columns.Add(sCAmpoEvento, GetType(String))
                dtNew.Columns.Add(sCAmpoDescr, GetType(String))
            Next

            'Altera descrição da decisao tomada
            For Each row As System.Data.DataRow In dtNew.Rows
                ' DataRow lookup by column name finds "Decisao" and "tipo_decisao" regardless of
                ' case. The codes become text in the two description columns before the code
                ' columns are removed at the end.
                If row("DECISAO") IsNot DBNull.Value Then row("DecisaoDescr") = BODecisoes.Valor2Texto(CType(row("DECISAO"), SAPHPBO.Enumeradores.eDecisoes))
                If row("tipo_decisao") IsNot DBNull.Value Then row("TipoDecisaoDescr") = BOTipoDecisao.Valor2Texto(CType(row("tipo_decisao"), eTipoDecisao))
                ' The filter text is built from the row's own values, so it matches every source
                ' event of this decision and call. When a team has several matching events, the
                ' one read last is the one left in its three columns.
                For Each rowDt As System.Data.DataRow In dt.Select(String.Format(" cod_decisao = {0} AND chamado = {1}", row("cod_decisao"), row("chamado")))
                    sCAmpoDataHora = String.Format("{0}_DataHora", rowDt("Equipe"))
                    sCAmpoEvento = String.Format("{0}_Evento", rowDt("Equipe"))
                    sCAmpoDescr = String.Format("{0}_Descr", rowDt("Equipe"))
                    row(sCAmpoDataHora) = rowDt("EventoDataHora")
                    row(sCAmpoEvento) = BOEventos.Valor2Texto(CType(rowDt("EVENTO"), SAPHPBO.Enumeradores.eEventos))
                    row(sCAmpoDescr) = rowDt("EventoDescricao")
                Next
            Next
            ' The code columns are removed only after all description and team columns have been
            ' filled from them.
            dtNew.Columns.Remove(dtNew.Columns("Decisao"))
            dtNew.Columns.Remove(dtNew.Columns("tipo_decisao"))
            dtNew.Columns.Remove(dtNew.Columns("cod_decisao"))


            Return dtNew

        Catch ex As Exception
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Loads the patients of the call with OrderbyAsc set and returns the element at position 0.
    ''' The sort column is decided by FiltroPaciente and DBPaciente. Nothing is returned when the
    ''' list is empty.
    ''' </summary>
    Public Shared Function BuscaUltimoPaciente(ByVal Cod_Chamado As Integer, Optional ByVal Trans As Object = Nothing) As BOPaciente
        Dim lPacientes As List(Of BOPaciente)
        lPacientes = CarregaArray(New FiltroPaciente With {.CodChamado = Cod_Chamado, .OrderbyAsc = True}, , Trans).ToList
        If Not lPacientes Is Nothing AndAlso lPacientes.Count > 0 Then
            Return lPacientes.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when the call holds another patient whose Situacao is not Finalizado. For
    ''' example, with patient 10 open and patient 11 finalized, asking with 10 gives False and
    ''' asking with 11 gives True. A null Situacao makes the comparison Nothing, which counts as
    ''' False, so such patients are ignored.
    ''' </summary>
    Public Shared Function ExistemMaisPacientes(ByVal iCodChamado As Integer, ByVal iCodPaciente As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim lPacientes As List(Of BOPaciente) = CarregaArray(New FiltroPaciente With {.CodChamado = iCodChamado}, , Trans).ToList
        Return lPacientes.Where(Function(x) x.Situacao <> eSituacaoPaciente.Finalizado).ToList.Exists(Function(z) z.CodPaciente.Value <> iCodPaciente)
    End Function

    Public Shared Function PacientesAbertosDaEquipe(ByVal codEquipe As Int32, ByVal codChamado As System.Nullable(Of Int32), Optional ByVal trans As Object = Nothing) As BOPaciente()
        ' Forwards the team code, the optional call code and the transaction to DBPaciente and
        ' returns its array unchanged.
        Return DBPaciente.PacientesAbertosDaEquipe(codEquipe, codChamado, trans)
    End Function

    ''' <summary>
    ''' Creates a first "keep regulation" decision for this patient only when none of its existing
    ''' decisions has a team. It then records that decision in the call's progress record. It
    ''' returns True when it created a decision and False when a decision with a team already
    ''' existed.
    ''' </summary>
    Public Function DecisaoEncaminharParaEnfermagem(ByVal codUsuario As Int32, trans As Object) As Boolean
        Dim orig As New BOChamado
        ' AndAlso skips Carrega when CodChamado has no value. Both a missing key and a failed load
        ' throw the same error before anything is written.
        If Not (CodChamado.HasValue AndAlso orig.Carrega(CodChamado.Value, trans)) Then
            Throw New ApplicationException("Não foi possível obter o chamado deste paciente.")
        End If

        ' This reads the patient's key as currently set. The decisions found decide whether
        ' anything is created at all.
        Dim lDecisoes As List(Of BODecisao) = BODecisao.CarregaArray(New FiltroDecisao With {.CodPaciente = CodPaciente}, , trans).ToList
        If Not lDecisoes.Exists(Function(x) x.CodEquipe.HasValue) Then
            ' The new decision starts with the call's origin as its place, a motive code of -1, a
            ' zero decision time, the current time from BOMisc and no team. Its gravity and place
            ' may be replaced below.
            Dim enc As New BODecisao With {
                .CodLocal = orig.CodOrigem,
                .CodPaciente = CodPaciente,
                .Decisao = eDecisoes.MantemRegulacao,
                .Descricao = String.Empty,
                .CodMotivoManterRegulacao = -1,
                .CodUsuario = codUsuario,
                .Datahora = BOMisc.DataHoraAtual(Nothing),
                .TipoDecisao = eTipoDecisao.Primeira,
                .TempoDecisao = 0,
                .Medicalizado = False
            }
            Dim origPaciente As BODecisao = Nothing
            ' Chooses the most recent decision, by Datahora, whose type is not NaoAtribuida. Every
            ' loaded decision needs a Decisao value, and those that pass the filter need a
            ' Datahora value, because both are read with .Value.
            Dim pac As List(Of BODecisao) = lDecisoes.Where(Function(x) x.Decisao.Value <> eDecisoes.NaoAtribuida).OrderByDescending(Function(z) z.Datahora.Value).ToList
            If pac.Count > 0 Then
                origPaciente = pac.First
            End If
            ' When such a decision exists, its gravity and place are copied even if they are null.
            ' The two checks that follow then fall back to the call's gravity and origin.
            If Not origPaciente Is Nothing Then
                enc.Gravidade = origPaciente.Gravidade
                enc.CodLocal = origPaciente.CodLocal
            End If
            If Not enc.Gravidade.HasValue Then
                enc.Gravidade = orig.Gravidade
            End If
            If Not enc.CodLocal.HasValue Then
                enc.CodLocal = orig.CodOrigem 'Reencaminha para a origem.
            End If

            ' The decision is saved before the progress record because the progress record needs
            ' the new decision's key. CodDecisao must have a value after Salva, or .Value raises
            ' an error.
            enc.Salva(trans)

            'Insere o andamento deste usuário para esse novo evento.
            Dim andto As New BOAndamento()
            ' The progress record is looked up by the call key. When none is found the decision
            ' stays saved and the function still returns True.
            If andto.CarregaAK1(CodChamado, trans) Then
                Dim usu As New BOUsuario()
                If usu.Carrega(codUsuario, trans) Then
                    Dim pMed As New BOPessoa()
                    ' The doctor name is filled only when both the user and that user's person
                    ' record load. Otherwise the record keeps whatever name it already had.
                    If pMed.Carrega(usu.CodPessoa.Value) Then
                        andto.Medico = pMed.Nome
                    End If
                End If
                andto.CodDecisao = enc.CodDecisao.Value
                andto.HorarioDecisao = enc.Datahora
                andto.DecisaoStr = BODecisoes.Valor2Texto(enc.Decisao.Value)
                ' The decision built here is always of type Primeira with MantemRegulacao, so this
                ' branch always appends the name of the motive linked to the decision to the
                ' decision text.
                If enc.TipoDecisao = eTipoDecisao.Primeira And enc.Decisao.Value = eDecisoes.MantemRegulacao Then
                    'Motivo de manter a regulação:
                    andto.DecisaoStr = $"{andto.DecisaoStr}: {enc.MotivoManterRegulacao.Nome}"
                End If
                andto.Salva(trans)
            End If

            Return True
        End If
        Return False
    End Function

#Region "Remoção de Chamado"

    Public Overloads Shared Function InicializaNaoIdentificado() As BOPaciente
        ' Without a call, the numbering starts at 1.
        Return InicializaNaoIdentificado(Nothing, Nothing)
    End Function
    Public Overloads Shared Function InicializaNaoIdentificado(ByVal chamado As BOChamado, ByVal trans As Object) As BOPaciente
        Dim pacNumero As Integer = 1
        ' The null-conditional gives Nothing when no call is passed, and If treats that as False.
        ' With a call that already has 2 patients, the new name ends in 3, after the localized
        ' "not identified" text.
        If chamado?.CodChamado.HasValue Then
            pacNumero = CarregaArray(New FiltroPaciente With {.CodChamado = chamado.CodChamado}, , trans).Count + 1
        End If
        ' The returned patient is not saved. It carries fixed values that satisfy Salva's checks
        ' for identification, sex and client type. The call, order and situation are still unset,
        ' and AdicionaPaciente fills them.
        Dim paciente As New BOPaciente With {.Nome = $"{ML.Valor("WNaoIdentificado")} {pacNumero}",
                                             .IdentIgnorada = True,
                                             .Idade = 99,
                                             .Sexo = "M",
                                             .TipoCliente = eTipoCliente.NaoIdentificado}
        Return paciente
    End Function

    Public Sub AdicionaPaciente(ByVal codUsuario As Int32, ByVal chamado As BOChamado, ByVal trans As Object)
        ' The order is one more than the number of patients the call already has. For example, 2
        ' existing patients give Ordem 3.
        Dim ordem As Integer = CarregaArray(New FiltroPaciente With {.CodChamado = chamado.CodChamado}, , trans).Count + 1
        With Me
            ' The database and call key are copied from the call, the situation is set to Aberto
            ' and the order is assigned before Salva, because Salva requires all three. Other
            ' required fields must already be set, as InicializaNaoIdentificado does.
            .CurrentDB = chamado.CurrentDB
            .CodChamado = chamado.CodChamado
            .Situacao = eSituacaoPaciente.Aberto
            .Ordem = ordem
            .Salva(trans)
            ' Reloads the row just saved, which needs CodPaciente to have a value after Salva. The
            ' reload also clears the cached linked objects before the decision logic receives this
            ' patient.
            .Carrega(.CodPaciente.Value, trans)
        End With
        ' Runs after the save and reload, so BODecisao receives a patient that already has its
        ' stored key and order.
        BODecisao.AvaliaDecisaoNovoPaciente(codUsuario, chamado, Me, trans)
    End Sub

#End Region

End Class
