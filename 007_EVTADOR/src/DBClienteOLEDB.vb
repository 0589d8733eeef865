' Loads identified clients over an OLE DB connection and maps each row onto client, address and
' beneficiary objects, using Oracle-style SQL (SYSDATE, EXTRACT). Each public loader opens a
' connection through DBControlOLEDB and reads its base SQL from a stored parameter through
' BOParametro. MontaFiltros then appends WHERE/AND conditions and positional parameters to the
' same StringBuilder and command, the reader is executed, and rows are mapped by CarregaDR and,
' for addresses, CarregaDREndereco. Any error after the connection opens is held in a local until
' the connection has been released, and is then thrown wrapped in an ApplicationException.
' SqlSelect builds a fixed column list over the alias P.
Imports System.Data.OleDb
Imports System.Text
Imports SAPHPBO
Imports SyleNia
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' Data Base Helper do Cliente Identificado True
''' </summary>
''' <remarks>Carrega o Cliente Identificado (OLEDB) do True e o cadastro do SAP </remarks>
Public Class DBClienteOLEDB

#Region " Parametro "
    Friend BOClienteOLEDB As Object

#End Region

#Region " Select "

#Region " Carrega "

    ''' <summary>
    ''' Carrega um beneficiario oledb de um certo codigo
    ''' </summary>
    ''' <param name="obj">Objeto de benificiario oledb</param>
    ''' <param name="CodCliente">Codigo do Cliente Oledb</param>
    ''' <returns>Trus/Flase</returns>
    ''' <remarks>Carrega Um Beneficiario pelo codigo oledb
    ''' <para>id: CARC-1</para>
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Shared Function Carrega(ByRef obj As BOClienteOLEDB, ByVal CodCliente As String) As Boolean
        ' Stays False unless the query returns at least one row.
        Dim bRet As Boolean = False
        Dim oDB As OleDbConnection = Nothing
        Dim sSQL As StringBuilder
        ' A failure after the connection is open is stored here rather than thrown at once, so
        ' ReleaseDBConnection below runs before the exception leaves the method.
        Dim oErr As ApplicationException = Nothing
        Dim oDR As OleDbDataReader = Nothing

        Try
            ' Opening and session setup are treated as one step. If either fails, the connection
            ' (possibly still Nothing) is released and a localized connection error wrapping the
            ' original is thrown, so no query runs.
            oDB = DBControlOLEDB.GetDBConnection()
            DBControlOLEDB.InicializaVariavesOracle(oDB)
        Catch ex As Exception
            DBControlOLEDB.ReleaseDBConnection(oDB)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLIENTESOLEDBSingular")), ex)
        End Try

        ' Only the code is set on the filter. An empty or Nothing CodCliente adds no condition,
        ' because VB string comparison treats Nothing as equal to an empty string.
        Dim FiltroOle = New FiltroClienteOLEDB With {.CodCliente = CodCliente}

        sSQL = New StringBuilder
        Try
            Using oCmd As New OleDbCommand()

                Dim oParam As New BOParametro
                ' The base SELECT comes from a stored parameter, not from SqlSelect. If the
                ' parameter does not load, the builder stays empty and the command text holds only
                ' the filter clauses.
                If oParam.CarregaAK1(eParametros.SFClientesConsultaClientesSelectGenerico) Then
                    sSQL.Append(oParam.ValorString)
                End If

                ' Passing False makes the first condition start with " WHERE ", so the stored text
                ' must not already contain a WHERE clause.
                MontaFiltros(FiltroOle, sSQL, oCmd, False)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDB
                oDR = oCmd.ExecuteReader
                ' Only the first row is mapped and any further matches are ignored. With no rows,
                ' obj is left untouched and False is returned.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            ' Closes the reader if it was opened before the failure. The message is a line break,
            ' the code, another line break and the SQL; for code "123" the text after
            ' "ClienteOLEDB." is CRLF, "123", CRLF, then the query.
            DBControlOLEDB.FechaDataReader(oDR)
            oErr = New ApplicationException(String.Format("Erro durante a carga do data table do ClienteOLEDB.{0}{2}{0}{1} ", vbCrLf, sSQL.ToString, CodCliente), ex)
        End Try

        ' Runs on both the success and failure paths, so the connection is always returned before
        ' a stored error is rethrown.
        DBControlOLEDB.ReleaseDBConnection(oDB)
        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Carrega um beneficiario oledb de um certo codigo e nome
    ''' </summary>
    ''' <param name="obj">Objeto de benificiario oledb</param>
    ''' <param name="CodCliente">Codigo do Cliente Oledb</param>
    ''' <returns>Trus/Flase</returns>
    ''' <remarks>Carrega Um Beneficiario pelo codigo oledb
    ''' <para>id: CARC-1</para>
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Shared Function Carrega(ByRef obj As BOClienteOLEDB, ByVal CodCliente As String, ByVal NomeCliente As String) As Boolean
        Dim bRet As Boolean = False
        Dim oDB As OleDbConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As OleDbDataReader = Nothing

        Try
            oDB = DBControlOLEDB.GetDBConnection()
            DBControlOLEDB.InicializaVariavesOracle(oDB)
        Catch ex As Exception
            DBControlOLEDB.ReleaseDBConnection(oDB)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLIENTESOLEDBSingular")), ex)
        End Try

        ' Nome is matched by MontaFiltros with LIKE, so the caller may pass wildcards such as
        ' "%SILVA%". The code condition is appended before the name condition, which keeps the ?
        ' markers in the same order as the parameters.
        Dim FiltroOle = New FiltroClienteOLEDB With {.CodCliente = CodCliente, .Nome = NomeCliente}

        sSQL = New StringBuilder
        Try
            Using oCmd As New OleDbCommand()

                Dim oParam As New BOParametro
                If oParam.CarregaAK1(eParametros.SFClientesConsultaClientesSelectGenerico) Then
                    sSQL.Append(oParam.ValorString)
                End If

                ' Same call as in the single-code overload. The stored select must end without a
                ' WHERE, because bWhere is False.
                MontaFiltros(FiltroOle, sSQL, oCmd, False)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oDB
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControlOLEDB.FechaDataReader(oDR)
            ' The error text records only the code, not the name that was also searched.
            oErr = New ApplicationException(String.Format("Erro durante a carga do data table do ClienteOLEDB.{0}{2}{0}{1} ", vbCrLf, sSQL.ToString, CodCliente), ex)
        End Try

        DBControlOLEDB.ReleaseDBConnection(oDB)
        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Traz uma lista de Clientes Identificados OLEDB a partir do codigo do telefone
    ''' </summary>
    ''' <param name="Filtro">Classe Filtro Populada com a PK (codigo do telefone)</param>
    ''' <returns>Uma lista de BODadosBeneficiario</returns>
    ''' <remarks>Traz uma lista de Clientes Identificados OLEDB usado nas propostas inteligentes integradas com a RD</remarks>
    ''' <history>
    ''' </history>
    Public Shared Function CarregaPorFiltroTelefone(Filtro As FiltroClienteOLEDB) As List(Of BODadosBeneficiario)
        ' oList stays Nothing unless the telephone branch runs. oClienteOledb and oEnd are
        ' replaced for every row, so their initial instances are never returned.
        Dim oDB As OleDbConnection = Nothing, sSQL As StringBuilder,
            oErr As ApplicationException = Nothing, oDR As OleDbDataReader = Nothing,
            oClienteOledb As New BOClienteOLEDB, oEnd As New BOEndereco, oList As List(Of BODadosBeneficiario) = Nothing,
            oResult As BODadosBeneficiario

        Try
            oDB = DBControlOLEDB.GetDBConnection()
            DBControlOLEDB.InicializaVariavesOracle(oDB)
        Catch ex As Exception
            DBControlOLEDB.ReleaseDBConnection(oDB)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLIENTESOLEDBSingular")), ex)
        End Try

        ' With a null or empty telephone no query is sent. The connection is released and Nothing
        ' is returned rather than an empty list.
        If Not String.IsNullOrEmpty(Filtro.Telefone) Then
            sSQL = New StringBuilder
            Try
                Using oCmd As New OleDbCommand()
                    Dim oParam As New BOParametro
                    If oParam.CarregaAK1(eParametros.SFClientesConsultaClientesSelectGenerico) Then
                        ' Only the column list of the generic select is kept. For "SELECT P.NOME
                        ' FROM X", IndexOf returns 14 and Substring(0, 13) yields "SELECT P.NOME",
                        ' also dropping the character just before FROM. The search is
                        ' case-sensitive.
                        Dim indiceFrom As Integer = oParam.ValorString.IndexOf("FROM")
                        sSQL.Append(oParam.ValorString.Substring(0, indiceFrom - 1))
                    End If

                    ' The appended fragment must supply the FROM part and a WHERE clause, because
                    ' MontaFiltros is called next with bWhere True and starts its first condition
                    ' with AND.
                    If oParam.CarregaAK1(eParametros.SFClientesCarregaPorFiltroTelefone) Then
                        sSQL.Append(oParam.ValorString)
                    End If

                    ' Filtro.Telefone is non-empty here, so MontaFiltros adds the T.NUMERO
                    ' condition. The fragment must therefore expose an alias T with DDD and NUMERO
                    ' columns.
                    MontaFiltros(Filtro, sSQL, oCmd, True)

                    oCmd.CommandText = sSQL.ToString
                    oCmd.Connection = oDB
                    oDR = oCmd.ExecuteReader

                    oList = New List(Of BODadosBeneficiario)
                    ' Each row yields new client, address and result objects, so no two list
                    ' entries share instances. The rows must carry the client columns, the address
                    ' columns and TELEFONE1, because both mappers read by column name.
                    Do While oDR.Read()
                        oClienteOledb = New BOClienteOLEDB()
                        CarregaDR(oDR, oClienteOledb)
                        oEnd = New BOEndereco()
                        CarregaDREndereco(oDR, oEnd)
                        oResult = New BODadosBeneficiario
                        ' A null TELEFONE1 becomes an empty string rather than Nothing.
                        If oDR("TELEFONE1") IsNot DBNull.Value Then
                            oResult.Telefone1 = oDR("TELEFONE1")
                        Else
                            oResult.Telefone1 = String.Empty
                        End If

                        ' Property names passed to PublicInstancePropertiesEqual along with the
                        ' target client and the OLE DB source object.
                        Dim lista As String() = {
                            "CurrentDB",
                            "CodCl",
                            "CodTipoCl",
                            "TipoCliente",
                            "DataAtualizacao",
                            "NomeAlt",
                            "NroVidas",
                            "CodSingular",
                            "Singular"}

                        oResult.Cliente = New BOCliente
                        ' CodTipoCl is set to Associado before the properties are copied from the OLE DB
                        ' client.
                        oResult.Cliente.CodTipoCl = eTipoCliente.Associado

                        ' The object returned by the helper, not the one created above, becomes
                        ' the result's client.
                        oResult.Cliente = DBControlOLEDB.PublicInstancePropertiesEqual(oResult.Cliente, oClienteOledb, lista)

                        Dim listaEndereco As String() = {
                                ""}
                        ' The address built from the same row is attached, so each beneficiary
                        ' pairs a client with the address columns of its own row.
                        oResult.Endereco = oEnd
                        oList.Add(oResult)
                    Loop

                    oDR.Close()
                    oDR = Nothing
                End Using

            Catch exSql As Exception
                DBControlOLEDB.FechaDataReader(oDR)
                ' Closes the reader if it is open. The message shows the telephone and sCodCliente
                ' in parentheses, followed by the SQL text.
                oErr = New ApplicationException(String.Format("Erro durante a carga do data table do ClienteOLEDB.{0}Filtro Telefone:({2}) - CodCliente:({3}){1} ", vbCrLf, sSQL.ToString, Filtro.Telefone, Filtro.sCodCliente), exSql)
            End Try
        End If

        ' Release happens whether or not the telephone branch ran and before any stored error is
        ' thrown.
        DBControlOLEDB.ReleaseDBConnection(oDB)
        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return oList
    End Function

    ''' <summary>
    ''' Carrega um List de ListItem
    ''' </summary>
    ''' <param name="Filtro">Filtro de carregamento do List de BOClienteOLEDB</param>
    ''' <param name="nMaxReg">Número Máximo de Registros</param>
    ''' <returns>Uma lista de ListItem</returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaList(Filtro As FiltroClienteOLEDB, Optional ByVal nMaxReg As Integer = 0) As List(Of ListItem)
        ' Returns a list of items, not client objects; the list is created up front, so a query
        ' with no rows gives an empty list.
        Dim oDB As OleDbConnection = Nothing, sSQL As StringBuilder,
            oErr As ApplicationException = Nothing, oDR As OleDbDataReader = Nothing,
            oList As New List(Of ListItem)
        Dim oCmd As OleDbCommand
        Try
            oDB = DBControlOLEDB.GetDBConnection()
            DBControlOLEDB.InicializaVariavesOracle(oDB)
        Catch ex As Exception
            DBControlOLEDB.ReleaseDBConnection(oDB)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCLIENTESOLEDBSingular")), ex)
        End Try

        sSQL = New StringBuilder
        Try
            oCmd = New OleDbCommand()
            Dim oParam As New BOParametro

            ' The stored SQL is a template split on "|". A template "X|MONTAFILTROS|Y|;" with
            ' nMaxReg 50 becomes X, then the filter conditions, then Y, then "50". Tokens are
            ' compared exactly, so a token padded with spaces is appended as literal text.
            If oParam.CarregaAK1(eParametros.SFClientesCarregaLista) Then
                'Arruma o SQL
                Dim aParam As String() = oParam.ValorString.Split("|"c)
                For Each sParam As String In aParam
                    If sParam.Equals("MONTAFILTROS") Then
                        ' bWhere True makes the first condition start with AND, so the template
                        ' text before this token must already contain a WHERE clause.
                        MontaFiltros(Filtro, sSQL, oCmd, True)
                    ElseIf sParam.Equals(";") Then
                        ' The row limit goes into the SQL text rather than a parameter, so it adds
                        ' no ? marker. With the default of 0, "0" is written.
                        sSQL.Append(nMaxReg.ToString)
                    Else
                        sSQL.Append(sParam)
                    End If
                Next
            End If

            'Seta as variaveis
            oCmd.CommandText = sSQL.ToString
            ' If the template parameter did not load, the command text is empty and execution
            ' fails. That failure is caught below and wrapped.
            oCmd.Connection = oDB
            oDR = oCmd.ExecuteReader
            Do While oDR.Read
                ' Column 1 is passed as the first constructor argument and column 0 as the second.
                ' GetString throws on a null or non-string value, and that exception is wrapped
                ' below.
                oList.Add(New ListItem(oDR.GetString(1), oDR.GetString(0)))
            Loop
            oDR.Close()
            oDR = Nothing
            oCmd = Nothing

        Catch ex As Exception
            DBControlOLEDB.FechaDataReader(oDR)
            ' The message reports the filter name and the SQL built so far.
            oErr = New ApplicationException(String.Format("Erro durante a carga do data table do ClienteOLEDB.{0}{2}{0}{1} ", vbCrLf, sSQL.ToString, Filtro.Nome), ex)
        End Try

        DBControlOLEDB.ReleaseDBConnection(oDB)
        If Not oErr Is Nothing Then
            Throw oErr
        End If
        Return oList
    End Function

