''' <summary>
''' The start-up reads the registry and PARAMETROS and gives DBControl its connections.
''' </summary>
Public Class InicioTests

    <Fact>
    Public Sub InicializaBancosLigaProducaoEDataWarehouse()
        ' Start-up reads its settings and assigns DBControl's connection properties, which the
        ' asserts below read back.
        Banco.Inicializa()
        ' The passwords are the ones BOSeguranca.Decodifica reads from the registry and from PARAMETROS.
        Assert.Equal("saph", DBControl.Password)
        Assert.Equal("saph", DBControl.PasswordDW)
        Assert.Equal("DataWarehouse", DBControl.UserDW)
        Assert.False(DBControl.UtilizarLinkServer)
        Assert.Equal("saph", DBControl.CarregaDT("SELECT VALOR_STRING FROM PARAMETROS WHERE TIPO_PARAMETRO = 1108", Nothing).Rows(0)(0))

        ' The row is written only through the data warehouse connection.
        Assert.True(DBControl.ExecuteSQL("INSERT INTO PAISES (COD_PAIS, NOME, ATIVO) VALUES (9001, 'País Inicio', 1)", eDatabases.DataWarehouse))
        Assert.Equal("País Inicio", DBControl.CarregaDT("SELECT NOME FROM PAISES WHERE COD_PAIS = 9001", 10, eDatabases.DataWarehouse).Rows(0)("NOME"))
        ' The same query without a database argument finds nothing, so the default connection is
        ' not the data warehouse.
        Assert.Equal(0, DBControl.CarregaDT("SELECT NOME FROM PAISES WHERE COD_PAIS = 9001", Nothing).Rows.Count)

        ' What is written through the transaction's connection goes with a rollback and stays with a commit.
        For Each Commit In {False, True}
            ' The command runs on the transaction's own connection and transaction, so
            ' FinalizaTransacao decides its fate.
            Dim Trans As SqlTransaction = DBControl.CriaTransacao(eDatabases.DataWarehouse)
            Using oCmd As New SqlCommand("DELETE FROM PAISES WHERE COD_PAIS = 9001", Trans.Connection, Trans)
                ' The first pass rolls back, so the row still exists for the second pass and each
                ' delete hits exactly one row.
                Assert.Equal(1, oCmd.ExecuteNonQuery())
            End Using
            DBControl.FinalizaTransacao(Trans, Commit)
            ' Rollback (Commit False) leaves 1 row, and commit leaves 0.
            Assert.Equal(If(Commit, 0, 1), DBControl.CarregaDT("SELECT NOME FROM PAISES WHERE COD_PAIS = 9001", Nothing, eDatabases.DataWarehouse).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub ConexaoRecusadaDaAMensagemDoDBControl()
        Banco.Inicializa()
        ' The CHK connection string is kept so Finally can restore it for later tests.
        Dim sConnectionString As String = DBControl.ConnectionStringCHK
        Try
            ' Port 1 on loopback with a 5-second timeout makes the connection fail quickly.
            DBControl.ConnectionStringCHK = "User Id=CHK;Data Source=127.0.0.1,1;Connect Timeout=5;"
            Dim ex = Assert.Throws(Of ApplicationException)(Function() DBControl.CarregaDT("SELECT 1", Nothing, eDatabases.CHK))
            ' DBControl wraps the SqlException in an ApplicationException carrying its localized
            ' DBControl003 message.
            Assert.Equal(ML.Valor("DBControl003"), ex.Message)
            Assert.IsType(Of SqlException)(ex.InnerException)
        Finally
            DBControl.ConnectionStringCHK = sConnectionString
        End Try
    End Sub

    <Fact>
    Public Sub TStampAlemDe32BitsViraNumero()
        ' The expected value is 2^32, just past the 32-bit range, so the result must come back as
        ' a Long.
        Assert.Equal(4294967296L, DBControl.SqlTStamp(New Byte() {0, 0, 0, 1, 0, 0, 0, 0}))
    End Sub

End Class
