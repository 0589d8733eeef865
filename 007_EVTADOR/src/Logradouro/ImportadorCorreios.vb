' Copies address data from an Access database, read through ODBC, into two SQL Server tables with
' SqlBulkCopy. PreparaImportacao empties both destination tables. After that, ImportarCidade is
' called once per city. Each ImportarCidade builds one filter and passes it first to the locality
' import as a WHERE clause, then to the street import prefixed with AND, because there it follows
' the existing join conditions. Both import methods open their own ODBC connection from CSAccess,
' load the whole result into a DataTable, bulk-copy it with same-name column mappings and return
' the row count.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports EVTADOR.Conexao
Imports EVTADOR.Conexao.eDatabases

Namespace Logradouro
Public Class ImportadorCorreios
  Private _ArquivoAccess As String
  Public Property ArquivoAccess() As String
    Get
      Return _ArquivoAccess
    End Get
    Set(ByVal value As String)
      _ArquivoAccess = value
    End Set
  End Property

  Public ReadOnly Property CSAccess() As String
    Get
      ' The Access file path is inserted as Dbq. The doubled braces are String.Format escapes that
      ' produce the literal braces around the driver name.
      Return String.Format("Driver={{Microsoft Access Driver (*.mdb)}};Dbq={0};Uid=Admin;Pwd=;", ArquivoAccess)
    End Get
  End Property

  ''' <summary>
  ''' Default indexer. filtro is placed before GROUP BY, so it must start with AND or be empty. M is
  ''' the locality table joined to itself: a locality with null LOC_NU_SUB is its own municipality
  ''' row, otherwise the row named by LOC_NU_SUB supplies MUN_NU. Grouping on every other column
  ''' with MIN(LOG_NU) yields one row per distinct street/neighbourhood/type. For example, street
  ''' codes 10 and 14 with identical names give one row with LOG_NU 10.
  ''' </summary>
  Default Public ReadOnly Property SqlAccessLogradouros(ByVal filtro) As String
    Get
      Return String.Format("SELECT MIN(LO.LOG_NU) AS LOG_NU, 
                  L.UFE_SG,
                  L.LOC_NU,
                  M.MUN_NU,
                  B.BAI_NU,
                  B.BAI_NO,
                  LO.LOG_NO,
                  LO.TLO_TX
                FROM  LOG_LOGRADOURO LO, LOG_BAIRRO B, LOG_LOCALIDADE L, LOG_LOCALIDADE M
                WHERE LO.BAI_NU_INI = B.BAI_NU
                AND B.LOC_NU = L.LOC_NU
                AND M.LOC_NU = IIF(ISNULL(L.LOC_NU_SUB), L.LOC_NU, L.LOC_NU_SUB)
                {0}
                GROUP BY 
                  L.UFE_SG,
                  L.LOC_NU,
                  M.MUN_NU,
                  B.BAI_NU,
                  B.BAI_NO,
                  LO.LOG_NO,
                  LO.TLO_TX
                ", filtro)
    End Get
  End Property

  ''' <summary>
  ''' Uses the same municipality self-join as an INNER JOIN. filtro follows FROM, so it must begin
  ''' with WHERE, and it may reference L or M.
  ''' </summary>
  Public ReadOnly Property SqlAccessLocalidades(ByVal filtro) As String
    Get
      Return String.Format("SELECT L.LOC_NU, 
                L.UFE_SG,
                M.MUN_NU,
                L.LOC_NO,
                L.LOC_NU_SUB,
                L.LOC_IN_TIPO_LOC
                FROM  (LOG_LOCALIDADE M 
                INNER JOIN LOG_LOCALIDADE L ON M.LOC_NU = IIF(ISNULL(L.LOC_NU_SUB), L.LOC_NU, L.LOC_NU_SUB))
                {0}", filtro)
    End Get
  End Property

  Public Sub New(ByVal arquivoAccess As String)
    Me.ArquivoAccess = arquivoAccess
  End Sub

  ''' <summary>
  ''' Both truncates run against the production database. SqlBulkCopy only inserts, so without this
  ''' step repeated runs would accumulate rows.
  ''' </summary>
  Public Sub PreparaImportacao()
    DBControl.ExecuteNonQuery("TRUNCATE TABLE CORREIOS_LOGRADOUROS", , eDatabases.Producao)
    DBControl.ExecuteNonQuery("TRUNCATE TABLE CORREIOS_LOCALIDADES", , eDatabases.Producao)
  End Sub

  ''' <summary>
  ''' Localities are loaded before streets. Only the street count is returned; the locality count is
  ''' discarded.
  ''' </summary>
  Public Function ImportarCidade(Municipio As Integer) As Integer
    Dim FiltroMunicipio As String = MontaFiltroMunicipio(Municipio)
    ImportarLocalidades(String.Format("WHERE {0} ", FiltroMunicipio))
    Return ImportarLogradouros(String.Format("AND {0} ", FiltroMunicipio))
  End Function

  Public Function ImportarCidade(UF As String, Nome As String) As Integer
    Dim FiltroCidade As String = MontaFiltroCidade(UF, Nome)
    ImportarLocalidades(String.Format("WHERE {0} ", FiltroCidade))
    Return ImportarLogradouros(String.Format("AND {0} ", FiltroCidade))
  End Function

  Private Function MontaFiltroCidade(UF As String, nome As String) As String
    ' Single quotes are doubled so they stay inside the Access string literal. Nothing becomes an
    ' empty string.
    Return String.Format("L.UFE_SG = '{0}' AND L.LOC_NO = '{1}'", If(UF, String.Empty).Replace("'", "''"), If(nome, String.Empty).Replace("'", "''"))
  End Function

  Private Function MontaFiltroMunicipio(municipio As Integer) As String
    ' The code is an Integer, so it goes in unquoted.
    Return String.Format("M.MUN_NU = {0}", municipio)
  End Function

  Private Function ImportarLogradouros(filtro As String) As Integer
    Using AccessConnection As New OdbcConnection(CSAccess)
    AccessConnection.Open()
    Dim AccessCommand As New OdbcCommand(SqlAccessLogradouros(filtro), AccessConnection)
    Dim AccessDT As New DataTable

    Dim AccessAdapter As New OdbcDataAdapter(AccessCommand)
    AccessAdapter.Fill(AccessDT)
    AccessAdapter.Dispose()

    ' SqlBulkCopy opens its own connection from DBControl.ConnectionString, separate from the ODBC
    ' one.
    Using importer As New SqlBulkCopy(DBControl.ConnectionString)
    importer.DestinationTableName = "CORREIOS_LOGRADOUROS"
    ' Mapping by name makes column order irrelevant, but every listed name must exist in both the
    ' query result and the table.
    For Each coluna As String In {"LOG_NU", "UFE_SG", "LOC_NU", "MUN_NU", "BAI_NU", "BAI_NO", "LOG_NO", "TLO_TX"}
      importer.ColumnMappings.Add(coluna, coluna)
    Next
    importer.WriteToServer(AccessDT)
    End Using

    Return AccessDT.Rows.Count
    End Using
  End Function

  Private Function ImportarLocalidades(filtro As String) As Integer
    Using AccessConnection As New OdbcConnection(CSAccess)
    AccessConnection.Open()
    Dim AccessCommand As New OdbcCommand(SqlAccessLocalidades(filtro), AccessConnection)
    Dim AccessDT As New DataTable

    Dim AccessAdapter As New OdbcDataAdapter(AccessCommand)
    AccessAdapter.Fill(AccessDT)
    AccessAdapter.Dispose()

    Using importer As New SqlBulkCopy(DBControl.ConnectionString)
    importer.DestinationTableName = "CORREIOS_LOCALIDADES"
    ' LOC_NU_SUB is listed in a different position than in the SELECT; the name mapping absorbs
    ' that.
    For Each coluna As String In {"LOC_NU", "UFE_SG", "LOC_NU_SUB", "MUN_NU", "LOC_NO", "LOC_IN_TIPO_LOC"}
      importer.ColumnMappings.Add(coluna, coluna)
    Next
    importer.WriteToServer(AccessDT)
    End Using

    Return AccessDT.Rows.Count
    End Using
  End Function
End Class
End Namespace
