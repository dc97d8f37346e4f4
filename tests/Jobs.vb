Imports Encryption

'Um teste por job de JOBS.md, e os passos de versão que dependem de Criptografia e fnIni
Public Class Jobs

	''' <summary>
	''' Current schema version of the test database, read as the smallest vs in table banco.
	''' </summary>
	Private Shared Function Vs(ByVal banco As String) As Integer
		Return Comando(banco, "SELECT MIN(vs) FROM banco")
	End Function

	<Fact>
	Public Sub Job1_ConfigIniMySqlAtualizaDaVersao0Ate78EFechaComClose()
		' No banco table, which the test expects to be updated from version 0.
		Dim banco As String = NovoBanco(-1)
		Dim pasta As String = NovaPasta(banco)

		Assert.True(Executa(pasta, "close"))

		Assert.Equal(78, Vs(banco))
		Assert.Equal("varchar(150) DEFAULT NULL", Coluna(banco, "equipamento", "footer"))
		Assert.Equal("int(11) NOT NULL auto_increment", Coluna(banco, "logmarc", "id"))
		Assert.Equal("varchar(15) DEFAULT NULL", Coluna(banco, "logmarc", "hora"))
		Assert.Equal("varchar(50) NOT NULL", Coluna(banco, "marcacao", "chaveUniqueMarc"))
		' After the update marcacao has no id column; Coluna returns Nothing for a missing column.
		Assert.Null(Coluna(banco, "marcacao", "id"))
		Assert.Equal("longtext DEFAULT NULL", Coluna(banco, "spmbFotosColaboradores", "foto"))
		Assert.Equal("varchar(1) DEFAULT NULL", Coluna(banco, "colaborador", "DigitoPisLivre"))
	End Sub

	<Fact>
	Public Sub Job2_SemConfigIniUsaODparepMdbAoLadoSemPerguntar()
		Dim pasta As String = NovaPasta()
		' An empty dparep.mdb next to the program and no config.ini: the program must close
		' without the welcome screen and without creating config.ini.
		File.WriteAllBytes(Path.Combine(pasta, "dparep.mdb"), {})

		Assert.True(Executa(pasta, "close"))
		Assert.False(File.Exists(Path.Combine(pasta, "config.ini")))
	End Sub

	<Fact>
	Public Sub Job3_TelaDeBoasVindasGravaConfigIniEAtualiza()
		Dim banco As String = NovoBanco(77)
		Dim pasta As String = NovaPasta()

		Using programa As Process = Inicia(pasta, "close")
			TelaDeBoasVindas()
			' Fields are typed in form order with Tab between them; typing the default user and
			' password means CreateDbByIni writes only the three lines checked below.
			For Each campo As String In {"mysql", Servidor, banco, "dorsanex", "SENHA_PADRAO"}
				Xdotool("type --delay 20 """ & campo & """")
				Xdotool("key Tab")
			Next
			' Return presses the AcceptButton, so the dialog closes with OK.
			Xdotool("key Return")
			Assert.True(programa.WaitForExit(90000))
		End Using

		Assert.Equal({"mysql", Servidor, banco}, File.ReadAllLines(Path.Combine(pasta, "config.ini")))
		Assert.Equal(78, Vs(banco))
	End Sub

	<Fact>
	Public Sub Job3_CancelarNaTelaNaoGravaConfigIniEEncerra()
		Dim pasta As String = NovaPasta()

		Using programa As Process = Inicia(pasta, "close")
			TelaDeBoasVindas()
			' Escape is the CancelButton, so CreateDbByIni returns without writing config.ini.
			Xdotool("key Escape")
			Assert.True(programa.WaitForExit(90000))
		End Using

		Assert.False(File.Exists(Path.Combine(pasta, "config.ini")))
	End Sub

	'Espera a tela e lhe dá o foco do teclado
	Private Shared Sub TelaDeBoasVindas()
		' --sync blocks until a window with this title exists; only the first id is used if
		' several match.
		Dim janela As String = Xdotool("search --sync --name ""Bem vindo ao DorsanexRep""").Split(vbLf)(0)
		Xdotool("windowfocus --sync " & janela)
	End Sub

	Private Shared Function Xdotool(ByVal argumentos As String) As String
		Dim info As New ProcessStartInfo("xdotool", argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True}
		Using xdo As Process = Process.Start(info)
			' Output is read to the end before waiting, so a full pipe cannot stall xdotool.
			Dim saida As String = xdo.StandardOutput.ReadToEnd()
			xdo.WaitForExit()
			Return saida.Trim
		End Using
	End Function

	<Fact>
	Public Sub Job4_SapIniSqlGravaConfigIniDoSqlServer()
		Dim pasta As String = NovaPasta()
		Dim senha As String = Global.atualizaBanco.Form1.encrypt("SEGREDO9", 23)
		' sap.ini sits in the parent of app; the expected config.ini repeats the shifted password
		' from it unchanged.
		File.WriteAllText(Path.Combine(pasta, "..", "sap.ini"), String.Join(vbCrLf, {Servidor, "", "SQL", "sa", senha, "SAP"}))

		Assert.True(Executa(pasta, "close /sap"))
		Assert.Equal({"sqlserver", Servidor, "SAP_DorsanexRep", "sa", senha}, File.ReadAllLines(Path.Combine(pasta, "config.ini")))
	End Sub

	<Fact>
	Public Sub Job5_SapIniAccessGravaConfigIniEODparepMdbQueRSubstitui()
		Dim pasta As String = NovaPasta()
		Dim base As String = Path.Combine(Path.GetDirectoryName(pasta), "base")
		Dim mdb As String = Path.Combine(base, "dparep", "dparep.mdb")
		File.WriteAllText(Path.Combine(pasta, "..", "sap.ini"), base & vbCrLf & vbCrLf & "ACCESS")

		Assert.True(Executa(pasta, "close /sap"))
		' The fourth line is empty, and the .mdb must match the dparep resource.
		Assert.Equal({"access", base & "\dparep\", "dparep.mdb", ""}, File.ReadAllLines(Path.Combine(pasta, "config.ini")))
		Assert.Equal(Global.atualizaBanco.My.Resources.dparep, File.ReadAllBytes(mdb))

		' A later run leaves an existing .mdb alone; only the r argument replaces it with the
		' resource again.
		File.WriteAllText(mdb, "dados do cliente")
		Assert.True(Executa(pasta, "close /sap"))
		Assert.Equal("dados do cliente", File.ReadAllText(mdb))

		Assert.True(Executa(pasta, "close /sap r"))
		Assert.Equal(Global.atualizaBanco.My.Resources.dparep, File.ReadAllBytes(mdb))
	End Sub

	<Fact>
	Public Sub Job6_CloseIfNotErrorSoFechaSemErros()
		Dim semErros As String = NovaPasta(NovoBanco(77))
		' Version 77 updates without errors, so closeifnoterror exits.
		Assert.True(Executa(semErros, "closeifnoterror"))

		'da versão 0, o passo para 1 falha no MySQL ("caminho & '\'") e conta um erro
		Dim banco As String = NovoBanco(0)
		Dim comErros As String = NovaPasta(banco)
		Using programa As Process = Inicia(comErros, "closeifnoterror")
			Dim limite As Date = Now.AddSeconds(90)
			' Polls every 200 ms, for at most 90 s, until the update reaches 78.
			While Now < limite AndAlso Vs(banco) < 78
				Threading.Thread.Sleep(200)
			End While
			' Still running 3 s later, since the error counted on the way keeps the program from
			' closing, so the test kills it.
			Assert.False(programa.WaitForExit(3000))
			programa.Kill()
		End Using
		Assert.Equal(78, Vs(banco))
	End Sub

	<Fact>
	Public Sub Versao30_SvcIniVaiParaConfigEEApagado()
		Dim banco As String = NovoBanco(29)
		Dim pasta As String = NovaPasta(banco)
		File.WriteAllLines(Path.Combine(pasta, "svcIni.ini"), {"45", "sapwin"})

		Assert.True(Executa(pasta, "close"))

		Assert.Equal(45, CInt(Comando(banco, "SELECT tempoColeta FROM config")))
		' + 0 turns the MySQL bit into a number for CInt.
		Assert.Equal(1, CInt(Comando(banco, "SELECT SalvaSapwin + 0 FROM config")))
		Assert.False(File.Exists(Path.Combine(pasta, "svcIni.ini")))
	End Sub

	<Fact>
	Public Sub Versoes48e49_NfrESenhaFicamCriptografados()
		Dim banco As String = NovoBanco(47)
		Dim pasta As String = NovaPasta(banco)
		'senha com os caracteres * e |, e usuário sem senha
		Comando(banco, "INSERT INTO usuario (login, senha) VALUES ('ana', @p0), ('novo', NULL)", "a*b|c")

		Assert.True(Executa(pasta, "close"))

		' Criptografar has a fixed key and vector, so re-encrypting the expected plain text
		' reproduces the stored value.
		Assert.Equal(Criptografia.Criptografar("00004003650012345"), Comando(banco, "SELECT nfr FROM equipamento"))
		Assert.Equal(Criptografia.Criptografar("1234"), Comando(banco, "SELECT senha FROM usuario WHERE login = 'admin'"))
		Assert.Equal(Criptografia.Criptografar("a*b|c"), Comando(banco, "SELECT senha FROM usuario WHERE login = 'ana'"))
		' A NULL password stays NULL instead of being encrypted.
		Assert.Equal(DBNull.Value, Comando(banco, "SELECT senha FROM usuario WHERE login = 'novo'"))
		Assert.Equal(78, Vs(banco))
	End Sub

	<Fact>
	Public Sub Versao61_ConfigSincIniVaiParaConfigOuFicamOsPadroes()
		Dim banco As String = NovoBanco(59)
		Dim pasta As String = NovaPasta(banco)
		' Spaces around = are trimmed, and timer appears in both sections; the expected "600"
		' shows it is read from [opcoes].
		File.WriteAllLines(Path.Combine(pasta, "configSinc.ini"), {
			"[BD]", "Server = sinc.local", "banco=base_sinc", "user=usuario_sinc", "senha=" & Global.atualizaBanco.Form1.encrypt("SEGREDO9", 23), "timer=5",
			"[opcoes]", "timer=600", "tipo=download"})

		Assert.True(Executa(pasta, "close"))

		' Server, database, user and password are stored encrypted, timer and type as plain text,
		' and the missing token as an empty string.
		Dim valores As Object() = {Criptografia.Criptografar("sinc.local"), Criptografia.Criptografar("base_sinc"), Criptografia.Criptografar("usuario_sinc"), Criptografia.Criptografar("SEGREDO9"), "600", "download", ""}
		' MySQL's COUNT(*) comes back as Long, hence 1L.
		Assert.Equal(1L, Comando(banco, "SELECT COUNT(*) FROM config WHERE ConfigSincServer = @p0 AND ConfigSincBanco = @p1 AND ConfigSincUsuario = @p2 AND ConfigSincSenha = @p3 AND ConfigSincTimer = @p4 AND ConfigSincTipo = @p5 AND ConfigSincToken = @p6", valores))

		Dim semArquivo As String = NovoBanco(59)
		Dim outraPasta As String = NovaPasta(semArquivo)
		Assert.True(Executa(outraPasta, "close"))
		' Without configSinc.ini the defaults asserted here are written instead.
		Assert.Equal(Criptografia.Criptografar("sinc.example"), Comando(semArquivo, "SELECT ConfigSincServer FROM config"))
		Assert.Equal("TOKEN_SINC", Comando(semArquivo, "SELECT ConfigSincToken FROM config"))
	End Sub

End Class
