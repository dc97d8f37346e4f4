Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Roda o atualizaBanco.exe compilado como um usuário o inicia, numa pasta nova, sobre um banco do MariaDB local
Public Module Programa

	Public Const Servidor As String = "127.0.0.1"

	'Pasta app\ com o programa; sap.ini fica na pasta de cima
	Public Function NovaPasta() As String
		Dim pasta As String = Path.Combine(Path.GetTempPath(), "atualizaBanco-" & Guid.NewGuid.ToString("N"), "app")
		Directory.CreateDirectory(pasta)
		For Each arquivo As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
			File.Copy(arquivo, Path.Combine(pasta, Path.GetFileName(arquivo)))
		Next
		Return pasta
	End Function

	Public Function Inicia(ByVal pasta As String, ByVal argumentos As String) As Process
		Dim info As New ProcessStartInfo("mono", "atualizaBanco.exe " & argumentos) With {.WorkingDirectory = pasta, .UseShellExecute = False}
		info.EnvironmentVariables("MONO_IOMAP") = "all"
		Return Process.Start(info)
	End Function

	'True quando o programa se fecha sozinho em até 90 s
	Public Function Executa(ByVal pasta As String, ByVal argumentos As String) As Boolean
		Using programa As Process = Inicia(pasta, argumentos)
			If programa.WaitForExit(90000) Then Return True
			programa.Kill()
			Return False
		End Using
	End Function

	'Pasta nova com config.ini do tipo mysql, com usuário e senha deslocada escritos
	Public Function NovaPasta(ByVal banco As String) As String
		Dim pasta As String = NovaPasta()
		File.WriteAllLines(Path.Combine(pasta, "config.ini"), {"mysql", Servidor, banco, "dorsanex", Global.atualizaBanco.Form1.encrypt("SENHA_PADRAO", 23)})
		Return pasta
	End Function

	'Banco com as tabelas antigas e suas linhas (legado.sql) e banco.vs = versao; com versao < 0, sem a tabela banco
	Public Function NovoBanco(ByVal versao As Integer) As String
		Dim nome As String = "atualiza_" & Guid.NewGuid.ToString("N").Substring(0, 16)
		Comando("", "CREATE DATABASE " & nome)
		Dim sql As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "legado.sql"))
		If versao >= 0 Then sql &= "CREATE TABLE banco (vs INT); INSERT INTO banco (vs) VALUES (@p0);"
		Comando(nome, sql, versao)
		Return nome
	End Function

	'Valores como @p0, @p1...
	Public Function Comando(ByVal banco As String, ByVal sql As String, ByVal ParamArray valores() As Object) As Object
		Using conexao As New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = Servidor, .Database = banco, .UserID = "dorsanex", .Password = "SENHA_PADRAO"}.ConnectionString)
			conexao.Open()
			Using cmd As New MySqlCommand(sql, conexao)
				For i As Integer = 0 To valores.Length - 1
					cmd.Parameters.AddWithValue("@p" & i, valores(i))
				Next
				Return cmd.ExecuteScalar()
			End Using
		End Using
	End Function

	'Tipo completo da coluna, como "varchar(50)"; Nothing quando ela não existe
	Public Function Coluna(ByVal banco As String, ByVal tabela As String, ByVal campo As String) As String
		Return Comando(banco, "SELECT CONCAT(COLUMN_TYPE, IF(IS_NULLABLE = 'NO', ' NOT NULL', ''), IFNULL(CONCAT(' DEFAULT ', COLUMN_DEFAULT), ''), IF(EXTRA = '', '', CONCAT(' ', EXTRA))) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1 AND COLUMN_NAME = @p2", banco, tabela, campo)
	End Function

End Module