#End Region

#Region " Utils "

    ''' <summary>
    ''' Carrega o data reader no objeto
    ''' </summary>
    ''' <param name="oDR">Data Reader do clienteoledb</param>
    ''' <param name="obj">Objeto a ser carregado</param>
    ''' <remarks>Condiciona os dados para os objetos</remarks>
    ''' <history>	
    ''' </history>
    Protected Shared Sub CarregaDR(ByVal oDR As OleDbDataReader, ByRef obj As BOClienteOLEDB)
        ' Every column is read by name, so the query must return all of them, including
        ' DATA_INCLUSAO_POS_1..10 and DATA_EXCLUSAO_POS_1..10; the reader throws for a missing
        ' column. Values are written straight to the backing fields. Null text becomes
        ' String.Empty, while null dates become Nothing.
        If Not oDR("ALERGIAS") Is DBNull.Value Then obj._Alergias = oDR("ALERGIAS") Else obj._Alergias = String.Empty
        If Not oDR("ALTURA") Is DBNull.Value Then obj._Altura = oDR("ALTURA") Else obj._Altura = String.Empty
        If Not oDR("BANDEIRAS") Is DBNull.Value Then obj._Bandeiras = oDR("BANDEIRAS") Else obj._Bandeiras = String.Empty
        If Not oDR("CAMPO1") Is DBNull.Value Then obj._Campo1 = oDR("CAMPO1") Else obj._Campo1 = String.Empty
        If Not oDR("CAMPO2") Is DBNull.Value Then obj._Campo2 = oDR("CAMPO2") Else obj._Campo2 = String.Empty
        ' CAMPO3 through CAMPO7 become Nothing on null, unlike the other CAMPO columns, which
        ' become String.Empty.
        If Not oDR("CAMPO3") Is DBNull.Value Then obj._Campo3 = oDR("CAMPO3") Else obj._Campo3 = Nothing
        If Not oDR("CAMPO4") Is DBNull.Value Then obj._Campo4 = oDR("CAMPO4") Else obj._Campo4 = Nothing
        If Not oDR("CAMPO5") Is DBNull.Value Then obj._Campo5 = oDR("CAMPO5") Else obj._Campo5 = Nothing
        If Not oDR("CAMPO6") Is DBNull.Value Then obj._Campo6 = oDR("CAMPO6") Else obj._Campo6 = Nothing
        If Not oDR("CAMPO7") Is DBNull.Value Then obj._Campo7 = oDR("CAMPO7") Else obj._Campo7 = Nothing
        If Not oDR("CAMPO8") Is DBNull.Value Then obj._Campo8 = oDR("CAMPO8") Else obj._Campo8 = String.Empty
        ' Written as Campo9; the reader's name lookup falls back to a case-insensitive match, so
        ' an upper-case column still resolves.
        If Not oDR("Campo9") Is DBNull.Value Then obj._Campo9 = oDR("Campo9") Else obj._Campo9 = String.Empty
        If Not oDR("CAMPO10") Is DBNull.Value Then obj._Campo10 = oDR("CAMPO10") Else obj._Campo10 = String.Empty
        If Not oDR("CAMPO11") Is DBNull.Value Then obj._Campo11 = oDR("CAMPO11") Else obj._Campo11 = String.Empty
        If Not oDR("CAMPO12") Is DBNull.Value Then obj._Campo12 = oDR("CAMPO12") Else obj._Campo12 = String.Empty
        If Not oDR("CIRURGIAS_REALIZADAS") Is DBNull.Value Then obj._CirurgiasRealizadas = oDR("CIRURGIAS_REALIZADAS") Else obj._CirurgiasRealizadas = String.Empty
        ' The code is trimmed, so a padded value such as "00123   " is stored as "00123" and
        ' compares equal to a typed code.
        If Not oDR("COD_CLIENTE") Is DBNull.Value Then
            obj._CodCliente = oDR("COD_CLIENTE")
            obj._CodCliente = obj._CodCliente.Trim
        Else
            obj._CodCliente = String.Empty
        End If
        If Not oDR("CPF_CNPJ") Is DBNull.Value Then obj._CpfCnpj = oDR("CPF_CNPJ") Else obj._CpfCnpj = String.Empty
        If Not oDR("DATA_INCLUSAO") Is DBNull.Value Then obj._DataInclusao = oDR("DATA_INCLUSAO") Else obj._DataInclusao = Nothing
        If Not oDR("DATA_NASC") Is DBNull.Value Then obj._DataNasc = oDR("DATA_NASC") Else obj._DataNasc = Nothing
        If Not oDR("DOENCAS") Is DBNull.Value Then obj._Doencas = oDR("DOENCAS") Else obj._Doencas = String.Empty
        If Not oDR("EST_CIVIL") Is DBNull.Value Then obj._EstCivil = oDR("EST_CIVIL") Else obj._EstCivil = String.Empty
        If Not oDR("FILIACAOMAE") Is DBNull.Value Then obj._FiliacaoMae = oDR("FILIACAOMAE") Else obj._FiliacaoMae = String.Empty
        If Not oDR("FILIACAOPAI") Is DBNull.Value Then obj._FiliacaoPai = oDR("FILIACAOPAI") Else obj._FiliacaoPai = String.Empty
        If Not oDR("HOSPITAIS_ATENDIMENTO") Is DBNull.Value Then obj._HospitaisAtendimento = oDR("HOSPITAIS_ATENDIMENTO") Else obj._HospitaisAtendimento = String.Empty
        If Not oDR("HOSPITALIZACAO") Is DBNull.Value Then obj._Hospitalizacao = oDR("HOSPITALIZACAO") Else obj._Hospitalizacao = String.Empty
        If Not oDR("MEDICAMENTOS_USO") Is DBNull.Value Then obj._MedicamentosUso = oDR("MEDICAMENTOS_USO") Else obj._MedicamentosUso = String.Empty
        If Not oDR("MEDICOS_ATENDIMENTO") Is DBNull.Value Then obj._MedicosAtendimento = oDR("MEDICOS_ATENDIMENTO") Else obj._MedicosAtendimento = String.Empty
        If Not oDR("NOME") Is DBNull.Value Then obj._Nome = oDR("NOME") Else obj._Nome = String.Empty
        If Not oDR("PESO") Is DBNull.Value Then obj._Peso = oDR("PESO") Else obj._Peso = String.Empty
        If Not oDR("PROFISSAO") Is DBNull.Value Then obj._Profissao = oDR("PROFISSAO") Else obj._Profissao = String.Empty
        If Not oDR("RELIGIAO") Is DBNull.Value Then obj._Religiao = oDR("RELIGIAO") Else obj._Religiao = String.Empty
        If Not oDR("SEXO") Is DBNull.Value Then obj._Sexo = oDR("SEXO") Else obj._Sexo = String.Empty
        If Not oDR("DATA_EXCLUSAO") Is DBNull.Value Then obj._DataExclusao = oDR("DATA_EXCLUSAO") Else obj._DataExclusao = Nothing

        ' Ten numbered pairs follow. The POS_n inclusion and exclusion dates go to
        ' _DataInclusao_Bandn and _DataExclusao_Bandn, with Nothing for null.
        If Not oDR("DATA_INCLUSAO_POS_1") Is DBNull.Value Then obj._DataInclusao_Band1 = oDR("DATA_INCLUSAO_POS_1") Else obj._DataInclusao_Band1 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_1") Is DBNull.Value Then obj._DataExclusao_Band1 = oDR("DATA_EXCLUSAO_POS_1") Else obj._DataExclusao_Band1 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_2") Is DBNull.Value Then obj._DataInclusao_Band2 = oDR("DATA_INCLUSAO_POS_2") Else obj._DataInclusao_Band2 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_2") Is DBNull.Value Then obj._DataExclusao_Band2 = oDR("DATA_EXCLUSAO_POS_2") Else obj._DataExclusao_Band2 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_3") Is DBNull.Value Then obj._DataInclusao_Band3 = oDR("DATA_INCLUSAO_POS_3") Else obj._DataInclusao_Band3 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_3") Is DBNull.Value Then obj._DataExclusao_Band3 = oDR("DATA_EXCLUSAO_POS_3") Else obj._DataExclusao_Band3 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_4") Is DBNull.Value Then obj._DataInclusao_Band4 = oDR("DATA_INCLUSAO_POS_4") Else obj._DataInclusao_Band4 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_4") Is DBNull.Value Then obj._DataExclusao_Band4 = oDR("DATA_EXCLUSAO_POS_4") Else obj._DataExclusao_Band4 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_5") Is DBNull.Value Then obj._DataInclusao_Band5 = oDR("DATA_INCLUSAO_POS_5") Else obj._DataInclusao_Band5 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_5") Is DBNull.Value Then obj._DataExclusao_Band5 = oDR("DATA_EXCLUSAO_POS_5") Else obj._DataExclusao_Band5 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_6") Is DBNull.Value Then obj._DataInclusao_Band6 = oDR("DATA_INCLUSAO_POS_6") Else obj._DataInclusao_Band6 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_6") Is DBNull.Value Then obj._DataExclusao_Band6 = oDR("DATA_EXCLUSAO_POS_6") Else obj._DataExclusao_Band6 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_7") Is DBNull.Value Then obj._DataInclusao_Band7 = oDR("DATA_INCLUSAO_POS_7") Else obj._DataInclusao_Band7 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_7") Is DBNull.Value Then obj._DataExclusao_Band7 = oDR("DATA_EXCLUSAO_POS_7") Else obj._DataExclusao_Band7 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_8") Is DBNull.Value Then obj._DataInclusao_Band8 = oDR("DATA_INCLUSAO_POS_8") Else obj._DataInclusao_Band8 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_8") Is DBNull.Value Then obj._DataExclusao_Band8 = oDR("DATA_EXCLUSAO_POS_8") Else obj._DataExclusao_Band8 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_9") Is DBNull.Value Then obj._DataInclusao_Band9 = oDR("DATA_INCLUSAO_POS_9") Else obj._DataInclusao_Band9 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_9") Is DBNull.Value Then obj._DataExclusao_Band9 = oDR("DATA_EXCLUSAO_POS_9") Else obj._DataExclusao_Band9 = Nothing

        If Not oDR("DATA_INCLUSAO_POS_10") Is DBNull.Value Then obj._DataInclusao_Band10 = oDR("DATA_INCLUSAO_POS_10") Else obj._DataInclusao_Band10 = Nothing
        If Not oDR("DATA_EXCLUSAO_POS_10") Is DBNull.Value Then obj._DataExclusao_Band10 = oDR("DATA_EXCLUSAO_POS_10") Else obj._DataExclusao_Band10 = Nothing

    End Sub

    ''' <summary>
    ''' Esta rotina monta os filtros padrão do select geral dos beneficiários por oledb
    ''' </summary>
    ''' <param name="Filtro">O objacto com os filtros</param>
    ''' <param name="oCmd">O comando a ter os parametros adicionados</param>
    ''' <param name="sb">O StringBuilder, para armazenar o SQL</param>
    ''' <remarks>Adiciona todos os comandos dos filtros do Beneficiario nas 3 variaveis
    ''' </remarks>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroClienteOLEDB, ByRef sb As StringBuilder, ByRef oCmd As OleDbCommand, ByRef bWhere As Boolean)

        ' A Nothing filter adds nothing. Each block opens with " WHERE " and sets bWhere the first
        ' time, then uses " AND ". OLE DB binds ? markers by position, not by parameter name, so
        ' the order of Parameters.Add must follow the order of the markers in sb.
        If Not Filtro Is Nothing Then

            ' True only when none of the day, month or year flags has a value, even a value of
            ' False.
            Dim bSemData As Boolean = (Not Filtro.PesquisaPeloDiaNascimento.HasValue) AndAlso _
                                      (Not Filtro.PesquisaPeloMesNascimento.HasValue) AndAlso _
                                      (Not Filtro.PesquisaPeloAnoNascimento.HasValue)

            If Filtro.CodCliente <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Added before its text is appended, but this block still places its single marker
                ' in the correct position relative to the other blocks.
                oCmd.Parameters.Add("@pCodCliente", OleDbType.VarChar, 26)
                ' With UseLike the caller must include the wildcards in CodCliente; without it the
                ' match is exact.
                If Filtro.UseLike Then
                    sb.Append("	P.COD_CLIENTE LIKE ? ")
                Else
                    sb.Append("	P.COD_CLIENTE = ? ")
                End If

                oCmd.Parameters("@pCodCliente").Value = Filtro.CodCliente
            End If

            If Filtro.CpfCnpj <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' CPF/CNPJ is always matched with LIKE, so a value without wildcards behaves as an
                ' equality test.
                sb.Append("	P.CPF_CNPJ LIKE ? ")
                oCmd.Parameters.Add("@pCpfCnpj", OleDbType.VarChar, 16)
                oCmd.Parameters("@pCpfCnpj").Value = Filtro.CpfCnpj
            End If

            ' An exact date is used only when no partial flag has a value. If all flags hold
            ' False, this block and the partial blocks below are all skipped, and the date is not
            ' filtered at all.
            If Filtro.DataNasc.HasValue And bSemData Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATA_NASC = ? ")
                oCmd.Parameters.Add("@pDataNasc", OleDbType.Date, 18)
                oCmd.Parameters("@pDataNasc").Value = Filtro.DataNasc
            End If

            If Filtro.Nome <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.NOME LIKE ? ")
                oCmd.Parameters.Add("@pNome", OleDbType.VarChar, 60)
                oCmd.Parameters("@pNome").Value = Filtro.Nome
            End If

            ' A comma-separated list of codes becomes one IN list with one bound parameter per
            ' code.
            If Filtro.sCodCliente <> String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                Dim aCodigos As String() = Filtro.sCodCliente.Split(","c)
                Dim aMarcadores As New List(Of String)
                For i As Integer = 0 To aCodigos.Length - 1
                    Dim sCodigo As String = aCodigos(i).Trim
                    ' Surrounding quotes are stripped and doubled quotes are undone, so "'A1',
                    ' 'O''B'" binds "A1" and "O'B" and produces " P.COD_CLIENTE IN (?,?) ". An
                    ' empty entry such as the tail of "A1," binds an empty string.
                    If sCodigo.Length >= 2 AndAlso sCodigo.StartsWith("'") AndAlso sCodigo.EndsWith("'") Then
                        sCodigo = sCodigo.Substring(1, sCodigo.Length - 2).Replace("''", "'")
                    End If
                    aMarcadores.Add("?")
                    ' The index suffix keeps each parameter name unique; binding itself still
                    ' follows position.
                    oCmd.Parameters.Add("@psCodCliente" & i.ToString, OleDbType.VarChar, 26).Value = sCodigo
                Next

                sb.Append(String.Format(" P.COD_CLIENTE IN ({0}) ", String.Join(",", aMarcadores)))
            End If

            If Filtro.Ativos.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                Dim bTemAtivoCodFiltro As Boolean = False
                Dim oParam = New BOParametro
                ' If the parameter does not load, the date-based active test is applied by
                ' default.
                If oParam.CarregaAK1(eParametros.ClienteCadastroAtivoParaTransporte) Then
                    bTemAtivoCodFiltro = oParam.ValorBit
                Else
                    bTemAtivoCodFiltro = True
                End If


                If bTemAtivoCodFiltro Then
                    If Filtro.Ativos Then
                        ' Active means no exclusion date or one in the future. Inactive means an
                        ' exclusion date already in the past, so a date exactly equal to SYSDATE
                        ' matches neither.
                        sb.Append("	(P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO > SYSDATE) ")
                    Else
                        sb.Append("	(P.DATA_EXCLUSAO IS NOT NULL AND P.DATA_EXCLUSAO < SYSDATE) ")
                    End If
                End If
                Dim UsaAtivoOledb As Boolean?
                UsaAtivoOledb = Nothing
                Dim bUsaAtivoOledb = New BOParametro
                ' Stays Nothing when the parameter does not load, so the ativo column is tested
                ' only when this parameter loads and is true.
                If bUsaAtivoOledb.CarregaAK1(eParametros.ClienteCadastroUsaAtivoParFitro) Then
                    UsaAtivoOledb = bUsaAtivoOledb.ValorBit
                End If

                If Not UsaAtivoOledb Is Nothing Then
                    If UsaAtivoOledb Then
                        ' The AND is needed only when the date-based clause was written just
                        ' before.
                        If bTemAtivoCodFiltro Then
                            sb.Append(" AND ")
                        End If
                        If Filtro.Ativos Then
                            ' Both '1' and 'S' count as active, and both '0' and 'N' as inactive.
                            sb.Append(" p.ativo in ('1','S') ")
                        Else
                            sb.Append(" p.ativo in ('0','N') ")
                        End If

                    End If
                End If

                ' The WHERE or AND is already appended, so when neither clause was written " 1 = 1
                ' " keeps the SQL valid, for example " WHERE  1 = 1 ".
                If Not bTemAtivoCodFiltro AndAlso Not (UsaAtivoOledb.HasValue AndAlso UsaAtivoOledb.Value) Then
                    sb.Append(" 1 = 1 ")
                End If

            End If

            ' The partial-date flags cascade. The day flag adds day, month and year; the month
            ' flag adds month and year; the year flag adds only year. With 15/03/1980 and the
            ' month flag set, " EXTRACT(MONTH ...) = 3 AND EXTRACT(YEAR ...) = 1980 " is appended.
            If Filtro.DataNasc.HasValue Then
                If Filtro.PesquisaPeloDiaNascimento Then
                    ' DIA
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' The day, month and year are written into the text as integers rather than
                    ' bound, so they add no ? markers and do not shift the parameter order.
                    sb.AppendFormat(" EXTRACT(DAY FROM P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Day)
                End If

                If Filtro.PesquisaPeloMesNascimento Or Filtro.PesquisaPeloDiaNascimento Then
                    'MES
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.AppendFormat(" EXTRACT(MONTH FROM P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Month)
                End If

                If Filtro.PesquisaPeloAnoNascimento Or Filtro.PesquisaPeloMesNascimento Or Filtro.PesquisaPeloDiaNascimento Then
                    'ano
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.AppendFormat(" EXTRACT(YEAR FROM P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Year)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(Filtro.Telefone) Then
                Dim Tel As String = String.Empty
                Dim DDD As String = String.Empty
                ' The raw telephone is split into area code and number. The DDD condition is added
                ' only when an area code was found.
                Dim result As (DDD As String, Tel As String) = BOTelefone.SeparaDDDeTelefone(Filtro.Telefone)
                DDD = result.DDD
                Tel = result.Tel

                If Not String.IsNullOrEmpty(DDD) Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	T.DDD = ? ")
                    oCmd.Parameters.Add("@pDDD", OleDbType.VarChar, 2)
                    oCmd.Parameters("@pDDD").Value = DDD
                End If

                ' The number condition is always added when a telephone is given, even if the
                ' split leaves Tel empty.
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	T.NUMERO = ? ")
                oCmd.Parameters.Add("@pTelefone", OleDbType.VarChar, 10)
                oCmd.Parameters("@pTelefone").Value = Tel
            End If

        End If
    End Sub

#End Region

#Region " Traz o select puro montado "

    ''' <summary>
    ''' Monta o select puro, sem filtros
    ''' </summary>
    ''' <param name="bFrom">Flag que indica se deve ser incluida a parte FROM do sql original</param>
    ''' <returns>Puro select usado no carrega de ClienteOLEDB</returns>
    ''' <remarks>Select Simples 
    ''' <para>id: SELS-12</para>
    ''' </remarks>
    ''' <history>		
    ''' </history>
    Protected Shared Function SqlSelect(Optional ByVal bFrom As Boolean = True) As String
        ' Builds a fixed column list on the alias P, which matches the P-prefixed columns used by
        ' MontaFiltros. With bFrom False the caller must append its own FROM clause.
        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT ")
        sSQL.Append("	P.COD_CLIENTE ")
        sSQL.Append("	,P.BANDEIRAS ")
        sSQL.Append("	,P.NOME ")
        sSQL.Append("	,P.PROFISSAO ")
        sSQL.Append("	,P.DATA_NASC ")
        sSQL.Append("	,P.SEXO ")
        sSQL.Append("	,P.EST_CIVIL ")
        sSQL.Append("	,P.CPF_CNPJ ")
        sSQL.Append("	,P.PESO ")
        sSQL.Append("	,P.ALTURA ")
        sSQL.Append("	,P.HOSPITALIZACAO ")
        sSQL.Append("	,P.RELIGIAO ")
        sSQL.Append("	,P.MEDICAMENTOS_USO ")
        sSQL.Append("	,P.CIRURGIAS_REALIZADAS ")
        sSQL.Append("	,P.ALERGIAS ")
        sSQL.Append("	,P.MEDICOS_ATENDIMENTO ")
        sSQL.Append("	,P.HOSPITAIS_ATENDIMENTO ")
        sSQL.Append("	,P.FILIACAOPAI ")
        sSQL.Append("	,P.FILIACAOMAE ")
        sSQL.Append("	,P.DOENCAS ")
        sSQL.Append("	,P.CAMPO1 ")
        sSQL.Append("	,P.CAMPO2 ")
        sSQL.Append("	,P.CAMPO3 ")
        sSQL.Append("	,P.CAMPO4 ")
        sSQL.Append("	,P.CAMPO5 ")
        sSQL.Append("	,P.CAMPO6 ")
        sSQL.Append("	,P.CAMPO7 ")
        sSQL.Append("	,P.CAMPO8 ")
        sSQL.Append("	,P.Campo9 ")
        sSQL.Append("	,P.CAMPO10 ")
        sSQL.Append("	,P.CAMPO11 ")
        sSQL.Append("	,P.CAMPO12 ")
        sSQL.Append("	,P.DATA_INCLUSAO ")
        sSQL.Append("	,P.DATA_EXCLUSAO ")

        If bFrom Then
            ' Each column line ends with a space, so FROM can follow the last column directly.
            sSQL.Append("FROM	sis.vw_cliente_identificado_true P ")
        End If

        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Carrega um endereço a partir do proprio DATA READER do cliente OLEDB
    ''' </summary>
    ''' <param name="oDR">Datareader do SQL ao carregar um Cliente OLEDB</param>
    ''' <param name="obj">Objeto a ser carregado</param>
    ''' <remarks></remarks>
    ''' <history>		
    ''' </history>
    Protected Shared Sub CarregaDREndereco(ByVal oDR As OleDbDataReader, ByRef obj As BOEndereco)
        ' Reads from the same reader row as the client mapping. COD_CLIENTE is not trimmed here,
        ' unlike in CarregaDR.
        If Not oDR("COD_CLIENTE") Is DBNull.Value Then obj._CodCliente = oDR("COD_CLIENTE") Else obj._CodCliente = String.Empty
        If Not oDR("TIPO_ENDERECO") Is DBNull.Value Then
            ' Only the first character is compared. For example "R" or "RES" give 1, while
            ' "XR" gives 2.
            If oDR("TIPO_ENDERECO").ToString.StartsWith("R") Then
                obj._TipoEndereco = eTiposEnderecos.Residencial
            Else
                obj._TipoEndereco = eTiposEnderecos.Comercial
            End If
        Else
            obj._TipoEndereco = Nothing
        End If
        ' Null text columns become String.Empty; CIDADE below is the exception and becomes
        ' Nothing.
        If Not oDR("ENDERECO") Is DBNull.Value Then obj._Endereco = oDR("ENDERECO") Else obj._Endereco = String.Empty
        If Not oDR("NUMERAL") Is DBNull.Value Then obj._Numeral = oDR("NUMERAL") Else obj._Numeral = String.Empty
        If Not oDR("COMPLEMENTO") Is DBNull.Value Then obj._Complemento = oDR("COMPLEMENTO") Else obj._Complemento = String.Empty
        If Not oDR("CEP") Is DBNull.Value Then obj._Cep = oDR("CEP") Else obj._Cep = String.Empty
        If Not oDR("DESCRICAO") Is DBNull.Value Then obj._Descricao = oDR("DESCRICAO") Else obj._Descricao = String.Empty
        If Not oDR("REFERENCIA") Is DBNull.Value Then obj._Referencia = oDR("REFERENCIA") Else obj._Referencia = String.Empty
        ' The district is set through the BairroStr property rather than a backing field.
        If Not oDR("BAIRRO") Is DBNull.Value Then obj.BairroStr = oDR("BAIRRO") Else obj.BairroStr = String.Empty
        If Not oDR("CIDADE") Is DBNull.Value Then obj._Cidade = oDR("CIDADE") Else obj._Cidade = Nothing
        If Not oDR("UF") Is DBNull.Value Then obj._UF = oDR("UF") Else obj._UF = String.Empty
        If Not oDR("PAIS") Is DBNull.Value Then obj._Pais = oDR("PAIS") Else obj._Pais = String.Empty
    End Sub

#End Region


#End Region

End Class
