' Reads and writes rows of the HOSPITAIS_PREFERENCIA table for BOHospitalPreferencia objects,
' using parameterised SQL built in StringBuilders. Queries start either from SqlSelect or from
' their own join, then call MontaFiltros to append the WHERE conditions. Results come back as one
' object, an array, a DataTable or list items, and rows are copied into objects through CarregaDR.
' Every method brackets its work between Opcoes.InicializaConnection and
' Opcoes.FinalizaConnection. Errors are caught, converted through an Opcoes.ExceptionIn* call and
' thrown again only after the connection has been finalised. Salva and Remove also open a
' transaction but commit or finalise it only when Opcoes.bTExterna was False.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia

Public Class DBHospitalPreferencia
    Friend BOHospitalPreferencia

    ''' <summary>
    ''' Loads the row whose COD_HP equals CodHospitalPreferencia into obj and returns True. If no
    ''' row matches, it returns False and leaves obj untouched.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOHospitalPreferencia, ByVal CodHospitalPreferencia As Integer, ByVal Opcoes As BOOpcoes) As Boolean
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim retValue As Boolean = False

        ' The connection is prepared before the Try, so a failure here reaches the caller
        ' unconverted and FinalizaConnection is not called.
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Try
            sb = New StringBuilder

            sb.Append(SqlSelect)

            ' SqlSelect ends with the table alias and a space, so the WHERE clause can be appended
            ' directly after it.
            sb.Append("WHERE  COD_HP = @Cod_HospitalPreferencia ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@Cod_HospitalPreferencia", CodHospitalPreferencia)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' Only the first row is read, since COD_HP identifies a single preference.
                If oDR.Read Then
                    retValue = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may still be open when the error happens, so it is closed here before the
            ' exception is converted.
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        ' This runs on both the success path and the error path, because the Catch stores the
        ' exception instead of throwing it.
        Opcoes.FinalizaConnection(False)

        ' The converted exception is thrown only now, after the connection has been finalised.
        If oException IsNot Nothing Then
            Throw oException
        End If

        Return retValue
    End Function
    ''' <summary>
    ''' Refills oList with one item per matching preference, giving each item the text "ORDEM -
    ''' hospital name" and the value COD_HP. Preferences whose COD_HP appears among the values of
    ''' oExceptionList.Items are left out. Both lists are late-bound objects and need only an Items
    ''' collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroHospitalPreferencia, ByVal oExceptionList As Object, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim hasWhere As Boolean = False

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' A MaxReg of zero or less means no TOP clause, so every matching row is returned.
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If

                ' Column 0 is COD_HP and column 1 is the display text. For example, ORDEM 3 with
                ' hospital name N gives "3 - N".
                sb.Append("P.COD_HP, CAST(P.ORDEM AS VARCHAR)  + ' - ' + H.NOME ")
                sb.Append("FROM	HOSPITAIS_PREFERENCIA AS P ")
                sb.Append("     LEFT OUTER JOIN ESPECIALIDADES AS E ON E.COD_ESPECIALIDADE = P.COD_ESPECIALIDADE ")
                ' The INNER JOIN drops any preference whose COD_HOSPITAL has no HOSPITAIS row.
                sb.Append("     INNER JOIN HOSPITAIS AS H ON H.COD_HOSPITAL = P.COD_HOSPITAL ")

                ' MontaFiltros sets hasWhere if it wrote a WHERE, so the exclusion clause below
                ' knows whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, sb, oCmd, hasWhere)

                ' A Nothing list or an empty list adds no clause, because an empty NOT IN () would
                ' not be valid SQL.
                If oExceptionList IsNot Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not hasWhere Then
                            sb.Append(" WHERE ")
                            hasWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" P.COD_HP NOT IN ( ")
                        Dim oListExcludentes = New StringBuilder
                        Dim nExcecao As Integer = 0
                        ' Each excluded value gets its own numbered parameter. For example, three
                        ' items produce "P.COD_HP NOT IN (
                        ' @CodHPExcecao0,@CodHPExcecao1,@CodHPExcecao2 )".
                        For Each item As ListItem In oExceptionList.Items
                            If oListExcludentes.Length > 0 Then
                                oListExcludentes.Append(",")
                            End If

                            oListExcludentes.Append("@CodHPExcecao" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@CodHPExcecao" & nExcecao.ToString, item.Value)
                            nExcecao += 1
                        Next
                        sb.Append(oListExcludentes.ToString)
                        sb.Append(" ) ")
                    End If
                End If

                ' ORDER BY 2 sorts on the second selected column, which is the built display text.
                sb.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' oList is cleared only after the query has run, so a failed query leaves its
                ' previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' The ListItem constructor receives the text (column 1) first and the value
                    ' (column 0) second.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub
    ''' <summary>
    ''' Returns every row that matches Filtro as a BOHospitalPreferencia, each one filled by
    ''' CarregaDR. MaxReg limits the count when it is greater than zero.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As BOHospitalPreferencia()
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim hasWhere As Boolean = False
        Dim list As New ArrayList

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Try
            Dim obj As BOHospitalPreferencia
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' The replacement runs before MontaFiltros appends anything, so it changes only
                ' the SELECT keyword at the start of SqlSelect.
                If MaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, oCmd, hasWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                Do While oDR.Read
                    obj = New BOHospitalPreferencia
                    CarregaDR(oDR, obj)
                    list.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        End If

        ' When no rows match, the result is a zero-length array, not Nothing.
        Return CType(list.ToArray(GetType(BOHospitalPreferencia)), BOHospitalPreferencia())
    End Function
    ''' <summary>
    ''' Runs the same SELECT and filters as CarregaArray, but hands the command to
    ''' Opcoes.ExecutaDataAdapter and returns the resulting DataTable with SqlSelect's column names.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dtReturn As New DataTable
        Dim hasWhere As Boolean = False

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                If MaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, oCmd, hasWhere)

                ' There is no reader to close here, so the Catch below only converts the
                ' exception.
                dtReturn = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch ex As Exception
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return dtReturn
    End Function

    ''' <summary>
    ''' Appends one condition for each filter value that is set, joining them all with AND and
    ''' adding parameters to oCmd as it goes. bWhere is passed ByRef: it tells the method whether
    ''' the caller already wrote a WHERE, and on return it tells the caller whether one exists now.
    ''' Every condition names columns through the alias P, so the FROM clause must call
    ''' HOSPITAIS_PREFERENCIA P.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroHospitalPreferencia, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        ' With no filter, nothing is appended and bWhere keeps its incoming value.
        If Filtro Is Nothing Then Exit Sub
        If Filtro.CodRegiao IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO = @CodRegiao ")
            oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
        End If
        ' The bounds are inclusive and can be combined. For example, CodRegiaoI = 3 with
        ' CodRegiaoF = 7 yields "P.COD_REGIAO >= @CodRegiaoI AND P.COD_REGIAO <= @CodRegiaoF" and
        ' keeps regions 3 to 7.
        If Filtro.CodRegiaoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO >= @CodRegiaoI ")
            oCmd.Parameters.AddWithValue("@CodRegiaoI", Filtro.CodRegiaoI.Value)
        End If
        If Filtro.CodRegiaoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO <= @CodRegiaoF ")
            oCmd.Parameters.AddWithValue("@CodRegiaoF", Filtro.CodRegiaoF.Value)
        End If
        If Filtro.CodHospitalPreferencia IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HP = @CodHospitalPreferencia ")
            oCmd.Parameters.AddWithValue("@CodHospitalPreferencia", Filtro.CodHospitalPreferencia.Value)
        End If
        If Filtro.CodHospitalPreferenciaI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HP >= @CodHospitalPreferenciaI ")
            oCmd.Parameters.AddWithValue("@CodHospitalPreferenciaI", Filtro.CodHospitalPreferenciaI.Value)
        End If
        If Filtro.CodHospitalPreferenciaF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HP <= @CodHospitalPreferenciaF ")
            oCmd.Parameters.AddWithValue("@CodHospitalPreferenciaF", Filtro.CodHospitalPreferenciaF.Value)
        End If
        If Filtro.CodEspecialidade IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_ESPECIALIDADE = @CodEspecialidade ")
            oCmd.Parameters.AddWithValue("@CodEspecialidade", Filtro.CodEspecialidade.Value)
        End If
        If Filtro.CodEspecialidadeI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_ESPECIALIDADE >= @CodEspecialidadeI ")
            oCmd.Parameters.AddWithValue("@CodEspecialidadeI", Filtro.CodEspecialidadeI.Value)
        End If
        If Filtro.CodEspecialidadeF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_ESPECIALIDADE <= @CodEspecialidadeF ")
            oCmd.Parameters.AddWithValue("@CodEspecialidadeF", Filtro.CodEspecialidadeF.Value)
        End If
        If Filtro.CodHospital IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL = @CodHospital ")
            oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
        End If
        If Filtro.CodHospitalI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")
            oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
        End If
        If Filtro.CodHospitalF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")
            oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
        End If
        ' Ordem and TipoHospital offer only an equality test, with no range pair.
        If Filtro.Ordem IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORDEM = @Ordem ")
            oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
        End If
        If Filtro.TipoHospital IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO_HOSPITAL = @TipoHospital ")
            oCmd.Parameters.AddWithValue("@TipoHospital", Filtro.TipoHospital.Value)
        End If
        If Filtro.CodCidade IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE = @CodCidade ")
            oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
        End If
        If Filtro.CodCidadeI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE >= @CodCidadeI ")
            oCmd.Parameters.AddWithValue("@CodCidadeI", Filtro.CodCidadeI.Value)
        End If
        If Filtro.CodCidadeF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CIDADE <= @CodCidadeF ")
            oCmd.Parameters.AddWithValue("@CodCidadeF", Filtro.CodCidadeF.Value)
        End If
        If Filtro.CodSingular IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SINGULAR = @CodSingular ")
            oCmd.Parameters.AddWithValue("@CodSingular", Filtro.CodSingular.Value)
        End If
        If Filtro.CodSingularI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SINGULAR >= @CodSingularI ")
            oCmd.Parameters.AddWithValue("@CodSingularI", Filtro.CodSingularI.Value)
        End If
        If Filtro.CodSingularF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SINGULAR <= @CodSingularF ")
            oCmd.Parameters.AddWithValue("@CodSingularF", Filtro.CodSingularF.Value)
        End If
        If Filtro.CodTipoSocorro IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_SOCORRO = @CodTipoSocorro ")
            oCmd.Parameters.AddWithValue("@CodTipoSocorro", Filtro.CodTipoSocorro.Value)
        End If
        If Filtro.CodTipoSocorroI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_SOCORRO >= @CodTipoSocorroI ")
            oCmd.Parameters.AddWithValue("@CodTipoSocorroI", Filtro.CodTipoSocorroI.Value)
        End If
        If Filtro.CodTipoSocorroF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TIPO_SOCORRO <= @CodTipoSocorroF ")
            oCmd.Parameters.AddWithValue("@CodTipoSocorroF", Filtro.CodTipoSocorroF.Value)
        End If
        ' In VB, Nothing compares equal to String.Empty, so both mean no filter. The value is
        ' passed to LIKE unchanged, so any wildcards must already be in it; without them, only
        ' equal text matches.
        If Filtro.EquipamentoHospital <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EQUIPAMENTO_HOSPITAL LIKE @EquipamentoHospital ")
            oCmd.Parameters.AddWithValue("@EquipamentoHospital", Filtro.EquipamentoHospital)
        End If
        ' The IsNull flags add a condition only when they are set and True. False and Nothing both
        ' add nothing, and these conditions take no parameter.
        If Filtro.RegiaoIsNull IsNot Nothing AndAlso Filtro.RegiaoIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO IS NULL ")
        End If
        If Filtro.EspecialidadeIsNull IsNot Nothing AndAlso Filtro.EspecialidadeIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_ESPECIALIDADE IS NULL ")
        End If
        If Filtro.TipoSocorroIsNull IsNot Nothing AndAlso Filtro.TipoSocorroIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_TIPO_SOCORRO IS NULL ")
        End If
        If Filtro.SingularIsNull IsNot Nothing AndAlso Filtro.SingularIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_SINGULAR IS NULL ")
        End If
        ' This counts both NULL and empty text as having no equipment. That fits Salva, which
        ' writes an empty or Nothing EquipamentoHospital as NULL.
        If Filtro.EquipamentoHospitalIsNull IsNot Nothing AndAlso Filtro.EquipamentoHospitalIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" (P.EQUIPAMENTO_HOSPITAL IS NULL OR P.EQUIPAMENTO_HOSPITAL = '') ")
        End If
        If Filtro.CidadeIsNull IsNot Nothing AndAlso Filtro.CidadeIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_CIDADE IS NULL ")
        End If
        ' HasValue does the same test as the IsNot Nothing checks used above for the other
        ' nullable filters.
        If Filtro.CodHospitalOrigem.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL_ORIGEM = @CodHospitalOrigem ")
            oCmd.Parameters.AddWithValue("@CodHospitalOrigem", Filtro.CodHospitalOrigem.Value)
        End If
        If Filtro.CodHospitalOrigemI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL_ORIGEM >= @CodHospitalOrigemI ")
            oCmd.Parameters.AddWithValue("@CodHospitalOrigemI", Filtro.CodHospitalOrigemI.Value)
        End If
        If Filtro.CodHospitalOrigemF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL_ORIGEM <= @CodHospitalOrigemF ")
            oCmd.Parameters.AddWithValue("@CodHospitalOrigemF", Filtro.CodHospitalOrigemF.Value)
        End If
        If Filtro.CodHospitalOrigemIsNull IsNot Nothing AndAlso Filtro.CodHospitalOrigemIsNull.Value Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_HOSPITAL_ORIGEM IS NULL ")
        End If
    End Sub
    ''' <summary>
    ''' Builds the base SELECT that Carrega, CarregaArray and CarregaDT all share. Its column names
    ''' are the ones CarregaDR reads by name, so the two methods must change together.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_REGIAO ")
        sb.Append("	,COD_ESPECIALIDADE ")
        sb.Append("	,COD_HP ")
        sb.Append("	,COD_HOSPITAL ")
        sb.Append("	,ORDEM ")
        sb.Append("	,COD_CIDADE")
        sb.Append("	,COD_TIPO_SOCORRO ")
        sb.Append("	,COD_SINGULAR ")
        sb.Append("	,EQUIPAMENTO_HOSPITAL ")
        sb.Append("	,TIPO_HOSPITAL ")
        sb.Append("	,COD_HOSPITAL_ORIGEM ")
        ' The stamp is read as an INT under its own name. Salva compares against the same CAST, so
        ' a loaded value can be sent back and matched.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The alias P is what the MontaFiltros conditions refer to.
        sb.Append("FROM	HOSPITAIS_PREFERENCIA P ")

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Copies the twelve columns of the current reader row into obj's fields by column name, and
    ''' turns DBNull into Nothing. The reader must come from a query with SqlSelect's column list,
    ''' or a missing name raises an error.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOHospitalPreferencia)
        ' Each column is compared with DBNull first, because DBNull cannot be assigned to the
        ' nullable fields.
        If oDR("COD_REGIAO") IsNot System.DBNull.Value Then
            obj._CodRegiao = oDR("COD_REGIAO")
        Else
            obj._CodRegiao = Nothing
        End If
        If oDR("COD_ESPECIALIDADE") IsNot System.DBNull.Value Then
            obj._CodEspecialidade = oDR("COD_ESPECIALIDADE")
        Else
            obj._CodEspecialidade = Nothing
        End If
        If oDR("COD_HP") IsNot System.DBNull.Value Then
            obj._CodHospitalPreferencia = oDR("COD_HP")
        Else
            obj._CodHospitalPreferencia = Nothing
        End If
        If oDR("COD_HOSPITAL") IsNot System.DBNull.Value Then
            obj._CodHospital = oDR("COD_HOSPITAL")
        Else
            obj._CodHospital = Nothing
        End If
        If oDR("ORDEM") IsNot System.DBNull.Value Then
            obj._Ordem = oDR("ORDEM")
        Else
            obj._Ordem = Nothing
        End If
        If oDR("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("TIPO_HOSPITAL") IsNot System.DBNull.Value Then
            obj._TipoHospital = oDR("TIPO_HOSPITAL")
        Else
            obj._TipoHospital = Nothing
        End If
        If oDR("COD_CIDADE") IsNot System.DBNull.Value Then
            obj._CodCidade = oDR("COD_CIDADE")
        Else
            obj._CodCidade = Nothing
        End If
        If oDR("COD_SINGULAR") IsNot System.DBNull.Value Then
            obj._CodSingular = oDR("COD_SINGULAR")
        Else
            obj._CodSingular = Nothing
        End If
        If oDR("COD_TIPO_SOCORRO") IsNot System.DBNull.Value Then
            obj._CodTipoSocorro = oDR("COD_TIPO_SOCORRO")
        Else
            obj._CodTipoSocorro = Nothing
        End If
        If oDR("EQUIPAMENTO_HOSPITAL") IsNot System.DBNull.Value Then
            obj._EquipamentoHospital = oDR("EQUIPAMENTO_HOSPITAL")
        Else
            obj._EquipamentoHospital = Nothing
        End If
        If oDR("COD_HOSPITAL_ORIGEM") IsNot System.DBNull.Value Then
            obj._CodHospitalOrigem = oDR("COD_HOSPITAL_ORIGEM")
        Else
            obj._CodHospitalOrigem = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when its COD_HP is Nothing and updates it otherwise. Afterwards obj holds the
    ''' stored key and the current stamp. Both statements share one parameter block, and an update
    ''' that changes no row is reported as an error.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOHospitalPreferencia, ByVal Opcoes As BOOpcoes)
        Dim bIsInsert As Boolean
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        ' bTExterna is read after InicializaConnection. When it is True, the caller owns the
        ' transaction and connection, so this method neither commits, rolls back nor finalises
        ' them.
        Dim bExterno As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                With oCmd
                    ' A Nothing key is what marks obj as new. COD_HP is not in the column list, so
                    ' the database assigns it.
                    If obj._CodHospitalPreferencia Is Nothing Then
                        bIsInsert = True
                        sb.Append("INSERT INTO HOSPITAIS_PREFERENCIA( ")
                        sb.Append("	COD_REGIAO ")
                        sb.Append("	,COD_ESPECIALIDADE ")
                        sb.Append("	,COD_HOSPITAL ")
                        sb.Append("	,ORDEM ")
                        sb.Append("	,TIPO_HOSPITAL ")
                        sb.Append("	,COD_CIDADE ")
                        sb.Append("	,COD_SINGULAR ")
                        sb.Append("	,COD_TIPO_SOCORRO ")
                        sb.Append("	,EQUIPAMENTO_HOSPITAL ")
                        sb.Append("	,COD_HOSPITAL_ORIGEM ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_REGIAO ")
                        sb.Append("	,@COD_ESPECIALIDADE ")
                        sb.Append("	,@COD_HOSPITAL ")
                        sb.Append("	,@ORDEM ")
                        sb.Append("	,@TIPO_HOSPITAL ")
                        sb.Append("	,@COD_CIDADE ")
                        sb.Append("	,@COD_SINGULAR ")
                        sb.Append("	,@COD_TIPO_SOCORRO ")
                        sb.Append("	,@EQUIPAMENTO_HOSPITAL ")
                        sb.Append("	,@COD_HOSPITAL_ORIGEM ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE HOSPITAIS_PREFERENCIA SET ")

                        sb.Append("	COD_REGIAO = @COD_REGIAO ")
                        sb.Append("	,COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
                        sb.Append("	,COD_HOSPITAL = @COD_HOSPITAL ")
                        sb.Append("	,ORDEM = @ORDEM ")
                        sb.Append("	,TIPO_HOSPITAL = @TIPO_HOSPITAL ")
                        sb.Append("	,COD_CIDADE = @COD_CIDADE ")
                        sb.Append("	,COD_SINGULAR = @COD_SINGULAR ")
                        sb.Append("	,COD_TIPO_SOCORRO = @COD_TIPO_SOCORRO ")
                        sb.Append("	,EQUIPAMENTO_HOSPITAL = @EQUIPAMENTO_HOSPITAL ")
                        sb.Append("	,COD_HOSPITAL_ORIGEM = @COD_HOSPITAL_ORIGEM ")
                        sb.Append("WHERE	COD_HP = @COD_HP ")
                        .Parameters.AddWithValue("@COD_HP", obj._CodHospitalPreferencia.Value)

                        ' The row stamp goes back as the INT that SqlSelect produced and is compared
                        ' with the row's stamp cast to INT. The update therefore only matches while
                        ' the row still carries the stamp it had when loaded. If another save
                        ' changed the row in between, or it was deleted, no row is affected and
                        ' the zero-row check below reports it.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' A missing value is sent as DBNull on a parameter with an explicit SQL type,
                    ' so the column is set to NULL. The INSERT and the UPDATE use the same
                    ' parameter names, so this block serves both.
                    If obj._CodRegiao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
                    Else
                        .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                        .Parameters("@COD_REGIAO").Value = DBNull.Value
                    End If
                    If obj._CodEspecialidade IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
                    Else
                        .Parameters.Add("@COD_ESPECIALIDADE", SqlDbType.Int)
                        .Parameters("@COD_ESPECIALIDADE").Value = DBNull.Value
                    End If
                    If obj._CodHospital IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                    End If
                    If obj._Ordem IsNot Nothing Then
                        .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
                    Else
                        .Parameters.Add("@ORDEM", SqlDbType.Int)
                        .Parameters("@ORDEM").Value = DBNull.Value
                    End If
                    If obj._TipoHospital IsNot Nothing Then
                        .Parameters.AddWithValue("@TIPO_HOSPITAL", obj._TipoHospital.Value)
                    Else
                        .Parameters.Add("@TIPO_HOSPITAL", SqlDbType.Int)
                        .Parameters("@TIPO_HOSPITAL").Value = DBNull.Value
                    End If
                    If obj._CodCidade IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
                    Else
                        .Parameters.Add("@COD_CIDADE", SqlDbType.Int)
                        .Parameters("@COD_CIDADE").Value = DBNull.Value
                    End If
                    If obj._CodSingular IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
                    Else
                        .Parameters.Add("@COD_SINGULAR", SqlDbType.Int)
                        .Parameters("@COD_SINGULAR").Value = DBNull.Value
                    End If
                    If obj._CodTipoSocorro IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TIPO_SOCORRO", obj._CodTipoSocorro.Value)
                    Else
                        .Parameters.Add("@COD_TIPO_SOCORRO", SqlDbType.Int)
                        .Parameters("@COD_TIPO_SOCORRO").Value = DBNull.Value
                    End If
                    ' Because Nothing equals String.Empty in VB, both "" and Nothing are stored as
                    ' NULL.
                    If obj._EquipamentoHospital <> String.Empty Then
                        .Parameters.AddWithValue("@EQUIPAMENTO_HOSPITAL", obj._EquipamentoHospital)
                    Else
                        .Parameters.Add("@EQUIPAMENTO_HOSPITAL", SqlDbType.VarChar)
                        .Parameters("@EQUIPAMENTO_HOSPITAL").Value = DBNull.Value
                    End If
                    If obj._CodHospitalOrigem IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL_ORIGEM", obj._CodHospitalOrigem.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL_ORIGEM", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL_ORIGEM").Value = DBNull.Value
                    End If

                    ' Zero affected rows means the UPDATE's COD_HP and TSTAMP match failed, or the
                    ' INSERT stored nothing.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                        ' The error is recorded instead of thrown. Exit Try skips the commit but
                        ' still runs Finally, and the check after the Try throws it.
                        oException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bExterno Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                ' ExecuteScalar is called directly on oCmd, which therefore relies on the
                ' connection that ExecutaNonQuery left on the command. The old parameters are
                ' cleared before the command text is reused.
                If bIsInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY gives the last identity value the session generated, here the new
                    ' COD_HP.
                    obj._CodHospitalPreferencia = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM HOSPITAIS_PREFERENCIA WHERE COD_HP = @COD_HP"
                oCmd.Parameters.AddWithValue("@COD_HP", obj._CodHospitalPreferencia.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' Only a transaction this method started itself is committed here.
            If Not bExterno Then Opcoes.CommitTransacao(True)
        Catch ex As Exception
            ' The Finally block still runs after this throw and clears the key of a failed insert.
            oException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmHospitaisPreferenciaColCOD_HP")
            Throw oException
        Finally
            ' After a failed insert, obj's key and stamp are reset to Nothing, so it is still
            ' treated as new and the next Salva inserts again.
            If bIsInsert AndAlso oException IsNot Nothing Then obj._CodHospitalPreferencia = Nothing : obj._Tstamp = Nothing
            If Not bExterno Then Opcoes.FinalizaConnection(True)
        End Try
        ' This is reached only through the zero-row path, because the Catch throws on its own.
        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row whose COD_HP equals obj's key. The stamp is not compared, and obj's fields
    ''' are left as they were.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOHospitalPreferencia, ByVal Opcoes As BOOpcoes)
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Dim bExterno As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("DELETE FROM HOSPITAIS_PREFERENCIA ")
                sb.Append("WHERE	COD_HP = @CodHospitalPreferencia ")
                ' If obj has no key, .Value throws inside the Try, and the error is converted by
                ' ExceptionInExclusao.
                oCmd.Parameters.AddWithValue("@CodHospitalPreferencia", obj._CodHospitalPreferencia.Value)

                ' The affected-row count is not checked here, unlike in Salva. Deleting a COD_HP
                ' that no longer exists completes without an error.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using
            ' As in Salva, the commit and the finalisation below happen only when the transaction
            ' did not come from outside.
            If Not bExterno Then Opcoes.CommitTransacao(True)
        Catch ex As Exception
            oException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
        End Try
        If Not bExterno Then Opcoes.FinalizaConnection(True)
        If oException IsNot Nothing Then Throw oException
    End Sub
    ''' <summary>
    ''' Returns a DataTable of preferred hospitals with COD_HOSPITAL, Ordem, NOME and one phone
    ''' number each, filtered by MontaFiltros and sorted by Ordem.
    ''' </summary>
    Public Shared Function CarregaHospitaisPorPreferencia(ByVal Filtro As FiltroHospitalPreferencia, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim sb As StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dtReturn As New DataTable
        Dim hasWhere As Boolean = False

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabHospitaisPreferenciaSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT ")
                If MaxReg > 0 Then
                    ' The TOP is inserted while the builder holds only "SELECT ", so the
                    ' subquery's own SELECT, appended later, is left untouched.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                ' The TELEFONE subquery takes the hospital's phone with the lowest NUMERO and
                ' joins DDD to NUMERO. A hospital with no phone gets NULL.
                sb.Append("P.COD_HOSPITAL, P.ORDEM AS 'Ordem', H.NOME, (SELECT TOP 1 T.DDD+T.NUMERO FROM TELEFONES T WHERE T.COD_HOSPITAL = P.COD_HOSPITAL ORDER BY T.NUMERO ASC) AS TELEFONE ")
                sb.Append("FROM	HOSPITAIS_PREFERENCIA P ")

                ' The INNER JOIN leaves out preferences whose hospital has no HOSPITAIS row.
                sb.Append("     INNER JOIN HOSPITAIS H ON H.COD_HOSPITAL = P.COD_HOSPITAL ")


                MontaFiltros(Filtro, sb, oCmd, hasWhere)
                ' Column 2 is P.ORDEM, so rows come back in preference order.
                sb.Append("ORDER BY 2 ")
                dtReturn = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch ex As Exception
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return dtReturn
    End Function

End Class
