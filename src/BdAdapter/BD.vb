Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports BdAdapter.MapObjects
Imports MySqlConnector

Namespace Global.BdAdapter

	'Os nomes em minúsculas são os mesmos de config.ini e de CreateDb
	Public Enum EnumTipoBanco
		''' <summary>
		''' As the first member, access is 0, the type of a BD made with New BD without going
		''' through CreateDb.
		''' </summary>
		access
		sqlserver
		mysql
	End Enum

	''' <summary>
	''' Holds one connection and one current command: CreateDb or CreateDbByIni sets the string,
	''' Conectar opens it, then CreateCommand, AddParam and an Execute call run SQL; the DDL helpers
	''' report refusal as False.
	''' </summary>
	Public Class BD

		Const USUARIO_PADRAO As String = "dorsanex"
		Const SENHA_PADRAO As String = "SENHA_PADRAO"

		Dim _tipoBanco As EnumTipoBanco
		Dim stringConexao As String
		Dim conexao As DbConnection
		''' <summary>
		''' Each CreateCommand, including those made by Executa, replaces this command and its
		''' parameters.
		''' </summary>
		Dim comando As DbCommand

		Public ReadOnly Property TipoBanco As EnumTipoBanco
			Get
				Return _tipoBanco
			End Get
		End Property

		'access: servidor é a pasta e banco o arquivo .mdb; sqlserver sem banco conecta ao servidor
		Public Shared Function CreateDb(ByVal tipo As String, ByVal servidor As String, Optional ByVal banco As String = "", Optional ByVal usuario As String = USUARIO_PADRAO, Optional ByVal senha As String = SENHA_PADRAO) As BD
			Dim db As New BD
			' Trimmed and case-insensitive; an unknown name makes Enum.Parse throw.
			db._tipoBanco = [Enum].Parse(GetType(EnumTipoBanco), tipo.Trim, True)
			Select Case db._tipoBanco
				Case EnumTipoBanco.access
					' TrimEnd plus one backslash gives a single separator either way: C:\dados\
					' and dparep.mdb give C:\dados\dparep.mdb; quotes in the password are doubled.
					db.stringConexao = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=""" & servidor.TrimEnd("\"c) & "\" & banco & """;Jet OLEDB:Database Password=""" & senha.Replace("""", """""") & """"
				Case EnumTipoBanco.sqlserver
					Dim cs As New SqlConnectionStringBuilder With {.DataSource = servidor, .UserID = usuario, .Password = senha}
					If banco <> "" Then cs.InitialCatalog = banco
					db.stringConexao = cs.ConnectionString
				Case EnumTipoBanco.mysql
					db.stringConexao = New MySqlConnectionStringBuilder With {.Server = servidor, .Database = banco, .UserID = usuario, .Password = senha}.ConnectionString
			End Select
			Return db
		End Function

		'config.ini: tipo, servidor ou pasta, banco ou arquivo, usuario (fora quando é o padrão) e senha deslocada de 23 (fora quando é a padrão).
		'Com pergunta, a tela de boas-vindas pede a conexão e grava o arquivo.
		Public Shared Function CreateDbByIni(ByVal path As String, ByVal pergunta As Boolean, ByVal mensagem As String) As BD
			If pergunta Then
				Using tela As New FormBemVindo(mensagem)
					' On cancel nothing is written, and the BD returned has no connection string.
					If tela.ShowDialog() <> DialogResult.OK Then Return New BD
					Using arquivo As New StreamWriter(path, False, Encoding.GetEncoding(1252))
						arquivo.WriteLine(tela.cboTipo.Text)
						arquivo.WriteLine(tela.txtServidor.Text)
						arquivo.WriteLine(tela.txtBanco.Text)
						' config.ini is positional, so the user line must exist whenever the
						' password line does: the default user with a changed password writes both
						' lines.
						If tela.txtUsuario.Text <> USUARIO_PADRAO Or tela.txtSenha.Text <> SENHA_PADRAO Then arquivo.WriteLine(tela.txtUsuario.Text)
						If tela.txtSenha.Text <> SENHA_PADRAO Then arquivo.WriteLine(Global.atualizaBanco.Form1.encrypt(tela.txtSenha.Text, 23))
					End Using
				End Using
			End If

			' Same code page as the writer; the first three lines are required, and an empty
			' fourth line gives an empty user, not the default.
			Dim linhas As String() = File.ReadAllLines(path, Encoding.GetEncoding(1252))
			Dim usuario As String = USUARIO_PADRAO
			Dim senha As String = SENHA_PADRAO
			If linhas.Length > 3 Then usuario = linhas(3)
			If linhas.Length > 4 Then senha = Global.atualizaBanco.Form1.encrypt(linhas(4), 23, True)
			Return CreateDb(linhas(0), linhas(1), linhas(2), usuario, senha)
		End Function

		''' <summary>
		''' Any failure creating or opening the connection is printed to the console and returns
		''' False.
		''' </summary>
		Public Function Conectar() As Boolean
			Try
				conexao = NovaConexao()
				conexao.Open()
				Return True
			Catch ex As Exception
				Console.WriteLine(ex.Message)
				Return False
			End Try
		End Function

		'Criada só em Conectar: onde o OleDb não existe (Mono) o construtor já lança, e Conectar responde False
		Private Function NovaConexao() As DbConnection
			Select Case _tipoBanco
				Case EnumTipoBanco.access
					Return New OleDbConnection(stringConexao)
				Case EnumTipoBanco.sqlserver
					Return New SqlConnection(stringConexao)
				Case Else
					Return New MySqlConnection(stringConexao)
			End Select
		End Function

		''' <summary>
		''' Needs a successful Conectar first; parameters added afterward stay, so the command can
		''' run repeatedly with the same values.
		''' </summary>
		Public Sub CreateCommand(ByVal sql As String)
			comando = conexao.CreateCommand()
			comando.CommandText = sql
		End Sub

		'O parâmetro é @nome no SQL
		Public Sub AddParam(ByVal nome As String, ByVal tipo As DbType, ByVal tamanho As Integer, ByVal valor As Object)
			Dim parametro As DbParameter = comando.CreateParameter()
			' The caller passes the name without @; Nothing becomes DBNull, giving NULL.
			parametro.ParameterName = "@" & nome
			parametro.DbType = tipo
			parametro.Size = tamanho
			parametro.Value = If(valor, DBNull.Value)
			comando.Parameters.Add(parametro)
		End Sub

		''' <summary>
		''' These three run the current command and, unlike Executa, let database errors reach the
		''' caller.
		''' </summary>
		Public Function ExecuteSql() As Integer
			Return comando.ExecuteNonQuery()
		End Function

		Public Function ExecuteScalar() As Object
			Return comando.ExecuteScalar()
		End Function

		Public Function RetornaReader() As DbDataReader
			Return comando.ExecuteReader()
		End Function

		Public Function AddField(ByVal tabela As String, ByVal campo As String, ByVal tipo As DbType, ByVal tamanho As Integer, ByVal nulo As Boolean, ByVal padrao As Object) As Boolean
			Return Executa("ALTER TABLE " & tabela & " ADD " & campo & " " & DefinicaoCampo(tipo, tamanho, nulo, padrao))
		End Function

		Public Function AlterField(ByVal tabela As String, ByVal campo As String, ByVal tipo As DbType, ByVal tamanho As Integer, ByVal nulo As Boolean, ByVal padrao As Object) As Boolean
			' MySQL takes MODIFY, SQL Server and Access ALTER COLUMN, each followed by the full
			' definition from DefinicaoCampo.
			Dim alterar As String = If(_tipoBanco = EnumTipoBanco.mysql, " MODIFY ", " ALTER COLUMN ")
			Return Executa("ALTER TABLE " & tabela & alterar & campo & " " & DefinicaoCampo(tipo, tamanho, nulo, padrao))
		End Function

		Public Function DropField(ByVal tabela As String, ByVal campo As String) As Boolean
			Return Executa("ALTER TABLE " & tabela & " DROP COLUMN " & campo)
		End Function

		Public Function CreateTable(ByVal nst As SqlStatement) As Boolean
			Return Executa(SqlCreateTable(nst))
		End Function

		''' <summary>
		''' Key first, then campos in list order; campos never get a DEFAULT, nulo is the inverse of
		''' naoNulo, and tabela.esquema is unused.
		''' </summary>
		Friend Function SqlCreateTable(ByVal nst As SqlStatement) As String
			Dim colunas As New List(Of String)
			If nst.id IsNot Nothing Then colunas.Add(nst.id.nome & " " & DefinicaoId(nst.id))
			For Each campo As Campo In nst.campos
				colunas.Add(campo.nome & " " & DefinicaoCampo(campo.tipo, campo.tamanho, Not campo.naoNulo, Nothing))
			Next
			Return "CREATE TABLE " & nst.tabela.nome & " (" & String.Join(", ", colunas) & ")"
		End Function

		Friend Function DefinicaoId(ByVal id As Id) As String
			' A non-numbered key keeps its type; a numbered one uses COUNTER on Access, ignoring
			' its type, and keeps it elsewhere, so Int64 gives bigint IDENTITY(1,1) on SQL Server.
			If id.identidade = Id.Identity.Não Then Return TipoColuna(id.tipo, id.tamanho) & " NOT NULL PRIMARY KEY"
			Select Case _tipoBanco
				Case EnumTipoBanco.access
					Return "COUNTER PRIMARY KEY"
				Case EnumTipoBanco.sqlserver
					Return TipoColuna(id.tipo, id.tamanho) & " IDENTITY(1,1) PRIMARY KEY"
				Case Else
					Return TipoColuna(id.tipo, id.tamanho) & " NOT NULL AUTO_INCREMENT PRIMARY KEY"
			End Select
		End Function

		'Padrão Nothing ou "" não define DEFAULT
		Friend Function DefinicaoCampo(ByVal tipo As DbType, ByVal tamanho As Integer, ByVal nulo As Boolean, ByVal padrao As Object) As String
			Dim definicao As String = TipoColuna(tipo, tamanho)
			' Values IsNumeric accepts go in bare, others quoted with single quotes doubled: "60"
			' gives DEFAULT 60, "a'b" gives DEFAULT 'a''b'; DEFAULT precedes NOT NULL.
			If padrao IsNot Nothing AndAlso padrao.ToString <> "" Then
				definicao &= " DEFAULT " & If(IsNumeric(padrao), padrao.ToString, "'" & padrao.ToString.Replace("'", "''") & "'")
			End If
			If Not nulo Then definicao &= " NOT NULL"
			Return definicao
		End Function

		''' <summary>
		''' Only String uses tamanho; Int32 and any unlisted DbType, such as Decimal or Double,
		''' become int, and Access gets decimal(19,0) instead of bigint.
		''' </summary>
		Private Function TipoColuna(ByVal tipo As DbType, ByVal tamanho As Integer) As String
			Select Case tipo
				Case DbType.String
					Return "varchar(" & tamanho & ")"
				Case DbType.Int64
					Return If(_tipoBanco = EnumTipoBanco.access, "decimal(19,0)", "bigint")
				Case DbType.Boolean
					Return "bit"
				Case DbType.Date
					Return "datetime"
				Case Else
					Return "int"
			End Select
		End Function

		''' <summary>
		''' Every exception, from CreateCommand or the database, becomes False and its message is
		''' dropped.
		''' </summary>
		Private Function Executa(ByVal sql As String) As Boolean
			Try
				CreateCommand(sql)
				ExecuteSql()
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

	End Class

End Namespace
