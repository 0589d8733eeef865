' Loads each active checklist type that a user may answer for a team and vehicle. Each type is
' paired with the smallest number of evaluations recorded for any of its groups after a cutoff
' date. The one shared method either opens its own connection or borrows the connection of a
' supplied transaction, then runs a single aggregated query. Any failure is wrapped in an
' ApplicationException, which is thrown only after an owned connection has been released.
Imports System.Text
Imports SAPHPBO
Imports System.Data.SqlClient
Imports TeldeRex

Namespace Checklist
    Public Class DBChecklistTipoComIndicacao
        ''' <summary>
        ''' Trans is used late-bound: its Connection is read and it is assigned to Comm.Transaction.
        ''' Passing CodChecklkistTipo narrows the result to at most that one type.
        ''' </summary>
        Public Shared Function CarregaList(ByVal CodUsuario As Integer, ByVal CodTipoEquipe As Integer, ByVal CodEquipe As Integer, ByVal CodVeiculo As Integer, ByVal DataEquipe As DateTime, ByVal DataVeiculo As DateTime, Optional ByVal CodChecklkistTipo As Integer? = Nothing, Optional ByVal Trans As Object = Nothing) As List(Of Tuple(Of Integer, Integer))
            Dim Conn As SqlConnection = Nothing
            Dim Comm As SqlCommand
            Dim SQL As StringBuilder
            Dim MyEx As ApplicationException = Nothing
            Dim R As SqlDataReader = Nothing
            Dim List As New List(Of Tuple(Of Integer, Integer))
            If Trans Is Nothing Then
                Try
                    Conn = DBControl.GetDBConnection(eDatabases.CHK)
                Catch ex As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
                End Try
            Else
                ' A borrowed connection belongs to the caller, so the release step below skips it.
                Conn = Trans.Connection
            End If
            Try
                Comm = New SqlCommand
                Try
                    SQL = New StringBuilder
                    SQL.Append("SELECT COD_CHECKLIST_TIPO, MIN(AVALIACOES) ")
                    SQL.Append("FROM ( ")
                    SQL.Append("SELECT	P.COD_CHECKLIST_TIPO AS COD_CHECKLIST_TIPO, ( ")
                    SQL.Append("	SELECT COUNT(*) FROM CHECKLIST_AVALIACOES A ")
                    SQL.Append("		INNER JOIN CHECKLIST_AVALIACOES_GRUPOS AG	ON A.COD_CHECKLIST_AVALIACAO = AG.COD_CHECKLIST_AVALIACAO ")
                    ' The cutoff depends on the type's object kind. Team types compare against
                    ' DataEquipe and all other kinds against DataVeiculo. The enum value is
                    ' inlined as literal text.
                    SQL.AppendFormat("	WHERE	A.DATAHORA > CASE P.TIPO_OBJETO WHEN {0} THEN @DataEquipe ELSE @DataVeiculo END ", CStr(eChecklistTipoObjeto.Equipe))
                    SQL.Append("	AND		A.COD_EQUIPE = @CodEquipe ")
                    SQL.Append("	AND		A.COD_VEICULO = @CodVeiculo ")
                    ' This correlated subquery counts the evaluations of the current group for
                    ' this exact team and vehicle pair. A group with none yields 0, which makes
                    ' that type's MIN 0.
                    SQL.Append("	AND		AG.COD_CHECKLIST_GRUPO = G.COD_CHECKLIST_GRUPO) AS AVALIACOES ")
                    SQL.Append("FROM	CHECKLIST_TIPOS P ")
                    SQL.Append("	INNER JOIN	CHECKLIST_GRUPOS_TIPOS TG	ON P.COD_CHECKLIST_TIPO = TG.COD_CHECKLIST_TIPO ")
                    SQL.Append("	INNER JOIN	CHECKLIST_GRUPOS G	ON TG.COD_CHECKLIST_GRUPO = G.COD_CHECKLIST_GRUPO ")
                    SQL.Append("	INNER JOIN	CHECKLIST_PERMISSOES_EQUIPES PE		ON G.COD_CHECKLIST_GRUPO = PE.COD_CHECKLIST_GRUPO ")
                    SQL.Append("	INNER JOIN	CHECKLIST_PERMISSOES_USUARIOS PU	ON PE.COD_CHECKLIST_PERMISSAO = PU.COD_CHECKLIST_PERMISSAO ")
                    SQL.Append("	INNER JOIN	CHECKLIST_PERMISSOES CP	ON PU.COD_CHECKLIST_PERMISSAO = CP.COD_CHECKLIST_PERMISSAO ")
                    ' Only Responder permissions held by the given user qualify. A permission
                    ' whose team type is NULL matches every team type.
                    SQL.AppendFormat("WHERE	CP.TIPO_PERMISSAO = {0} ", CStr(eChecklistTipoPermissao.Responder))
                    SQL.Append("AND		PU.COD_USUARIO = @CodUsuario ")
                    SQL.Append("AND		(PE.COD_TIPO_EQUIPE IS NULL OR PE.COD_TIPO_EQUIPE = @CodTipoEquipe ) ")
                    SQL.Append("AND		CP.ATIVO = 1")
                    SQL.Append("AND		G.ATIVO = 1")
                    SQL.Append("AND		P.ATIVO = 1")
                    ' A group is taken only when it targets the same object kind as the type.
                    SQL.Append("AND		P.TIPO_OBJETO = G.TIPO_OBJETO ")
                    ' The parameter is added only together with its filter text, so the SQL and
                    ' the parameter list stay consistent.
                    If CodChecklkistTipo.HasValue Then
                        SQL.Append("AND		P.COD_CHECKLIST_TIPO = @CodChecklkistTipo ")
                        Comm.Parameters.AddWithValue("@CodChecklkistTipo", CodChecklkistTipo)
                    End If
                    SQL.Append(") X ")
                    ' Permission joins can repeat a group row. Duplicates do not change the
                    ' minimum taken per type.
                    SQL.Append("GROUP BY COD_CHECKLIST_TIPO")
                    Comm.Parameters.AddWithValue("@DataEquipe", DataEquipe)
                    Comm.Parameters.AddWithValue("@DataVeiculo", DataVeiculo)
                    Comm.Parameters.AddWithValue("@CodEquipe", CodEquipe)
                    Comm.Parameters.AddWithValue("@CodVeiculo", CodVeiculo)
                    Comm.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                    Comm.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
                    Comm.CommandText = SQL.ToString
                    Comm.Connection = Conn
                    If Not Trans Is Nothing Then
                        Comm.Transaction = Trans
                    End If
                    R = Comm.ExecuteReader
                    While R.Read
                        ' Column 0 is the type code and column 1 the minimum count, both converted
                        ' to Integer.
                        List.Add(New Tuple(Of Integer, Integer)(R(0), R(1)))
                    End While
                    R.Close()
                    R = Nothing
                Finally
                    If Not Comm Is Nothing Then Comm.Dispose()
                End Try
            Catch ex As Exception
                ' The reader is closed here because the exception skipped the normal close. The
                ' error is stored rather than thrown so that the release step still runs.
                DBControl.FechaDataReader(R)
                MyEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(Conn)
            End If
            ' The stored exception carries the original error as its inner exception.
            If MyEx IsNot Nothing Then
                Throw MyEx
            End If

            ' If the user has no matching permission, the list is empty rather than Nothing.
            Return List
        End Function
    End Class
End Namespace
