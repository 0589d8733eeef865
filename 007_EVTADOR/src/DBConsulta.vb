''' <summary>
''' Two data-access classes map the custom-query tables onto DB_Generico. The first covers the query
''' parameters table and the second covers the queries table. Each constructor fills Campos with
''' Campo entries, each pairing a property name with its column, SQL type, allowed filter operators
''' and label. It then assigns the primary-key, alternate-key and timestamp roles to entries of that
''' array by index. Each CarregaAK1 passes its key values to the inherited CarregaAK1_ for its own
''' BO type, and parameter rows refer to queries through CodConsulta.
''' </summary>
Public Class DBParametro_ConsultaCustomizada
    Inherits DB_Generico

    Public Sub New()
        Campos = { _
              New Campo("CodConsultaParametro", "COD_CONSULTA_PARAMETRO", SqlDbType.Int, False, {"igual"}, "Código do Parâmetro de Consulta") _
            , New Campo("CodConsulta", "COD_CONSULTA", SqlDbType.Int, True, {"igual"}, "Código da Consulta") _
            , New Campo("NomeParametro", "NOME_PARAMETRO", SqlDbType.VarChar, True, {"like"}, "Nome do Parâmetro") _
            , New Campo("RotuloParametro", "ROTULO_PARAMETRO", SqlDbType.VarChar, True, {"like"}, "Rótulo do Parâmetro") _
            , New Campo("CodTipoParametro", "COD_TIPO_PARAMETRO", SqlDbType.Int, True, {"igual"}, "Código do Tipo de Parâmetro") _
            , New Campo("CodFormaParametro", "COD_FORMA_PARAMETRO", SqlDbType.Int, True, {"igual"}, "Código do Tipo de Parâmetro") _
            , New Campo("Obrigatorio", "OBRIGATORIO", SqlDbType.Bit, False, {"igual"}, "Obrigatório") _
            , New Campo("MenorData", "MENOR_DATA", SqlDbType.DateTime, False, {"igual", "inicial", "final"}, "Menor Data") _
            , New Campo("MaiorData", "MAIOR_DATA", SqlDbType.DateTime, False, {"igual", "inicial", "final"}, "Maior Data") _
            , New Campo("MenorDecimal", "MENOR_DECIMAL", SqlDbType.Decimal, False, {"igual", "inicial", "final"}, "Menor Decimal") _
            , New Campo("MaiorDecimal", "MAIOR_DECIMAL", SqlDbType.Decimal, False, {"igual", "inicial", "final"}, "Maior Decimal") _
            , New Campo("ConsultaOrigemCombo", "CONSULTA_ORIGEM_COMBO", SqlDbType.Text, False, {"like"}, "Consulta Origem Combo") _
            , New Campo("TStamp", "TSTAMP", SqlDbType.Timestamp, False, arrFiltroVazio, "")
        }
        ' Roles are taken by position, so inserting or reordering a Campo shifts them; the
        ' parameter code sits at index 0.
        CampoChavePrimaria = Campos(0)
        ' The pair of query code and parameter name forms the alternate key.
        CamposAK = {Campos(1), Campos(2)}
        CampoUltimaAlteracao = Nothing
        ' Index 12 is TStamp, the last of the thirteen entries, and must be updated if columns are
        ' added before it.
        CampoTimeStamp = Campos(12)
        NomeDoBO = "Parâmetros de Consulta Customizada"
        NomeDaTabela = "CONSULTAS_PARAMETROS"
    End Sub

    ''' <summary>
    ''' The value array must follow CamposAK order, with the query code first and the parameter name
    ''' second; the Boolean result comes straight from CarregaAK1_.
    ''' </summary>
    Public Function CarregaAK1(ByRef obj As BOParametro_ConsultaCustomizada, ByVal prmCodConsulta As Integer, ByVal prmNomeParametro As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return Me.CarregaAK1_(Of BOParametro_ConsultaCustomizada)(obj, New Object() {prmCodConsulta, prmNomeParametro}, Trans)
    End Function

End Class

Public Class DBConsulta
    Inherits DB_Generico

    Public Sub New()
        Campos = { _
              New Campo("CodConsulta", "COD_CONSULTA", SqlDbType.Int, False, {"igual"}, "Código da Consulta") _
            , New Campo("Nome", "NOME", SqlDbType.VarChar, True, {"like"}, "Nome") _
            , New Campo("Banco", "BANCO", SqlDbType.Int, True, {"igual"}, "Banco") _
            , New Campo("CodDireito", "COD_DIREITO", SqlDbType.Int, False, {"igual"}, "Código do Direito") _
            , New Campo("Descricao", "DESCRICAO", SqlDbType.VarChar, False, {"like"}, "Descrição") _
            , New Campo("SQLBase", "SQL_BASE", SqlDbType.Text, True, {"igual"}, "SQL Base") _
            , New Campo("Ativo", "ATIVO", SqlDbType.Bit, True, {"igual"}, "Ativo") _
            , New Campo("TStamp", "TSTAMP", SqlDbType.Timestamp, False, arrFiltroVazio, "")
        }
        CampoChavePrimaria = Campos(0)
        ' Only the query name forms the alternate key, so CarregaAK1 looks a query up by name
        ' alone.
        CamposAK = {Campos(1)}
        CampoUltimaAlteracao = Nothing
        ' Index 7 is TStamp, the last of eight entries; adding columns before it requires changing
        ' this index.
        CampoTimeStamp = Campos(7)
        NomeDoBO = "Consulta Customizada"
        NomeDaTabela = "CONSULTAS"
    End Sub

    Public Function CarregaAK1(ByRef obj As BOConsulta, ByVal prmNomeConsulta As String, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The single-element array matches the one-field CamposAK set in the constructor.
        Return Me.CarregaAK1_(Of BOConsulta)(obj, New Object() {prmNomeConsulta}, Trans)
    End Function

End Class
