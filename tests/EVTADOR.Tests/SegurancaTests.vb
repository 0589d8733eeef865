Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Encryption, password hashing, the server list file and the connection-string builder.
''' </summary>
Public Class SegurancaTests

    <Fact>
    Public Sub CriptografiaDecriptaOQueEncriptou()
        ' A second instance given only the same password decrypts the text, so everything else
        ' decryption needs travels inside the cipher text.
        Dim oCripto As New Cryptography With {.SetPassword = "chave seguranca"}
        Dim sCifrado As String = oCripto.EncryptString("Senha Seguranca ção")
        ' A new random salt each time: the same text gives another cipher text.
        Assert.NotEqual(sCifrado, oCripto.EncryptString("Senha Seguranca ção"))
        Assert.Equal("Senha Seguranca ção", New Cryptography With {.SetPassword = "chave seguranca"}.DecryptString(sCifrado))

        ' Arbitrary bytes, not only text, round-trip through EncryptStream and DecryptStream.
        Dim oEntrada As New MemoryStream(New Byte() {1, 2, 3, 250, 0, 7, 8, 9, 10})
        Dim oCifrada As MemoryStream = oCripto.EncryptStream(oEntrada)
        Assert.Equal(New Byte() {1, 2, 3, 250, 0, 7, 8, 9, 10}, oCripto.DecryptStream(oCifrada).ToArray())

        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "seguranca-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sPasta)
        Try
            Dim sOrigem As String = Path.Combine(sPasta, "a.txt"), sCifrada As String = Path.Combine(sPasta, "a.txt.TRUEAudio"), sVolta As String = Path.Combine(sPasta, "b.txt")
            File.WriteAllText(sOrigem, "gravacao Seguranca")
            ' With True as the last argument, the source is deleted once encrypted. The encrypted
            ' file can be read back with DecryptFileToString under the same password.
            BOSeguranca.EncriptaDecriptaArquivo(sOrigem, sCifrada, "chave seguranca", BOSeguranca.AcaoCriptografia.Encripta, True)
            Assert.False(File.Exists(sOrigem))
            Assert.Equal("gravacao Seguranca", oCripto.DecryptFileToString(sCifrada))
            BOSeguranca.EncriptaDecriptaArquivo(sCifrada, sVolta, "chave seguranca", BOSeguranca.AcaoCriptografia.Decripta, False)
            Assert.Equal("gravacao Seguranca", File.ReadAllText(sVolta))
        Finally
            ' The temporary folder is removed even when an assertion fails.
            Directory.Delete(sPasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub ArquivoCifradoPorCimaDeUmMaiorVoltaIgual()
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "seguranca-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sPasta)
        Try
            Dim sOrigem As String = Path.Combine(sPasta, "a.txt"), sCifrada As String = Path.Combine(sPasta, "a.txt.TRUEAudio"), sVolta As String = Path.Combine(sPasta, "b.txt")
            ' An earlier, longer run left both outputs behind.
            File.WriteAllText(sCifrada, New String("x"c, 5000))
            File.WriteAllText(sVolta, New String("y"c, 5000))
            File.WriteAllText(sOrigem, "gravacao curta Seguranca")
            ' Writing over the longer leftovers must truncate them. Any tail of x or y characters
            ' left behind would spoil the decryption or the final comparison.
            BOSeguranca.EncriptaDecriptaArquivo(sOrigem, sCifrada, "chave seguranca", BOSeguranca.AcaoCriptografia.Encripta, False)
            BOSeguranca.EncriptaDecriptaArquivo(sCifrada, sVolta, "chave seguranca", BOSeguranca.AcaoCriptografia.Decripta, False)
            Assert.Equal("gravacao curta Seguranca", File.ReadAllText(sVolta))
        Finally
            Directory.Delete(sPasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub HasherValidaSoASenhaDoHash()
        ' The hash array is 48 bytes, the two sizes of 24 together, and ValidatePassword needs
        ' only the array because the salt is found inside it. The comparison is case-sensitive.
        Dim oHasher As New Hasher(24, 24, 1155)
        Dim aHash As Byte() = oHasher.ComputeHash("senha Seguranca", oHasher.GenerateSalt())
        Assert.Equal(48, aHash.Length)
        Assert.True(oHasher.ValidatePassword("senha Seguranca", aHash))
        Assert.False(oHasher.ValidatePassword("senha seguranca", aHash))
        ' Other sizes than the ones the hash was made with don't find its salt.
        Assert.False(New Hasher(16, 24, 1155).ValidatePassword("senha Seguranca", aHash))
    End Sub

    <Fact>
    Public Sub ListaDeServidoresGuardaSenhasCifradasPeloUsuario()
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "seguranca-" & Guid.NewGuid().ToString("N"))
        ' The folder isn't created here. Loading from a missing file gives an empty list, and
        ' saving creates the file.
        Dim oAdaptador As New ServidorListAdapter(Path.Combine(sPasta, "servidores.xml"))
        Try
            Assert.Empty(oAdaptador.CarregaListaServidores())
            Dim oServidor As New Servidor With {.Nome = "Central Seguranca", .Endereco = "http://127.0.0.1/ws", .Ativo = True, .UsuarioWS = "Operador", .UsuarioDB = "saph"}
            oServidor.SenhaWS = "ws Seguranca"
            oServidor.SenhaDB = "db Seguranca"
            oAdaptador.SalvaListaServidores(New BindingList(Of Servidor) From {oServidor})
            Dim sArquivo As String = File.ReadAllText(Path.Combine(sPasta, "servidores.xml"))
            ' The database password does not appear in plain text in the file, yet reading the
            ' list back restores both passwords.
            Assert.DoesNotContain("db Seguranca", sArquivo)

            Dim oLista As List(Of Servidor) = oAdaptador.CarregaListaServidoresAsList()
            Assert.Equal("db Seguranca", oLista(0).SenhaDB)
            Assert.Equal("ws Seguranca", oLista(0).SenhaWS)
            Assert.True(oLista(0).Ativo)
            ' EncontraServidor matches address and user without regard to case, but compares the
            ' password against the ciphered SenhaWSCrypt. The plain password finds nothing.
            Assert.Same(oLista(0), Servidor.EncontraServidor(oLista, "HTTP://127.0.0.1/WS", "operador", oServidor.SenhaWSCrypt))
            Assert.Null(Servidor.EncontraServidor(oLista, "http://127.0.0.1/ws", "Operador", "ws Seguranca"))
            ' A new user clears the password that was ciphered with the old one.
            oLista(0).UsuarioDB = "outro"
            Assert.Equal("", oLista(0).SenhaDB)
        Finally
            ' The folder exists only if saving got that far, hence the check.
            If Directory.Exists(sPasta) Then Directory.Delete(sPasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub StringDeConexaoLidaEEscrita()
        Dim oCS As New SQLConnectionString With {.DataSource = "db1", .UserName = "u", .Password = "p"}
        ' ToString writes user id, password and data source first, then any catalog or failover
        ' settings. It ends with Connect Timeout, 30 unless loaded otherwise, and Pooling=True.
        Assert.Equal("user id=u;password=p;data source=db1;Connect Timeout=30;Pooling=True", oCS.ToString())
        oCS.LoadConnectionString("User Id=DataWarehouse;Password=saph;Data Source=127.0.0.1,1433;Initial Catalog=DW;Connect Timeout=15;")
        ' Loading a string replaces the earlier values. The port in the data source, Initial
        ' Catalog and the timeout read are all written back.
        Assert.Equal("user id=DataWarehouse;password=saph;data source=127.0.0.1,1433;Initial Catalog=DW;Connect Timeout=15;Pooling=True", oCS.ToString())
        oCS.LoadConnectionString("User Id=u;Data Source=a;Failover Partner=b;Initial Catalog=SAPH;Connect Timeout=30;")
        ' A string without a password yields an empty password entry, and Failover Partner is
        ' kept.
        Assert.Equal("user id=u;password=;data source=a;Failover Partner=b;Initial Catalog=SAPH;Connect Timeout=30;Pooling=True", oCS.ToString())
    End Sub

    <Fact>
    Public Sub StringDeConexaoSemTimeoutFicaCom30()
        Dim oCS As New SQLConnectionString
        oCS.LoadConnectionString("User Id=u;Password=p;Data Source=db1;")
        ' A loaded string without Connect Timeout leaves the timeout at 30.
        Assert.Equal(30, oCS.ConnectionTimeOut)
    End Sub

End Class
