Imports BdAdapter
Imports BdAdapter.MapObjects

'Regras de BD: o dialeto de cada tipo, nulo e padrão, a chave numerada e False quando o banco recusa
Public Class RegrasDoBD

	''' <summary>
	''' Default user and password; the test fails right here if the local server cannot be reached.
	''' </summary>
	Private Shared Function Conectado(ByVal banco As String) As BD
		Dim db As BD = BD.CreateDb("mysql", Servidor, banco)
		Assert.True(db.Conectar())
		Return db
	End Function

	''' <summary>
	''' nome is NOT NULL varchar(150); criado accepts NULL, and its tamanho 8 is ignored because
	''' only String uses it.
	''' </summary>
	Private Shared Function Tabela(ByVal id As Id) As SqlStatement
		Dim nst As New SqlStatement
		nst.tabela = New Table("perfil", "")
		nst.id = id
		nst.campos.Add(New Campo("nome", DbType.String, 150, True))
		nst.campos.Add(New Campo("criado", DbType.Date, 8, False))
		Return nst
	End Function

	<Fact>
	Public Sub MySql_AddFieldEAlterFieldSeguemNuloEPadrao()
		Dim banco As String = NovoBanco(-1)
		Dim db As BD = Conectado(banco)

		' The numeric string "60" goes in unquoted; Boolean 0 is numeric too, and MySQL reports
		' that default as b'0'.
		Assert.True(db.AddField("config", "tempoColeta", DbType.Int32, 4, False, "60"))
		Assert.True(db.AddField("config", "ativo", DbType.Boolean, 1, False, 0))
		' An empty default adds no DEFAULT, so a nullable column shows MySQL's own DEFAULT NULL.
		Assert.True(db.AddField("config", "obs", DbType.String, 50, True, ""))
		Assert.True(db.AddField("config", "dias", DbType.Int64, 10, True, Nothing))
		Assert.Equal("int(11) NOT NULL DEFAULT 60", Coluna(banco, "config", "tempoColeta"))
		Assert.Equal("bit(1) NOT NULL DEFAULT b'0'", Coluna(banco, "config", "ativo"))
		Assert.Equal("varchar(50) DEFAULT NULL", Coluna(banco, "config", "obs"))
		Assert.Equal("bigint(20) DEFAULT NULL", Coluna(banco, "config", "dias"))

		' On MySQL this is MODIFY, replacing length and default in one statement.
		Assert.True(db.AlterField("config", "obs", DbType.String, 100, True, "sem"))
		Assert.Equal("varchar(100) DEFAULT 'sem'", Coluna(banco, "config", "obs"))
		Assert.True(db.DropField("config", "obs"))
		Assert.Null(Coluna(banco, "config", "obs"))
	End Sub

	<Fact>
	Public Sub MySql_CreateTableComIdentitySimNumeraAChave()
		Dim banco As String = NovoBanco(-1)
		Dim db As BD = Conectado(banco)

		Assert.True(db.CreateTable(Tabela(New Id("id", DbType.Int64, 8, Id.Identity.Sim))))
		db.CreateCommand("INSERT INTO perfil (nome) VALUES (@nome)")
		db.AddParam("nome", DbType.String, 150, "Gerência")
		' Parameters stay on the command, so two runs insert two rows and the numbered key reaches
		' 2.
		db.ExecuteSql()
		db.ExecuteSql()

		Assert.Equal("bigint(20) NOT NULL auto_increment", Coluna(banco, "perfil", "id"))
		Assert.Equal("datetime DEFAULT NULL", Coluna(banco, "perfil", "criado"))
		Assert.Equal(2L, Comando(banco, "SELECT MAX(id) FROM perfil WHERE nome = @p0", "Gerência"))
	End Sub

	<Fact>
	Public Sub MySql_RecusaDoBancoDaFalseEComandoLancaOErro()
		Dim db As BD = Conectado(NovoBanco(-1))

		' Missing table, existing column, missing column: each refusal comes back as False.
		Assert.False(db.AddField("naoExiste", "campo", DbType.Int32, 4, True, ""))
		Assert.False(db.AddField("usuario", "senha", DbType.String, 50, True, ""))
		Assert.False(db.AlterField("usuario", "naoExiste", DbType.Int32, 4, True, ""))
		Assert.False(db.DropField("usuario", "naoExiste"))
		Assert.True(db.CreateTable(Tabela(New Id("id", DbType.Int32, 4, Id.Identity.Sim))))
		' The table exists by now, so the same CREATE TABLE is refused.
		Assert.False(db.CreateTable(Tabela(New Id("id", DbType.Int32, 4, Id.Identity.Sim))))
		db.CreateCommand("select vs from banco")
		' The database has no banco table, and ExecuteScalar throws instead of returning False.
		Assert.ThrowsAny(Of Exception)(Function() db.ExecuteScalar())
		' A missing database makes Conectar return False.
		Assert.False(BD.CreateDb("mysql", Servidor, "naoExiste").Conectar())
	End Sub

	<Fact>
	Public Sub AccessESqlServer_DialetoDoCreateTableEDosCampos()
		' No connection is opened: SqlCreateTable and DefinicaoCampo only build text, and the
		' sqlserver banco is left empty.
		Dim access As BD = BD.CreateDb("access", "C:\dados\", "dparep.mdb")
		Dim sqlserver As BD = BD.CreateDb("sqlserver", "servidor", , "sa", "x")

		Assert.Equal("CREATE TABLE perfil (id COUNTER PRIMARY KEY, nome varchar(150) NOT NULL, criado datetime)", access.SqlCreateTable(Tabela(New Id("id", DbType.Int32, 4, Id.Identity.Sim))))
		Assert.Equal("CREATE TABLE perfil (id bigint IDENTITY(1,1) PRIMARY KEY, nome varchar(150) NOT NULL, criado datetime)", sqlserver.SqlCreateTable(Tabela(New Id("id", DbType.Int64, 8, Id.Identity.Sim))))
		Assert.Equal("CREATE TABLE perfil (id int NOT NULL PRIMARY KEY, nome varchar(150) NOT NULL, criado datetime)", sqlserver.SqlCreateTable(Tabela(New Id("id", DbType.Int32, 4, Id.Identity.Não))))
		' On Access the DEFAULT comes before NOT NULL, and Int64 maps to decimal(19,0).
		Assert.Equal("bit DEFAULT 0 NOT NULL", access.DefinicaoCampo(DbType.Boolean, 1, False, "0"))
		Assert.Equal("decimal(19,0)", access.DefinicaoCampo(DbType.Int64, 20, True, Nothing))
		Assert.Equal("varchar(50) DEFAULT 'a''b' NOT NULL", sqlserver.DefinicaoCampo(DbType.String, 50, False, "a'b"))
	End Sub

End Class
