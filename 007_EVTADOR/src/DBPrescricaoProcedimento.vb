' Maps rows of the PRESCRICOES_PROCEDIMENTOS table to BOPrescricaoProcedimento objects and back,
' using shared methods only. The reads share one pipeline: SqlSelect supplies the column list and
' the P alias, MontaFiltros appends a WHERE clause and matching parameters from a filter object,
' and CarregaDR copies a positioned reader row into the object's fields. The writes (Salva,
' UpdateLido and Remove) run inside a transaction through BOOpcoes, and commit or roll back here
' only when Opcoes.bTExterna is False. Each public method takes an optional BOOpcoes, initializes
' its connection before any SQL, and finalizes that connection before the exception that BOOpcoes
' built from a failure leaves the method.
Imports System.Text
Imports System.Data.SqlClient
''' <summary>
''' Every method is Shared and works only on the BOPrescricaoProcedimento passed in or created,
''' reading and writing its underscored fields directly.
''' </summary>
Public Class DBPrescricaoProcedimento

       Friend BOPrescricaoProcedimento As Object

       ''' <summary>
       ''' Carrega uma instância de BOPrescricaoProcedimento à partir de uma pesquisa no BD
       ''' </summary>
       ''' <param name="obj">Instância de BOPrescricaoProcedimento a ser carregada</param>
       ''' <param name="CodPrescricaoProcedimento">Campo Codigo da Chave Primária</param>
       ''' <param name="Opcoes">Algumas Opcoes do BO</param>
       ''' <returns>True se conseguiu preencher o objeto</returns>
       ''' <remarks>***ATENCAO*** objeto nao criado no BO</remarks>
       Public Shared Function Carrega(ByRef obj As BOPrescricaoProcedimento, ByVal CodPrescricaoProcedimento As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
           ' Reads by primary key. The WHERE is appended straight after SqlSelect, which ends with
           ' the FROM clause and a trailing space, so no filter object is involved. Only the first
           ' row is read; when none comes back, obj is left untouched and False is returned.
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing
           Dim aDR As SqlDataReader = Nothing
           Dim bAchou As Boolean = False
           ' A missing Opcoes is replaced by the one from BOOpcoes.InicializaMAT, and the value
           ' looked up under TabPrescricoesProcedimentosSingular is then handed to
           ' InicializaConnection with eGenero.Feminino; each public method here repeats this pair
           ' unchanged.
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Try
               sSQL = New StringBuilder
               sSQL.Append(SqlSelect)
               sSQL.Append("WHERE  COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")

               Using sCmd As New SqlCommand
                   sCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", CodPrescricaoProcedimento)

                   aDR = Opcoes.ExecutaDataReader(sCmd, sSQL.ToString)

                   ' bAchou is set before CarregaDR runs, but a failure inside the load is
                   ' rethrown at the end, so True is returned only after a complete load.
                   If aDR.Read Then
                       bAchou = True
                       CarregaDR(aDR, obj)
                   End If

                   aDR.Close()
               End Using
           Catch ex As Exception
               ' On failure the reader may still be open, so it is closed here. The exception is
               ' converted by ExceptionInConsulta but held in oEx, so FinalizaConnection runs
               ' before it is thrown.
               DBControl.FechaDataReader(aDR)
               oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oEx Is Nothing = False Then Throw oEx

           Return bAchou
       End Function

       ''' <summary>
       ''' Verifica se existe um elemento na base segunda os Filtros
       ''' </summary>
       ''' <param name="Filtro">Filtros para pesquisa</param>
       ''' <param name="Opcoes">Algumas opcoes do BO</param>
       ''' <remarks>True se achou</remarks>
       Public Shared Function Existe(ByVal Filtro As FiltroPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing) As Boolean
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing
           Dim aDR As SqlDataReader = Nothing
           ' bWhere starts False, so the first condition MontaFiltros applies opens the WHERE
           ' clause and any later ones are joined with AND.
           Dim bWhere As Boolean = False
           Dim bAchou As Boolean = False
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Try
               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   sSQL.Append(SqlSelect)
                   ' SqlSelect starts with SELECT and has that word nowhere else, so this Replace
                   ' yields SELECT TOP 1, since one row is enough to answer. With a Nothing filter
                   ' no WHERE is added, and the result is True whenever the table has any row.
                   sSQL.Replace("SELECT", "SELECT TOP 1")

                   'Passagem dos Parametros do Filtro
                   MontaFiltros(Filtro, sSQL, sCmd, bWhere)

                   aDR = Opcoes.ExecutaDataReader(sCmd, sSQL.ToString)

                   If aDR.Read Then
                       bAchou = True
                   End If

                   aDR.Close()
                   ' aDR is set to Nothing once closed, so the Catch hands FechaDataReader only a
                   ' reader that was still in use.
                   aDR = Nothing
               End Using
           Catch ex As Exception
               DBControl.FechaDataReader(aDR)
               oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oEx Is Nothing = False Then Throw oEx

           Return bAchou
       End Function

       ''' <summary>
       ''' Carrega uma Coleção de BOPrescricaoProcedimento à partir de uma pesquisa no BD
       ''' </summary>
       ''' <param name="Filtro">Filtro para pesquisa</param>
       ''' <param name="Opcoes">Algumas opcoes do BO</param>
       ''' <returns>Um Array de objetos BOPrescricaoProcedimento</returns>
       Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOPrescricaoProcedimento()
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing
           Dim aDR As SqlDataReader = Nothing
           Dim bWhere As Boolean = False
           Dim _array As New ArrayList
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Try
               Dim bo As BOPrescricaoProcedimento
               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   ' A MaxReg of 0 or below leaves the query unlimited. Example: MaxReg = 50 turns
                   ' the leading SELECT into SELECT TOP 50, and at most 50 rows come back.
                   ' SqlSelect has no ORDER BY, so which rows those are is up to the database.
                   sSQL.Append(SqlSelect)

                   'Aplicar Filtro de registros Máximos (TOP X) via código sem mudar a Procedure Select
                   If MaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                   'Passagem dos Parametros do Filtro
                   MontaFiltros(Filtro, sSQL, sCmd, bWhere)

                   aDR = Opcoes.ExecutaDataReader(sCmd, sSQL.ToString)
                   ' Each row gets its own new object, so the returned items share no state. An
                   ' empty result yields a zero-length array, not Nothing.
                   While aDR.Read
                       bo = New BOPrescricaoProcedimento
                       CarregaDR(aDR, bo)
                       _array.Add(bo)
                   End While

                   aDR.Close()
                   aDR = Nothing
               End Using
           Catch ex As Exception
               DBControl.FechaDataReader(aDR)
               oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oEx Is Nothing = False Then Throw oEx
           ' ToArray with the element type builds a typed BOPrescricaoProcedimento array from the
           ' untyped ArrayList; the DirectCast only changes the static type.
           Return DirectCast(_array.ToArray(GetType(BOPrescricaoProcedimento)), BOPrescricaoProcedimento())
       End Function

       ''' <summary>
       ''' Carrega uma DataTable de BOPrescricaoProcedimento
       ''' </summary>
       ''' <param name="Filtro">Filtro para pesquisa</param>
       ''' <param name="Opcoes">Algumas opcoes do BO</param>
       ''' <returns>Uma DataTable com os registros encontrados</returns>
       Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing
           Dim bWhere As Boolean = False
           ' Tabela starts as an empty table, but on any failure the exception is thrown instead
           ' of returning it.
           Dim Tabela As New DataTable
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Try
               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   sSQL.Append(SqlSelect)

                   'Aplicar Filtro de registros Máximos (TOP X) via código sem mudar a Procedure Select
                   If MaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                   'Passagem dos Parametros do Filtro
                   MontaFiltros(Filtro, sSQL, sCmd, bWhere)

                   ' ExecutaDataAdapter hands back the whole result at once, so no reader is left
                   ' open on failure and the Catch only converts the exception.
                   Tabela = Opcoes.ExecutaDataAdapter(sCmd, sSQL.ToString)

               End Using
           Catch ex As Exception
               oEx = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oEx Is Nothing = False Then Throw oEx
           Return Tabela
       End Function

       ''' <summary>
       ''' Monta Parametros da DB de acordo com o filtro
       ''' </summary>
       Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPrescricaoProcedimento, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
           ' A Nothing filter adds no clause and no parameter, leaving a query over the whole
           ' table. bWhere is ByRef, so the caller learns whether a WHERE already exists.
           If Filtro Is Nothing Then Exit Sub

           ' Every property follows one shape. The first condition appended opens with WHERE and
           ' sets bWhere, and later ones start with AND. Each value goes in as a named parameter,
           ' compared against a column of the P alias from SqlSelect. Conditions combine with AND
           ' only.
           If Filtro.CodConduta.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_CONDUTA = @CodConduta ")
               oCmd.Parameters.AddWithValue("@CodConduta", Filtro.CodConduta.Value)
           End If


           If Filtro.CodCondutaI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_CONDUTA >= @CodCondutaI ")
               oCmd.Parameters.AddWithValue("@CodCondutaI", Filtro.CodCondutaI.Value)
           End If

           ' Nothing checks that F is not below I; CodCondutaI = 10 with CodCondutaF = 5 simply
           ' matches no rows.
           If Filtro.CodCondutaF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_CONDUTA <= @CodCondutaF ")
               oCmd.Parameters.AddWithValue("@CodCondutaF", Filtro.CodCondutaF.Value)
           End If

           ' Same exact, lower-bound and upper-bound trio as for COD_CONDUTA, each parameter named
           ' after its filter property.
           If Filtro.CodDecisao.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_DECISAO = @CodDecisao ")
               oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
           End If


           If Filtro.CodDecisaoI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
               oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
           End If

           If Filtro.CodDecisaoF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
               oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
           End If

           If Filtro.CodEquipe.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_EQUIPE = @CodEquipe ")
               oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
           End If


           If Filtro.CodEquipeI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
               oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
           End If

           If Filtro.CodEquipeF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
               oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
           End If

           If Filtro.CodPaciente.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PACIENTE = @CodPaciente ")
               oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
           End If


           If Filtro.CodPacienteI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
               oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
           End If

           If Filtro.CodPacienteF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
               oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
           End If

           ' The key column can be filtered like any other here, whereas Carrega builds its own
           ' literal WHERE for a single key.
           If Filtro.CodPrescricaoProcedimento.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO = @CodPrescricaoProcedimento ")
               oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimento", Filtro.CodPrescricaoProcedimento.Value)
           End If


           If Filtro.CodPrescricaoProcedimentoI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO >= @CodPrescricaoProcedimentoI ")
               oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoI", Filtro.CodPrescricaoProcedimentoI.Value)
           End If

           If Filtro.CodPrescricaoProcedimentoF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO <= @CodPrescricaoProcedimentoF ")
               oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoF", Filtro.CodPrescricaoProcedimentoF.Value)
           End If

           If Filtro.CodProcedimentoTipo.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PROCEDIMENTO_TIPO = @CodProcedimentoTipo ")
               oCmd.Parameters.AddWithValue("@CodProcedimentoTipo", Filtro.CodProcedimentoTipo.Value)
           End If


           If Filtro.CodProcedimentoTipoI.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PROCEDIMENTO_TIPO >= @CodProcedimentoTipoI ")
               oCmd.Parameters.AddWithValue("@CodProcedimentoTipoI", Filtro.CodProcedimentoTipoI.Value)
           End If

           If Filtro.CodProcedimentoTipoF.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.COD_PROCEDIMENTO_TIPO <= @CodProcedimentoTipoF ")
               oCmd.Parameters.AddWithValue("@CodProcedimentoTipoF", Filtro.CodProcedimentoTipoF.Value)
           End If

           ' In Visual Basic a Nothing string compares equal to String.Empty, so both skip this
           ' filter. The text goes to LIKE exactly as given, with no added wildcards. Example:
           ' 'dor' matches only an OBSERVACOES of 'dor', subject to the column's collation, while
           ' '%dor%' matches any text containing it.
           If Not Filtro.Observacoes = String.Empty Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.OBSERVACOES LIKE @Observacoes ")
               oCmd.Parameters.AddWithValue("@Observacoes", Filtro.Observacoes)
           End If


           ' Unlike the other filters, this value is formatted into the SQL text rather than
           ' passed as a parameter. It keeps rows whose TSTAMP, cast to INT, is strictly greater.
           ' Example: Timestamp = 1500 appends CAST(P.TSTAMP AS INT) > 1500.
           If Filtro.Timestamp.HasValue Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
           End If


           ' Uid behaves like Observacoes: empty or Nothing is ignored, and any wildcards must
           ' come from the caller.
           If Not Filtro.Uid = String.Empty Then
               If bWhere = False Then
                   sb.Append(" WHERE ")
                   bWhere = True
               Else
                   sb.Append(" AND ")
               End If
               sb.Append("	P.UID LIKE @Uid ")
               oCmd.Parameters.AddWithValue("@Uid", Filtro.Uid)
           End If


       End Sub

       ''' <summary>
       ''' Monta o String de Pesquisa de PrescricaoProcedimento
       ''' </summary>
       Protected Shared Function SqlSelect() As String
           ' The text must start with the word SELECT, because Existe, CarregaArray and CarregaDT
           ' insert TOP by replacing it. It must also end with the FROM clause aliased P plus a
           ' trailing space, because callers append WHERE conditions that name P columns directly
           ' after it.
           Dim sb As New StringBuilder
           sb.Append("SELECT" & vbTab & "COD_CONDUTA ")
           sb.Append("	,COD_DECISAO ")
           sb.Append("	,COD_EQUIPE ")
           sb.Append("	,COD_PACIENTE ")
           sb.Append("	,COD_PRESCRICAO_PROCEDIMENTO ")
           sb.Append("	,COD_PROCEDIMENTO_TIPO ")
           sb.Append("	,OBSERVACOES ")
           ' TSTAMP is cast to INT and aliased back to its own name, so CarregaDR reads an integer
           ' under TSTAMP and Salva can compare it against CAST([TSTAMP] AS INT) in its UPDATE.
           sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
           sb.Append("	,UID ")
           ' LIDO is read here but written only by UpdateLido; Salva neither inserts nor updates
           ' it.
           sb.Append(" ,LIDO ")

           sb.Append("FROM" & vbTab & "PRESCRICOES_PROCEDIMENTOS P ")
           Return sb.ToString
       End Function

       ''' <summary>
       ''' Carrega uma Instância de BOPrescricaoProcedimento de um SqlDataReader
       ''' </summary>
       ''' <param name="oDR">SqlDataReader com cursor posicionado</param>
       ''' <param name="obj">Instancia de BOPrescricaoProcedimento que será carregada</param>
       Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPrescricaoProcedimento)
           ' Expects the reader to be positioned on a row that has the SqlSelect column names,
           ' since Item by a missing name throws. NULL integer columns become Nothing in the
           ' nullable fields, while NULL text columns become String.Empty. This mirrors Salva,
           ' which writes empty text back as NULL.
           If oDR.Item("COD_CONDUTA") Is DBNull.Value = False Then
               obj._CodConduta = oDR.Item("COD_CONDUTA")
           Else
               obj._CodConduta = Nothing
           End If

           If oDR.Item("COD_DECISAO") Is DBNull.Value = False Then
               obj._CodDecisao = oDR.Item("COD_DECISAO")
           Else
               obj._CodDecisao = Nothing
           End If

           If oDR.Item("COD_EQUIPE") Is DBNull.Value = False Then
               obj._CodEquipe = oDR.Item("COD_EQUIPE")
           Else
               obj._CodEquipe = Nothing
           End If

           If oDR.Item("COD_PACIENTE") Is DBNull.Value = False Then
               obj._CodPaciente = oDR.Item("COD_PACIENTE")
           Else
               obj._CodPaciente = Nothing
           End If

           ' The key is loaded like any other column; once it is set, a later Salva chooses UPDATE
           ' instead of INSERT.
           If oDR.Item("COD_PRESCRICAO_PROCEDIMENTO") Is DBNull.Value = False Then
               obj._CodPrescricaoProcedimento = oDR.Item("COD_PRESCRICAO_PROCEDIMENTO")
           Else
               obj._CodPrescricaoProcedimento = Nothing
           End If

           If oDR.Item("COD_PROCEDIMENTO_TIPO") Is DBNull.Value = False Then
               obj._CodProcedimentoTipo = oDR.Item("COD_PROCEDIMENTO_TIPO")
           Else
               obj._CodProcedimentoTipo = Nothing
           End If

           If oDR.Item("OBSERVACOES") Is DBNull.Value = False Then
               obj._Observacoes = oDR.Item("OBSERVACOES")
           Else
               obj._Observacoes = String.Empty
           End If

           ' TSTAMP arrives already cast to INT by SqlSelect, and Salva sends this value back in
           ' its UPDATE's WHERE clause.
           If oDR.Item("TSTAMP") Is DBNull.Value = False Then
               obj._Tstamp = oDR.Item("TSTAMP")
           Else
               obj._Tstamp = Nothing
           End If

           If oDR.Item("UID") Is DBNull.Value = False Then
               obj._Uid = oDR.Item("UID")
           Else
               obj._Uid = String.Empty
           End If


           ' A NULL LIDO stays Nothing, and UpdateLido writes Nothing back as NULL.
           If oDR.Item("LIDO") Is DBNull.Value = False Then
               obj._Lido = oDR.Item("LIDO")
           Else
               obj._Lido = Nothing
           End If


       End Sub

       ''' <summary>
       ''' Writes only the LIDO column for the row identified by obj's key. Unlike Salva, it puts no
       ''' timestamp in the WHERE clause and does not read TSTAMP back into obj.
       ''' </summary>
       Public Shared Sub UpdateLido(ByRef obj As BOPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing)
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing

           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           ' bTExterna is read after InicializaConnection and before IniciaTransacao. When it is
           ' True, this method neither commits nor rolls back; only the False case does so here.
           Dim bTExterna As Boolean = Opcoes.bTExterna
           Try
               Opcoes.IniciaTransacao()
               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   With sCmd
                       If obj._CodPrescricaoProcedimento.HasValue Then
                           sSQL.Append("UPDATE PRESCRICOES_PROCEDIMENTOS SET ")
                           sSQL.Append("	LIDO = @LIDO ")
                           sSQL.Append("WHERE	COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")
                           .Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
                       End If

                       ' A Nothing Lido is stored as NULL through a parameter declared as Int.
                       If obj.Lido.HasValue Then
                           .Parameters.AddWithValue("@LIDO", obj.Lido.Value)
                       Else
                           .Parameters.Add("@LIDO", SqlDbType.Int)
                           .Parameters("@LIDO").Value = DBNull.Value
                       End If
                       ' A zero row count means no row matched the key. It becomes an exception
                       ' held in oEx, a local transaction is rolled back, and Exit Try skips the
                       ' commit; the Finally still finalizes the connection before oEx is thrown
                       ' at the end.
                       If Opcoes.ExecutaNonQuery(sCmd, sSQL.ToString) = 0 Then
                           oEx = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                           If bTExterna = False Then Opcoes.RollbackTransacao(True)
                           Exit Try
                       End If
                   End With
               End Using
               If bTExterna = False Then Opcoes.CommitTransacao(True)
           Catch ex As Exception
               ' Any other failure is converted by ExceptionInSalva and rethrown at once. The
               ' Finally still runs first, so the connection is finalized before the caller sees
               ' it.
               oEx = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricaoProcedimentoColCOD_PRESCRICAO_PROCEDIMENTO")
               If bTExterna = False Then Opcoes.RollbackTransacao(True)
               Throw oEx
           Finally
               Opcoes.FinalizaConnection(True)
           End Try

           ' oEx is set here only on the zero-row path, since the Catch throws directly.
           If oEx Is Nothing = False Then Throw oEx
       End Sub

       ''' <summary>
       ''' Salva uma instância de um BOPrescricaoProcedimento no Banco de Dados
       ''' </summary>
       ''' <param name="obj">Instânica de PrescricaoProcedimento a ser salvo</param>
       ''' <param name="Opcoes">Algumas opcoes do BO</param>
       ''' <remarks>***ATENCAO*** objeto nao criado no BO</remarks>
       Public Shared Sub Salva(ByRef obj As BOPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing)
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing
           Dim bInclusao As Boolean

           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Dim bTExterna As Boolean = Opcoes.bTExterna
           Try
               Opcoes.IniciaTransacao()
               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   With sCmd
                       ' A Nothing key selects INSERT and any key value selects UPDATE. The INSERT
                       ' leaves out COD_PRESCRICAO_PROCEDIMENTO, TSTAMP and LIDO, so they are left
                       ' to the database, and the new key is read back after the insert.
                       If obj._CodPrescricaoProcedimento Is Nothing Then
                           bInclusao = True
                           sSQL.Append("INSERT INTO PRESCRICOES_PROCEDIMENTOS( ")

                           sSQL.Append("	COD_CONDUTA ")
                           sSQL.Append("	,COD_DECISAO ")
                           sSQL.Append("	,COD_EQUIPE ")
                           sSQL.Append("	,COD_PACIENTE ")
                           sSQL.Append("	,COD_PROCEDIMENTO_TIPO ")
                           sSQL.Append("	,OBSERVACOES ")
                           sSQL.Append("	,UID ")
                           sSQL.Append(") VALUES ( ")

                           sSQL.Append("	@COD_CONDUTA ")
                           sSQL.Append("	,@COD_DECISAO ")
                           sSQL.Append("	,@COD_EQUIPE ")
                           sSQL.Append("	,@COD_PACIENTE ")
                           sSQL.Append("	,@COD_PROCEDIMENTO_TIPO ")
                           sSQL.Append("	,@OBSERVACOES ")
                           sSQL.Append("	,@UID ")
                           sSQL.Append(") ")
                       Else
                           sSQL.Append("UPDATE PRESCRICOES_PROCEDIMENTOS SET ")
                           sSQL.Append("	COD_CONDUTA = @COD_CONDUTA ")
                           sSQL.Append("	,COD_DECISAO = @COD_DECISAO ")
                           sSQL.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                           sSQL.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                           sSQL.Append("	,COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")
                           sSQL.Append("	,OBSERVACOES = @OBSERVACOES ")
                           sSQL.Append("	,UID = @UID ")
                           sSQL.Append("WHERE	COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")
                           .Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
                           ' The UPDATE matches only if the stored TSTAMP, cast to INT, still
                           ' equals obj._Tstamp from the last load or save. Example: obj is loaded
                           ' with TSTAMP 1500; if another save has since changed the stored value,
                           ' the WHERE matches zero rows and Salva fails instead of overwriting.
                           sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                           .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                       End If

                       '---Campo CodConduta
                       If obj._CodConduta Is Nothing = False Then
                           ' Each nullable code is sent as its value, or as NULL through a
                           ' parameter declared as Int. Parameters bind by name, so adding them
                           ' after the SQL text is built works, and the INSERT and the UPDATE
                           ' share the same set.
                           .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
                       Else
                           .Parameters.Add("@COD_CONDUTA", SqlDbType.Int)
                           .Parameters("@COD_CONDUTA").Value = DBNull.Value
                       End If

                       '---Campo CodDecisao
                       If obj._CodDecisao Is Nothing = False Then
                           .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                       Else
                           .Parameters.Add("@COD_DECISAO", SqlDbType.Int)
                           .Parameters("@COD_DECISAO").Value = DBNull.Value
                       End If

                       '---Campo CodEquipe
                       If obj._CodEquipe Is Nothing = False Then
                           .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                       Else
                           .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                           .Parameters("@COD_EQUIPE").Value = DBNull.Value
                       End If

                       '---Campo CodPaciente
                       If obj._CodPaciente Is Nothing = False Then
                           .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                       Else
                           .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                           .Parameters("@COD_PACIENTE").Value = DBNull.Value
                       End If

                       '---Campo CodProcedimentoTipo
                       If obj._CodProcedimentoTipo Is Nothing = False Then
                           .Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)
                       Else
                           .Parameters.Add("@COD_PROCEDIMENTO_TIPO", SqlDbType.Int)
                           .Parameters("@COD_PROCEDIMENTO_TIPO").Value = DBNull.Value
                       End If

                       '---Campo Observacoes
                       If obj._Observacoes <> String.Empty Then
                           ' An empty Observacoes is stored as NULL, typed VarChar, and CarregaDR
                           ' turns NULL back into String.Empty, so an empty string survives a save
                           ' and reload. A Nothing string also compares equal to String.Empty
                           ' here.
                           .Parameters.AddWithValue("@OBSERVACOES", obj._Observacoes)
                       Else
                           .Parameters.Add("@OBSERVACOES", SqlDbType.VarChar)
                           .Parameters("@OBSERVACOES").Value = DBNull.Value
                       End If

                       '---Campo Uid
                       If obj._Uid <> String.Empty Then
                           ' Uid follows the same empty-to-NULL rule as Observacoes.
                           .Parameters.AddWithValue("@UID", obj._Uid)
                       Else
                           .Parameters.Add("@UID", SqlDbType.VarChar)
                           .Parameters("@UID").Value = DBNull.Value
                       End If
                       ' A zero row count covers two cases on update: no row with this code, or a
                       ' changed timestamp. A transaction of this method is rolled back, and Exit Try
                       ' then skips the commit and the identity read. The Finally still finalizes
                       ' the connection, and oEx is thrown after the Try.
                       If Opcoes.ExecutaNonQuery(sCmd, sSQL.ToString) = 0 Then
                           oEx = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                           If bTExterna = False Then Opcoes.RollbackTransacao(True)
                           Exit Try
                       End If
                   End With
                   If bInclusao Then
                       ' The insert's parameters are cleared and the same command reads
                       ' @@IDENTITY; that command still carries the connection and transaction
                       ' that ExecutaNonQuery ran it on. CInt converts the returned numeric to the
                       ' Integer key.
                       sCmd.Parameters.Clear()
                       sCmd.CommandText = "SELECT @@IDENTITY"
                       obj._CodPrescricaoProcedimento = CInt(sCmd.ExecuteScalar)
                   End If
                   ' The new timestamp is read back in the same transaction, so a later Salva on
                   ' this instance sends the current value.
                   sCmd.Parameters.Clear()
                   ' This runs for both insert and update, using the key just assigned or the one
                   ' obj already had.
                   sCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PRESCRICOES_PROCEDIMENTOS WHERE COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO"
                   sCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
                   obj._Tstamp = sCmd.ExecuteScalar
               End Using
               If bTExterna = False Then Opcoes.CommitTransacao(True)
           Catch ex As Exception
               oEx = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricaoProcedimentoColCOD_PRESCRICAO_PROCEDIMENTO")
               If bTExterna = False Then Opcoes.RollbackTransacao(True)
               Throw oEx
           Finally
               ' When an insert fails at any point, the key taken from @@IDENTITY is cleared
               ' again, so obj still looks new and the next Salva tries an INSERT rather than an
               ' UPDATE against a key that may not exist. This sits in the Finally, after the
               ' Catch has set oEx, so it covers thrown failures as well as the zero-row path.
               If bInclusao AndAlso oEx IsNot Nothing Then obj._CodPrescricaoProcedimento = Nothing
               Opcoes.FinalizaConnection(True)
           End Try

           ' Only the zero-row path reaches here with oEx set; other failures have already been
           ' thrown from the Catch.
           If oEx Is Nothing = False Then Throw oEx
       End Sub

       ''' <summary>
       ''' Remove uma instância de BOPrescricaoProcedimento da Base de Dados
       ''' </summary>
       ''' <param name="obj">Instância de BOPrescricaoProcedimento a ser removida</param>
       ''' <param name="Opcoes">Algumas opcoes do BO</param>
       ''' <remarks>***ATENCAO*** objeto nao criado no BO</remarks>
       Public Shared Sub Remove(ByRef obj As BOPrescricaoProcedimento, Optional Opcoes As BOOpcoes = Nothing)
           Dim sSQL As StringBuilder
           Dim oEx As ApplicationException = Nothing

           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabPrescricoesProcedimentosSingular"), eGenero.Feminino)
           Dim bTExterna As Boolean = Opcoes.bTExterna
           Try
               Opcoes.IniciaTransacao()

               'Salva Remoção
               Dim oRem As New BOPrescricaoProcedimentoRemocao()
               ' A removal record carrying the key is saved first, through the same Opcoes, before
               ' the row is deleted. If that save throws, the Catch rolls back a local transaction
               ' and the DELETE never runs.
               With oRem
                   ' obj must carry a key. Value on a Nothing nullable throws, and the Catch turns
                   ' that into the exclusion exception.
                   .CodPrescricaoProcedimento = obj._CodPrescricaoProcedimento.Value
               End With
               oRem.Salva(Opcoes)

               Using sCmd As New SqlCommand
                   sSQL = New StringBuilder
                   sSQL.Append("DELETE FROM PRESCRICOES_PROCEDIMENTOS ")
                   sSQL.Append("WHERE	COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")
                   sCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)
                   ' The affected row count is not checked, so deleting a key with no row
                   ' completes without an exception, unlike Salva and UpdateLido.
                   Opcoes.ExecutaNonQuery(sCmd, sSQL.ToString)
               End Using
               If bTExterna = False Then Opcoes.CommitTransacao(True)
           Catch ex As Exception
               ' Unlike Salva and UpdateLido, this Catch does not rethrow: the exception from
               ' ExceptionInExclusao waits in oEx until the Finally has finalized the connection.
               oEx = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
               If bTExterna = False Then Opcoes.RollbackTransacao(True)
           Finally
               Opcoes.FinalizaConnection(True)
           End Try

           If oEx Is Nothing = False Then Throw oEx
       End Sub

   End Class
