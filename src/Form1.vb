Imports System.IO
Imports Encryption
Imports BdAdapter
Imports BdAdapter.MapObjects
Imports System.Text
Imports Model

Public Class Form1
	''' <summary>
	''' Counts failures logged during the run by tryCatch and by a few per-row handlers. At the end
	''' it decides whether the "closeifnoterror" argument may dispose the form.
	''' </summary>
	Dim erros As Integer = 0
	''' <summary>
	''' The one connection used by every migration step and helper. Form1_Load assigns it, the
	''' creation helpers may replace it, and tryCatch runs its statements through it.
	''' </summary>
	Dim db As BD

	''' <summary>
	''' Lines of the setup ini read in Form1_Load. It starts as an empty array rather than Nothing,
	''' so the Count checks in the creation helpers see zero lines when no file was read.
	''' </summary>
	Dim LinhasIni() As String = {}


	''' <summary>
	''' Runs the whole job at startup. It may first create a database from a setup ini, then opens
	''' the configured database, migrates its schema one version at a time up to 78, and finally
	''' closes itself depending on the command-line arguments.
	''' </summary>
	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


		' config.ini sits beside the executable. The creation helpers write this same file, so
		' after they run, the existence check further down finds it and opens the database they
		' just created.
		Dim pathIni = My.Application.Info.DirectoryPath & "\config.ini"
		Try

			' Element 0 of GetCommandLineArgs is the program path, so index 2 is the second user
			' argument, and the length check guards that index. Database creation runs only when
			' this argument is exactly "/sap".
			If System.Environment.GetCommandLineArgs().Length > 2 AndAlso System.Environment.GetCommandLineArgs()(2) = "/sap" Then

				' The setup ini is looked for in the parent of the application folder, not in the
				' folder itself.
				Dim pathSap = Directory.GetParent(My.Application.Info.DirectoryPath).FullName & "\sap.ini"
				If File.Exists(pathSap) Then

					' The file is read with code page 1252, the same encoding the helpers use when
					' they write config.ini.
					Using file As New StreamReader(pathSap, System.Text.Encoding.GetEncoding(1252))
						LinhasIni = file.ReadToEnd().Split(vbCrLf)
					End Using

					' A third line equal to "SQL" selects SQL Server. Any other text on that line,
					' or fewer than three lines, falls through to the Access file copy.
					If LinhasIni.Count > 2 AndAlso LinhasIni(2).Trim.Equals("SQL") Then
						' Every path through CriaBancoSqlServer that returns gives True, so this
						' empty branch changes nothing. What matters is its side effects: the new
						' config.ini and the new database.
						If CriaBancoSqlServer() Then

						End If
					Else
						CriaBancoAccess()
					End If

				End If


			End If

		Catch ex As Exception
			' A failure anywhere in the setup stage is only written to the console. Loading
			' carries on with whatever config.ini exists at that point.
			Console.WriteLine(ex)
		End Try


		' The order of preference is config.ini, then a bundled mdb in the application folder,
		' then CreateDbByIni again with its second flag set to True.
		If File.Exists(pathIni) Then
			db = BD.CreateDbByIni(pathIni, False, "Bem vindo ao DorsanexRep")
		Else

			If File.Exists(My.Application.Info.DirectoryPath & "\dparep.mdb") Then
				db = BD.CreateDb("access", My.Application.Info.DirectoryPath, "dparep.mdb")
			Else
				db = BD.CreateDbByIni(pathIni, True, "Bem vindo ao DorsanexRep")
			End If

		End If

		' If the connection fails, no migration runs and nothing is added to the list. The close
		' arguments below are still honoured.
		If db.Conectar Then
			ListBox1.Items.Add("Inicio do processo de atualização")
			Dim versao As Integer = 0

			' The banco table holds the schema version in its column vs. If reading it throws,
			' usually because the table is missing, the table is created with a row holding 0.
			' versao then stays 0, so every step from the first one runs.
			Try
				db.CreateCommand("select vs from banco")
				versao = Val(db.ExecuteScalar)
			Catch ex As Exception
				db.CreateCommand("create table banco(vs int)")
				db.ExecuteSql()
				db.CreateCommand("insert into banco(vs) values (0)")
				db.ExecuteSql()
			End Try

			' 78 is the target version. Each pass runs only the case that matches versao, and that
			' case advances it by one. Adding a migration means adding a new case and raising this
			' bound.
			While versao < 78

				' A snapshot for the check at the end of the loop. A pass that leaves versao
				' unchanged stops the loop instead of running the same case forever.
				Dim versaoAnterior As Integer = versao

				Select Case versao
					Case 0 'caso seja a versão 0

						Try

							' Step 0 to 1. If any AddField here throws, the catch counts an error
							' and leaves the loop at once. Later steps do not count an error at
							' this level.
							db.AddField("equipamento", "header", DbType.String, 150, True, "")
							db.AddField("equipamento", "footer", DbType.String, 150, True, "")
							db.AddField("equipamento", "layout", DbType.String, 150, True, "")
							' Appends a backslash to every caminho value. The & operator does the
							' string concatenation inside the SQL.
							tryCatch("update equipamento set caminho = caminho & '\'")
							' An update that matches no rows is not an error. So the insert runs
							' only when the update statement itself fails, not when banco merely
							' has no row.
							If Not tryCatch("update banco set vs = 1") Then

								tryCatch("insert into banco(vs) values (1)")

							End If

							' versao is set only after all statements above succeeded or were
							' absorbed by tryCatch.
							versao = 1
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 1")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 1")
							erros += 1
							Exit While
						End Try

					Case 1 'caso seja a versão 1

						Try

							' Builds a table description (a table name, an identity id and plain
							' columns) that CreateTable turns into DDL for the connected engine.
							Dim nst As New SqlStatement
							nst.tabela = New Table("logmarc", "")
							nst.id = New Id("id", DbType.Int32, 4, Id.Identity.Sim)
							nst.campos.Add(New Campo("codEquipamento", DbType.Int32, 4, False))
							nst.campos.Add(New Campo("hora", DbType.String, 15, False))
							nst.campos.Add(New Campo("data", DbType.Date, 8, False))
							nst.campos.Add(New Campo("descricao", DbType.String, 150, False))
							db.CreateTable(nst)

							' The version row update goes through tryCatch. If it fails, the
							' failure is logged but versao still advances in memory and the loop
							' carries on.
							tryCatch("update banco set vs = 2")
							versao = 2
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 2")


						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 2")
							Exit While
						End Try

					' From this step on, a failure in the Try leaves versao unchanged. The check
					' at the end of the loop then stops the run, whether or not the catch uses
					' Exit While.
					Case 2


						Try

							' The default of 0 passed to AddField is the status that existing
							' marcacao rows receive.
							db.AddField("marcacao", "status", DbType.Int32, 4, False, 0)
							tryCatch("update banco set vs = 3")
							versao = 3
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 3")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 3")
							Exit While
						End Try

					Case 3

						Try

							' tamanhoBloco is created non-nullable with 2 as the value for
							' existing config rows. The columns added in the next step get 25 and
							' 15 in the same way.
							db.AddField("config", "tamanhoBloco", DbType.Int32, 4, False, 2)

							tryCatch("update banco set vs = 4")
							versao = 4
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 4")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 4")
						End Try


					Case 4

						Try

							db.AddField("config", "timeoutComandos", DbType.Int32, 4, False, 25)
							db.AddField("config", "timeoutstatus", DbType.Int32, 4, False, 15)
							tryCatch("update banco set vs =5")
							versao = 5
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 5")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 5")
						End Try

					Case 5

						Try

							' Step 5 to 6 adds the send-status columns, relaxes
							' codInternoEquipamento, and then seeds the link table.
							db.AddField("colaboradoresEquipamento", "statusEnvioEquipamento", DbType.String, 3, True, "")
							db.AddField("colaboradoresEquipamento", "statusEnvioBiometria", DbType.String, 3, True, "")
							db.AlterField("colaboradoresEquipamento", "codInternoEquipamento", DbType.Int32, 4, True, "")
							db.AddField("colaborador", "statusExclusao", DbType.Int32, 4, True, "")

							tryCatch("insert into colaboradoresEquipamento(codInternoColaboradores,codInternoEquipamento,statusEnvioEquipamento) select codInterno,cod_equipamento,'I' from colaborador inner join equipamento on colaborador.codEmpresa = equipamento.cod_empresa where todosEquipamentos = -1")

							tryCatch("update banco set vs =6")
							versao = 6
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 6")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 6")

						End Try

					Case 6

						Try

							' Each following step up to 18 adds nullable columns with an empty
							' default, so existing rows get no value.
							db.AddField("equipamento", "formatoAFD", DbType.Boolean, 1, True, "")
							tryCatch("update banco set vs =7")
							versao = 7
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 7")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 7")
						End Try

					Case 7

						Try

							db.AddField("usuario", "empPermitidas", DbType.String, 150, True, "")
							db.AddField("usuario", "adm", DbType.Boolean, 1, True, "")
							' Once the column exists, every existing user is marked as adm.
							tryCatch("update usuario set adm = 1")
							tryCatch("update banco set vs =8")
							versao = 8
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 8")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 8")
						End Try

					Case 8

						Try

							db.AddField("colaborador", "refProveu", DbType.String, 50, True, "")
							tryCatch("update banco set vs =9")
							versao = 9
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 9")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 9")
						End Try

					Case 9

						Try

							' Both config columns are added before the single version write. If
							' the first AddField throws, the second is skipped and the step ends
							' the loop.
							db.AddField("config", "TipoLeitorCadastro", DbType.Int32, 4, True, "")
							db.AddField("config", "HabTeclado", DbType.Int32, 4, True, "")
							tryCatch("update banco set vs =10")
							versao = 10
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 10")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 10")
						End Try

					Case 10

						Try

							db.AddField("configEquip", "timeOutComandos", DbType.Int32, 4, True, "")
							db.AddField("configEquip", "timeOutStatus", DbType.Int32, 4, True, "")
							db.AddField("configEquip", "blocoEnvio", DbType.Int32, 4, True, "")
							tryCatch("update banco set vs =11")
							versao = 11
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 11")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 11")
						End Try

					Case 11

						Try

							db.AddField("config", "EnvioAutomaticoFuncionario", DbType.Int32, 4, True, "")
							db.AddField("config", "checkval", DbType.String, 50, True, "")
							tryCatch("update banco set vs =12")
							versao = 12
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 12")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 12")
						End Try

					Case 12

						Try

							db.AddField("config", "pingHost", DbType.Int32, 4, True, "")
							tryCatch("update banco set vs =13")
							versao = 13
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 13")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 13")
						End Try

					Case 13

						Try

							db.AddField("colaborador", "outroProx", DbType.String, 50, True, "")
							tryCatch("update banco set vs =14")
							versao = 14
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 14")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 14")
						End Try

					Case 14

						Try

							Dim nst As New SqlStatement
							' The configEmail table is created at its first shape here. Its
							' timeout column only arrives with the next step, so the order of the
							' two steps matters.
							nst.tabela = New Table("configEmail", "")
							nst.id = New Id("id", DbType.Int32, 4, Id.Identity.Sim)
							nst.campos.Add(New Campo("servidor", DbType.String, 150, False))
							nst.campos.Add(New Campo("usuario", DbType.String, 150, False))
							nst.campos.Add(New Campo("emailOrigem", DbType.String, 150, False))
							nst.campos.Add(New Campo("senha", DbType.String, 50, False))
							nst.campos.Add(New Campo("porta", DbType.Int32, 4, False))
							nst.campos.Add(New Campo("usassl", DbType.Boolean, 1, False))
							nst.campos.Add(New Campo("autenticacao", DbType.Boolean, 1, False))
							nst.campos.Add(New Campo("destino", DbType.String, 250, False))
							nst.campos.Add(New Campo("assunto", DbType.String, 100, False))
							nst.campos.Add(New Campo("mensagem", DbType.String, 255, False))

							db.CreateTable(nst)

							tryCatch("update banco set vs =15")
							versao = 15
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 15")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 15")
						End Try

					Case 15

						Try

							db.AddField("configEmail", "timeout", DbType.Int32, 4, True, "")

							tryCatch("update banco set vs =16")
							versao = 16
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 16")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 16")
						End Try

					Case 16

						Try

							db.AddField("configEquip", "tentativaConexao", DbType.Int32, 4, True, "")
							tryCatch("update banco set vs =17")
							versao = 17
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 17")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 17")
						End Try

					Case 17

						Try

							db.AddField("equipamento", "usb", DbType.Boolean, 1, True, "")
							tryCatch("update banco set vs =18")
							versao = 18
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 18")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 18")
						End Try

					Case 18

						Try
							' Two tables are created in one step. If the second CreateTable throws
							' after the first succeeded, versao stays 18. A rerun would then try
							' to create perfil again.
							Dim nst As New SqlStatement
							nst.tabela = New Table("perfil", "")
							nst.id = New Id("id", DbType.Int32, 4, Id.Identity.Sim)
							nst.campos.Add(New Campo("nome", DbType.String, 150, False))
							nst.campos.Add(New Campo("email", DbType.String, 150, False))
							db.CreateTable(nst)

							Dim nst1 As New SqlStatement
							nst1.tabela = New Table("eventoPerfil", "")
							nst1.id = New Id("id", DbType.Int32, 4, Id.Identity.Sim)
							nst1.campos.Add(New Campo("idPerfil", DbType.Int32, 4, False))
							nst1.campos.Add(New Campo("idRelogio", DbType.Int32, 4, False))
							nst1.campos.Add(New Campo("parametro", DbType.Int32, 4, False))
							nst1.campos.Add(New Campo("evento", DbType.Int32, 4, False))
							db.CreateTable(nst1)

							tryCatch("update banco set vs =19")
							versao = 19
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 19")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 19")
						End Try

					Case 19
						Try
							' From here on, the Boolean result of AddField is checked. A False
							' result only adds a message; the version still advances.
							If db.AddField("config", "coletaAutomatica", DbType.Int32, 11, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'coletaAutomatica' na Tabela config")
							tryCatch("update banco set vs =20")
							versao = 20
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 20")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 20")
						End Try

					Case 20
						Try
							If db.AddField("eventoPerfil", "ultimoRegistro", DbType.Date, 8, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'ultimoRegistro' na Tabela eventoPerfil")

							tryCatch("update banco set vs =21")
							versao = 21
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 21")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 21")
						End Try

					Case 21
						Try
							If db.AddField("config", "todosEquips", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'todosEquips' na Tabela config")
							If db.AddField("config", "CodigoParaBarras", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'CodigoParaBarras' na Tabela config")
							If db.AddField("config", "codigoParaTeclado", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'codigoParaTeclado' na Tabela config")
							tryCatch("update banco set vs =22")
							versao = 22
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 22")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 22")
						End Try

						' Exit Select only ends this case. The version check at the end of the
						' loop runs as usual.
						Exit Select

					Case 22
						Try
							If db.AddField("empresa", "DataAtualizacao", DbType.Date, 8, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'DataAtualizacao' na Tabela empresa")
							If db.AddField("colaborador", "DataAtualizacao", DbType.Date, 8, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'DataAtualizacao' na Tabela colaborador")
							tryCatch("update banco set vs =23")
							versao = 23
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 23")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 23")
						End Try

					Case 23
						Try
							If db.AddField("configEquip", "adminIdClass", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'adminIdClass' na Tabela configEquip")
							If db.AddField("configEquip", "SenhaIdClass", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'SenhaIdClass' na Tabela configEquip")
							tryCatch("update banco set vs =24")
							versao = 24
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 24")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 24")
						End Try

					Case 24
						Try
							If db.AddField("config", "ConfigOutroProx", DbType.Int32, 4, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'ConfigOutroProx' na Tabela config")
							tryCatch("update banco set vs =25")
							versao = 25
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 25")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 25")
						End Try
					Case 25
						Try
							If db.AddField("configequip", "senhaComunic", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'senhaComunic' na Tabela configequip")

							If db.AddField("configequip", "senhaPendrive", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'senhaPendrive' na Tabela configequip")

							If db.AddField("configequip", "senhaBio", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'senhaBio' na Tabela configequip")
							tryCatch("update banco set vs =26")
							versao = 26
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 26")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 26")
						End Try
					Case 26
						Try
							If db.AddField("config", "exportaArquivo", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'exportaArquivo' na Tabela config")
							If db.AddField("config", "arquivoUnico", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'arquivoUnico' na Tabela config")
							If db.AddField("config", "diasExportacao", DbType.Int32, 4, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'diasExportacao' na Tabela config")
							' Setting versao before the stored update makes no difference, because
							' tryCatch never throws.
							versao = 27
							tryCatch("update banco set vs=27")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 27")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 27")
						End Try
					Case 27
						' Step 27 changes no schema. It only advances the in-memory counter, so
						' the stored vs stays at 27 until the next step writes 29.
						versao = 28
					Case 28
						Try
							If db.AddField("config", "caminhoExportacao", DbType.String, 255, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'caminhoExportacao' na Tabela config")
							versao = 29
							tryCatch("update banco set vs=29")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 29")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 29")
						End Try
					Case 29
						Try
							' tempoColeta is non-nullable, with 60 as the value given to existing
							' rows. The same number is the fallback below when no svcIni.ini
							' exists.
							If db.AddField("config", "tempoColeta", DbType.Int32, 4, False, "60") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'tempoColeta' na Tabela config")
							If db.AddField("config", "SalvaSapwin", DbType.Boolean, 1, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'SalvaSapwin' na Tabela config")

							'Caso exista o arquivo svcIni, seus valores são lidos, o arquivo é apagado e os valores são gravados na tabela de configuração
							Dim tempoColeta = 60
							' Starts as False so that a file with only one line, or no file at
							' all, leaves the flag off.
							Dim salvasapwin = False
							If File.Exists(My.Application.Info.DirectoryPath & "\svcIni.ini") Then
								Using fArquivo As New StreamReader(My.Application.Info.DirectoryPath & "\svcIni.ini")
									' tempoColeta was inferred as Integer from 60, so the first
									' line is converted to a number. For example, "120" gives 120.
									' Non-numeric text throws; the outer catch logs it, versao
									' stays 29, and the loop ends.
									tempoColeta = fArquivo.ReadLine()
									If Not fArquivo.EndOfStream Then
										' Only an exact match of the literal on the second line
										' turns the flag on. Any other text sets False.
										If fArquivo.ReadLine().Equals("sapwin") Then
											salvasapwin = True
										Else
											salvasapwin = False
										End If
									End If
								End Using
								' The file is deleted only after the Using block has closed it.
								' From then on its values exist only in config.
								File.Delete(My.Application.Info.DirectoryPath & "\svcIni.ini")
							End If

							' The update has no WHERE clause, so every config row receives the
							' same two values.
							db.CreateCommand("update config set tempoColeta = @tempoColeta, SalvaSapwin = @SalvaSapwin")
							db.AddParam("tempoColeta", DbType.Int32, 4, tempoColeta)
							db.AddParam("salvaSapwin", DbType.Boolean, 1, salvasapwin)
							db.ExecuteSql()
							versao = 30
							tryCatch("update banco set vs=30")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 30")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 30")
						End Try
					Case 30
						Try
							' Step 30 to 31 replaces the identity id of marcacao with a text key.
							' Each sub-step has its own Try, so a missing index or column only
							' adds a message and the remaining sub-steps still run.
							If db.AddField("marcacao", "chaveUniqueMarc", DbType.String, 50, False, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'chaveUniqueMarc' na Tabela config")
							Try
								' The index has to go before the id column it covers can be
								' dropped by DropField.
								db.CreateCommand("drop index PrimaryKey on marcacao")
								db.ExecuteSql()
							Catch ex As Exception
								ListBox1.Items.Add("Erro ao excluir a chave da tabela marcação")
							End Try
							If db.DropField("marcacao", "id") = False Then ListBox1.Items.Add("Erro ao excluir campo 'id' na Tabela Marcacao")
							Try
								' The key is nfr followed by nsr zero-padded to nine digits. For
								' nfr "ABC" and nsr 42: '000000000' & '42' gives '00000000042',
								' right 9 gives '000000042', and the key is "ABC000000042". & is
								' the concatenation operator of Access SQL.
								db.CreateCommand("update marcacao set chaveUniqueMarc = nfr & right('000000000' & nsr,9)")
								db.ExecuteSql()
							Catch ex As Exception
								ListBox1.Items.Add("Erro ao criar os valores dos índices.")
							End Try

							Try
								If db.TipoBanco = EnumTipoBanco.access Or db.TipoBanco = EnumTipoBanco.sqlserver Then
									' For Access and SQL Server, duplicate rows are collapsed
									' before the key becomes the primary index. The rows are
									' copied distinct into marcacao1, marcacao is emptied, and the
									' rows are copied back. Identical rows carry identical keys,
									' and those would make the index creation fail.
									db.CreateCommand("SELECT distinct * INTO marcacao1 FROM marcacao")
									db.ExecuteSql()

									db.CreateCommand("delete FROM marcacao")
									db.ExecuteSql()

									db.CreateCommand("insert INTO marcacao select * FROM marcacao1")
									db.ExecuteSql()

									' Each branch only prepares a command. The single ExecuteSql
									' after the If runs whichever one was created.
									db.CreateCommand("CREATE INDEX chaveUniqueMarc ON marcacao(chaveUniqueMarc) WITH PRIMARY")
								Else
									db.CreateCommand("CREATE UNIQUE INDEX chaveUniqueMarc ON marcacao(chaveUniqueMarc)")
								End If
								db.ExecuteSql()
							Catch ex As Exception
								ListBox1.Items.Add("Erro ao criar a nova chave da tabela marcação")
							End Try
							' The version advances even if the key sub-steps above only logged
							' errors. The stored structure may then be partly converted.
							versao = 31
							tryCatch("update banco set vs=31")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 31")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 31")
						End Try

					Case 31

						Try
							If db.AddField("config", "EnvioAutomaticoBio", DbType.Boolean, 1, False, "0") = False Then ListBox1.Items.Add("Erro ao add campo 'EnvioAutomaticoBio' na Tabela config")
							If db.AddField("configEquip", "ModoCriptografado", DbType.Boolean, 1, False, "0") = False Then ListBox1.Items.Add("Erro ao add campo 'ModoCriptografado' na Tabela configEquip")

							versao = 32
							tryCatch("update banco set vs=32")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 32")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 32")
						End Try
					Case 32
						Try
							If db.AddField("colaborador", "cpf", DbType.String, 20, True, "") = False Then ListBox1.Items.Add("Erro ao add campo 'CPF' na Tabela colaborador")
							If db.AddField("configEquip", "chaveAes", DbType.String, 20, True, "") = False Then ListBox1.Items.Add("Erro ao add campo 'chaveAes' na Tabela configEquip")

							versao = 33
							tryCatch("update banco set vs=33")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 33")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 33")
						End Try

					Case 33
						Try
							' Drops the unique ip index, which the SQL Server creation helper
							' makes, so several equipment rows may share an address. It then sets
							' port 51000 for equipment of type 14.
							tryCatch("drop index ip on equipamento")
							tryCatch("update equipamento set porta='51000' where tipo_equipamento = 14")

							versao = 34
							tryCatch("update banco set vs=34")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 34")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 34")
						End Try

					Case 34
						Try
							' The result of AddField is not checked here, so the step always
							' advances unless it throws.
							db.AddField("configEquip", "masterKey", DbType.String, 200, True, "")
							versao = 35
							tryCatch("update banco set vs=35")

							ListBox1.Items.Add("Atenção: Banco atualizado para versão 35")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 35")
						End Try

					Case 35
						Try
							' A default of "0" here and in the next steps gives existing rows a
							' value instead of NULL.
							If db.AddField("equipamento", "Inativo", DbType.Boolean, 1, True, "0") = False Then ListBox1.Items.Add("Erro ao alterar campo equipamento para a versão 36 - Err.1029")

							versao = 36
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 36")
							tryCatch("update banco set vs=36")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ai atulizar para a versão 36")
						End Try
					Case 36
						Try
							If db.AddField("config", "usuario", DbType.String, 255, True, "") = False Then ListBox1.Items.Add("Erro ao alterar tabela biometria para a versao 38 - Err.1048")
							versao = 37
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 37")
							tryCatch("update banco set vs=37")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 37")
						End Try
					Case 37
						Try
							If db.AddField("config", "CaminhoBackup", DbType.String, 255, True, "") = False Then ListBox1.Items.Add("Erro ao alterar a tabela config para a versão 38 - Err.1065")

							versao = 38
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 38")
							tryCatch("update banco set vs=38")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 38")
						End Try
					Case 38
						Try
							If db.AddField("config", "QuantidadeCopias", DbType.Int32, 10, True, Nothing) = False Then ListBox1.Items.Add("Erro ao alterar a tabela config para a versão 39 - Err.1081")

							versao = 39
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 39")
							tryCatch("update banco set vs=39")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 39")
						End Try
					Case 39
						Try
							If db.AddField("config", "QuantidadeDias", DbType.Int32, 10, True, Nothing) = False Then ListBox1.Items.Add("Erro ao alterar a tabela config para a versão 40 - Err.1098")

							versao = 40
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 40")
							tryCatch("update banco set vs=40")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 40")
						End Try
					Case 40
						Try
							If db.AddField("config", "Compactado", DbType.Boolean, 1, False, "0") = False Then ListBox1.Items.Add("Erro ao alterar a tabela config para a versão 41 - Err.1115")

							versao = 41
							ListBox1.Items.Add("Atenção: Banco atualizado para a versão 41")
							tryCatch("update banco set vs=41")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 41")
						End Try
					Case 41
						Try

							If db.AddField("colaborador", "Rescisao", DbType.Date, 8, True, "") = False Then ListBox1.Items.Add("Erro ao adicionar campo 'Rescisao' na Tabela colaborador")
							tryCatch("update banco set vs =42")
							versao = 42
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 42")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 42")
						End Try
					Case 42
						Try

							db.AddField("configEquip", "nivelSegurancaBio", DbType.Int32, 4, True, "")
							db.AddField("configEquip", "nivelLFD", DbType.Int32, 4, True, "")


							tryCatch("update banco set vs =43")
							versao = 43
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 43")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 43")
						End Try

					Case 43
						Try

							' From step 43, the version advances only when AddField returns True.
							' On False, versao stays at 43 and the check at the end of the loop
							' stops the run.
							If db.AddField("configEquip", "usaHamster", DbType.Boolean, 1, False, "0") = False Then
								ListBox1.Items.Add("Erro ao add campo 'usaHamster' na Tabela configEquip")
							Else
								versao = 44
								tryCatch("update banco set vs=44")
								ListBox1.Items.Add("Atenção: Banco atualizado para versão 44")
							End If
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 44")
						End Try

					Case 44
						Try

							If db.AddField("configEquip", "coletaAgendada", DbType.Boolean, 1, False, 0) = False Then
								ListBox1.Items.Add("Erro ao add campo 'coletaAgendada' na Tabela configEquip")
							Else
								versao = 45
								tryCatch("update banco set vs=45")
								ListBox1.Items.Add("Atenção: Banco atualizado para versão 45")
							End If
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 45")
						End Try
					Case 45
						Try

							' MySQL changes a column type with MODIFY; the other engines use ALTER
							' COLUMN. The same split appears again at steps 47, 48 and 51.
							If db.TipoBanco = EnumTipoBanco.mysql Then
								tryCatch("alter table equipamento MODIFY header varchar(250)")
							Else
								tryCatch("alter table equipamento alter column header varchar(250)")
							End If

							versao = 46
							tryCatch("update banco set vs=46")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 46")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versao 46")
						End Try

					Case 46
						Try

							db.AddField("config", "usuarioBanco", DbType.String, 100, True, "")
							db.AddField("config", "senhaBanco", DbType.String, 100, True, "")
							db.AddField("config", "nomeBanco", DbType.String, 50, True, "")
							tryCatch("update banco set vs =47")
							versao = 47
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 47")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 47")
						End Try
					Case 47
						Try

							If db.TipoBanco = EnumTipoBanco.mysql Then
								tryCatch("alter table equipamento MODIFY nfr varchar(100)")
							Else
								tryCatch("alter table equipamento alter column nfr varchar(100)")
							End If

							' Step 47 to 48 first widens nfr to 100 characters, then stores every
							' nfr again, passed through Criptografia.Criptografar. The wider
							' column leaves room for the longer values.
							db.CreateCommand("Select cod_equipamento,nfr From equipamento")
							Dim ListaEquip As String = ""

							' All rows are gathered into one string first, so the reader is closed
							' before the same db object is given the update commands.
							Using dr As Common.DbDataReader = db.RetornaReader
								If dr.HasRows Then
									While dr.Read
										' Each row becomes "cod*nfr|". Splitting by "|" leaves an
										' empty piece at the end, which the check below skips.
										ListaEquip &= (dr("cod_equipamento") & "*" & dr("nfr") & "|")
									End While
								End If
							End Using

							For Each eq As String In ListaEquip.Split("|")

								If eq <> "" Then
									Dim dado() As String = eq.Split("*")

									Dim nfrCriptografado As String = Criptografia.Criptografar(dado(1))
									' A failing row is logged and counted, but the remaining rows
									' continue and the version still advances.
									Try
										db.CreateCommand("update equipamento set nfr = @nfr where cod_equipamento = @cod_equipamento")
										db.AddParam("nfr", DbType.String, 100, nfrCriptografado)
										db.AddParam("cod_equipamento", DbType.Int32, 4, dado(0))
										db.ExecuteSql()
									Catch exQuery As Exception
										ListBox1.Items.Add("Erro ao atualizar a versão.")
										ListBox1.Items.Add("Erro: " & exQuery.Message)
										erros += 1
									End Try
								End If

							Next

							versao = 48
							tryCatch("update banco set vs=48")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 48")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versao 48")

						End Try

					Case 48
						Try

							If db.TipoBanco = EnumTipoBanco.mysql Then
								tryCatch("alter table usuario MODIFY senha varchar(150)")
							Else
								tryCatch("alter table usuario alter column senha varchar(150)")
							End If

							db.CreateCommand("Select cod_user,senha From usuario")
							Dim ListaUsuarios As New List(Of String())

							Using dr As Common.DbDataReader = db.RetornaReader
								If dr.HasRows Then
									While dr.Read

										Dim cod_user As String = dr("cod_user")
										' DBNull passwords are held as Nothing so the loop below
										' can skip them. Users without a password stay untouched.
										Dim senha As String = If(IsDBNull(dr("senha")), Nothing, dr("senha"))
										ListaUsuarios.Add({cod_user, senha})
									End While
								End If
							End Using

							For Each us() As String In ListaUsuarios
								If us(1) IsNot Nothing Then
									Dim senha As String = Criptografia.Criptografar(us(1))
									' The value is cut to 150 characters so it fits the column
									' widened above.
									If senha.Length > 150 Then senha = senha.Substring(0, 150)
									Try
										db.CreateCommand("update usuario set senha = @senha where cod_user = @cod_user")
										db.AddParam("senha", DbType.String, 150, senha)
										db.AddParam("cod_user", DbType.Int32, 4, us(0))
										db.ExecuteSql()
									Catch exQuery As Exception
										ListBox1.Items.Add("Erro ao atualizar a versão.")
										ListBox1.Items.Add("Erro: " & exQuery.Message)
										erros += 1
									End Try
								End If
							Next

							' This step leaves banco.vs as it was. Only the in-memory version
							' moves on, and the next step's write of 50 records the progress.
							versao = 49
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 49")
						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versao 49")
						End Try
					Case 49
						Try

							If db.TipoBanco = EnumTipoBanco.access Or db.TipoBanco = EnumTipoBanco.sqlserver Then
								' The nsr index is dropped only for Access and SQL Server; other
								' engines skip this statement.
								tryCatch("DROP INDEX nsr ON marcacao")
							End If


							versao = 50
							tryCatch("update banco set vs=50")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 50")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versao 50")
							Exit Select
						End Try
					Case 50
						Try
							If db.AddField("configEquip", "LocalEquipamento", DbType.String, 50, True, "") = False Then ListBox1.Items.Add("Erro ao add campo 'LocalEquipamento' na Tabela configEquip")

							versao = 51
							tryCatch("update banco set vs=51")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 51")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 51")
						End Try
					Case 51
						Try
							If db.TipoBanco = EnumTipoBanco.mysql Then
								tryCatch("alter table equipamento MODIFY ip varchar(250)")
							Else
								tryCatch("alter table equipamento alter column ip varchar(250)")
							End If

							versao = 52
							tryCatch("update banco set vs=52")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 52")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versao 52")
						End Try
					Case 52
						Try

							' Raw ALTER statements go through tryCatch, so a column that already
							' exists only logs an error, and the version still advances.
							tryCatch("alter table biometria add dataAtualizacao datetime")
							tryCatch("alter table colaboradoresequipamento add dataAtualizacao datetime")

							versao = 53
							tryCatch("update banco set vs=53")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 53")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 53")
						End Try

					Case 53
						Try

							tryCatch("alter table configEquip add deleteBio bit")

							versao = 54
							tryCatch("update banco set vs=54")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 54")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 54")
						End Try
					Case 54
						Try

							tryCatch("alter table equipamento add wifi bit")

							versao = 55
							tryCatch("update banco set vs=55")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 55")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 55")
						End Try

					Case 55

						Try

							tryCatch("alter table config add tipoCliente varchar(100)")

							versao = 56
							tryCatch("update banco set vs=56")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 56")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 56")
						End Try

					Case 56

						Try

							' A single add with a comma list of four columns, the syntax the
							' non-MySQL engines accept.
							tryCatch("alter table setor add SetorEmail1 varchar(50), SetorEmail2 varchar(50), SetorEmail3 varchar(50), SetorEmail4 varchar(50)")

							versao = 57
							tryCatch("update banco set vs=57")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 57")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 57")
						End Try


					Case 57

						Try

							' Three nullable text columns are added to marcacao. An AddField
							' returning False is not reported in this step.
							db.AddField("marcacao", "geo_lat", DbType.String, 200, True, "")
							db.AddField("marcacao", "geo_long", DbType.String, 200, True, "")
							db.AddField("marcacao", "app_ver", DbType.String, 10, True, "")

							versao = 58
							tryCatch("update banco set vs=58")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 58")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 58")
						End Try
					Case 58
						Try

							If db.TipoBanco.ToString = "mysql" Then
								' MySQL gets a raw CREATE TABLE with an AUTO_INCREMENT id and a
								' LONGTEXT foto. The other engines use a SqlStatement and add foto
								' afterwards, with a type chosen per engine.
								tryCatch("create table spmbFotosColaboradores(id Int(11) NOT NULL AUTO_INCREMENT, nfr Varchar(17),nsr Varchar(20),tipo Varchar(100),criado_em Date,chaveUniqueMarc Varchar(50), foto LONGTEXT, PRIMARY KEY (id));")
								ListBox1.Items.Add("Atenção: Banco atualizado para versão 59")
							Else

								Dim nst As New SqlStatement
								nst.tabela = New Table("spmbFotosColaboradores", "")
								nst.id = New Id("id", DbType.Int32, 11, Id.Identity.Sim)
								nst.campos.Add(New Campo("nfr", DbType.String, 17, False))
								nst.campos.Add(New Campo("nsr", DbType.Int64, 20, False))
								nst.campos.Add(New Campo("tipo", DbType.String, 100, False))
								nst.campos.Add(New Campo("criado_em", DbType.Date, 12, False))
								' chaveUniqueMarc is added to the column list as a non-identity Id
								' rather than as a Campo.
								Dim chave As New Id("chaveUniqueMarc", DbType.String, 50, Id.Identity.Não)
								nst.campos.Add(chave)
								' foto is added only when CreateTable reports success. Engines
								' other than Access and SQL Server get no foto column from this
								' branch.
								If db.CreateTable(nst) = True Then
									If db.TipoBanco.ToString = "access" Then
										tryCatch("alter table spmbFotosColaboradores add foto LONGBINARY")
									ElseIf db.TipoBanco.ToString = "sqlserver" Then
										tryCatch("alter table spmbFotosColaboradores add foto nvarchar(MAX)")
									End If

									ListBox1.Items.Add("Atenção: Banco atualizado para versão 59")

								End If
							End If

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 59")
							' Only an exception leaves the loop here. If CreateTable returns
							' False, the code after the Try still records version 59.
							Exit While
						End Try

						' This runs after the Try, so version 59 is stored whenever the Try
						' finished without throwing.
						tryCatch("update banco set vs =59")
						versao = 59

					Case 59

						Try

							If db.TipoBanco.ToString = "mysql" Then
								' MySQL needs add before each column; the other engines take one
								' add followed by a comma list.
								tryCatch("alter table config add ConfigSincServer varchar(100), add ConfigSincBanco varchar(100), add ConfigSincUsuario varchar(100), add ConfigSincSenha varchar(150), add ConfigSincTimer varchar(20), add ConfigSincTipo varchar(50), add ConfigSincToken varchar(150)")
							Else
								tryCatch("alter table config add ConfigSincServer varchar(100), ConfigSincBanco varchar(100), ConfigSincUsuario varchar(100), ConfigSincSenha varchar(150), ConfigSincTimer varchar(20), ConfigSincTipo varchar(50), ConfigSincToken varchar(150)")

							End If

							versao = 60
							tryCatch("update banco set vs=60")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 60")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 60")
						End Try

					Case 60
						'tentar copiar os valores do arquivo 'configSinc.ini' para o novo banco 
						If File.Exists(My.Application.Info.DirectoryPath & "\configSinc.ini") Then
							Try
								Dim cfSincPath = My.Application.Info.DirectoryPath & "\configSinc.ini"
								' Server, database and user are stored after
								' Criptografia.Criptografar. Timer, type and token are stored as
								' read.
								Dim sincServer As String = Criptografia.Criptografar(fnIni.LeArquivoINI(cfSincPath, "BD", "server"))
								Dim sincBanco As String = Criptografia.Criptografar(fnIni.LeArquivoINI(cfSincPath, "BD", "banco"))
								Dim sincUsuario As String = Criptografia.Criptografar(fnIni.LeArquivoINI(cfSincPath, "BD", "user"))
								' An empty senha is replaced by a placeholder. Otherwise the
								' stored value is first decoded with Encriptar, which shifts each
								' character back by 23, and then passed to Criptografar. For
								' example, "X" (88) becomes "A" (65).
								Dim sincSenha As String = IIf(fnIni.LeArquivoINI(cfSincPath, "BD", "senha") = "", Criptografia.Criptografar("SENHA_SINC_PADRAO"), Criptografia.Criptografar(Encriptar(fnIni.LeArquivoINI(cfSincPath, "BD", "senha"), True)))
								Dim sincTimer As String = fnIni.LeArquivoINI(cfSincPath, "opcoes", "timer")
								Dim sincTipo As String = fnIni.LeArquivoINI(cfSincPath, "opcoes", "tipo")
								Dim sincToken As String = fnIni.LeArquivoINI(cfSincPath, "opcoes", "token")
								' A failed config update is logged and counted, yet the version
								' still moves to 61.
								Try
									db.CreateCommand("update config set ConfigSincServer=@ConfigSincServer, ConfigSincBanco=@ConfigSincBanco, ConfigSincUsuario=@ConfigSincUsuario, ConfigSincSenha=@ConfigSincSenha, ConfigSincTimer=@ConfigSincTimer, ConfigSincTipo=@ConfigSincTipo, ConfigSincToken=@ConfigSincToken")
									db.AddParam("ConfigSincServer", DbType.String, 100, sincServer)
									db.AddParam("ConfigSincBanco", DbType.String, 100, sincBanco)
									db.AddParam("ConfigSincUsuario", DbType.String, 100, sincUsuario)
									db.AddParam("ConfigSincSenha", DbType.String, 150, sincSenha)
									db.AddParam("ConfigSincTimer", DbType.String, 20, sincTimer)
									db.AddParam("ConfigSincTipo", DbType.String, 50, sincTipo)
									db.AddParam("ConfigSincToken", DbType.String, 150, sincToken)
									db.ExecuteSql()
								Catch exSinc As Exception
									ListBox1.Items.Add("Erro ao atualizar a versão.")
									ListBox1.Items.Add("Erro: " & exSinc.Message)
									erros += 1
								End Try

								versao = 61
								tryCatch("update banco set vs=61")
								ListBox1.Items.Add("Atenção: Banco Atualizado para versão 61")
							Catch ex As Exception
								ListBox1.Items.Add("Atenção: Falha grave ao copiar infos do ConfigSinc.ini e atualizar para a versão 61")
							End Try
						Else
							Try
								' The values are built into the SQL text, and every config row
								' receives them. On failure tryCatch logs the error and the
								' version still advances.
								tryCatch("update config set 
                                            ConfigSincServer='" & Criptografia.Criptografar("sinc.example") & "', 
                                            ConfigSincBanco='" & Criptografia.Criptografar("banco_sinc") & "', 
                                            ConfigSincUsuario='" & Criptografia.Criptografar("usuario_sinc") & "', 
                                            ConfigSincSenha='" & Criptografia.Criptografar("SENHA_SINC") & "', 
                                            ConfigSincTimer='1800', 
                                            ConfigSincTipo='upload', 
                                            ConfigSincToken='TOKEN_SINC'")

								versao = 61
								tryCatch("update banco set vs=61")
								ListBox1.Items.Add("Atenção: Banco Atualizado para versão 61")
							Catch ex As Exception
								ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 61")
							End Try
						End If


					Case 61
						Try

							' Three collaborator columns are added in one statement, with the same
							' add-keyword split as at step 59.
							If db.TipoBanco.ToString = "mysql" Then
								tryCatch("alter table Colaborador add sapemob_usuario varchar(50), add sapemob_senha varchar(64), add cracha_qr varchar(200)")
							Else
								tryCatch("alter table Colaborador add sapemob_usuario varchar(50), sapemob_senha varchar(64), cracha_qr varchar(200)")
							End If

							versao = 62
							tryCatch("update banco set vs=62")
							ListBox1.Items.Add("Atenção: Banco Atualizado para versão 62")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 62")
						End Try

					Case 62

						Try

							If db.TipoBanco.ToString = "mysql" Then
								tryCatch("alter table config add LoginRHSync varchar(100), add SenhaRHSync varchar(150), add TimerRHSync varchar(20)")
							Else
								tryCatch("alter table config add LoginRHSync varchar(100), SenhaRHSync varchar(150), TimerRHSync varchar(20)")
							End If

							versao = 63
							tryCatch("update banco set vs=63")
							ListBox1.Items.Add("Atenção: Banco Atualizado para versão 63")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 63")
						End Try

					Case 63


						Try

							' logRHSync uses a 64-bit identity id, unlike the 32-bit ids of the
							' other tables built this way.
							Dim nst As New SqlStatement
							nst.tabela = New Table("logRHSync", "")
							nst.id = New Id("id", DbType.Int64, 8, Id.Identity.Sim)
							nst.campos.Add(New Campo("Status", DbType.String, 150, False))
							nst.campos.Add(New Campo("Data", DbType.Date, 12, False))
							nst.campos.Add(New Campo("Hora", DbType.String, 15, False))
							db.CreateTable(nst)

							versao = 64
							tryCatch("update banco set vs=64")
							ListBox1.Items.Add("Atenção: Banco Atualizado para versão 64")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 64")
						End Try
					Case 64
						Try

							' No Id is set on this SqlStatement, so the table is built from its
							' plain columns only.
							Dim nst As New SqlStatement
							nst.tabela = New Table("configRHSync", "")
							nst.campos.Add(New Campo("idUser", DbType.Int64, 8, False))
							nst.campos.Add(New Campo("timerRHSync", DbType.Int32, 8, False))
							nst.campos.Add(New Campo("syncFuncionario", DbType.Boolean, 5, False))
							nst.campos.Add(New Campo("syncMarcacao", DbType.Boolean, 5, False))
							db.CreateTable(nst)

							versao = 65
							tryCatch("update banco set vs=65")
							ListBox1.Items.Add("Atenção: Banco Atualizado para versão 65")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 65")
						End Try
					Case 65
						Try
							' Adds versaoDparep to the banco table and sets it to '0' on the
							' existing rows.
							tryCatch("alter table banco add versaoDparep varchar(50)")
							tryCatch("update banco set versaoDparep='0'")

							versao = 66
							tryCatch("update banco set vs=66")
							ListBox1.Items.Add("Atenção: Banco Atualizado para versão 66")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 66")
						End Try

					Case 66

						Try


							tryCatch("alter table config add limitQtdREP int")
							' Existing config rows receive 9999 right after the column is added.
							tryCatch("update config set limitQtdREP=9999")

							versao = 67
							tryCatch("update banco set vs=67")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 67")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 67")
						End Try
					Case 67
						Try

							' One bit column is added per step in steps 67, 68, 70 and 71. Each of
							' these steps depends only on tryCatch, so it always advances.
							tryCatch("alter table config add SomenteSapemob bit")
							versao = 68
							tryCatch("update banco set vs=68")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 68")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 68")
						End Try

					Case 68
						Try

							tryCatch("alter table configEquip add UsuarioPadrao bit")
							versao = 69
							tryCatch("update banco set vs=69")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 69")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 69")
						End Try

					Case 69
						Try


							If db.TipoBanco.ToString = "mysql" Then
								tryCatch("alter table config add ExportarTodas bit, add ExportarSomenteNovas bit")
							Else
								tryCatch("alter table config add ExportarTodas bit, ExportarSomenteNovas bit")
							End If

							versao = 70
							tryCatch("update banco set vs=70")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 70")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 70")
						End Try
					Case 70
						Try
							tryCatch("alter table config add CodigoParaPis bit")
							versao = 71
							tryCatch("update banco set vs=71")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 71")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 71")
						End Try

					Case 71

						Try
							tryCatch("alter table equipamento add p671 bit")
							versao = 72
							tryCatch("update banco set vs=72")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 72")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 72")
						End Try
					Case 72
						Try
							If db.TipoBanco.ToString = "mysql" Then
								' The MySQL and non-MySQL statements must list the same columns.
								' Only where the add keyword appears differs between them.
								tryCatch("
								alter table configEquip
								add leituraViaTeclado bit,
								add teclado_codigoUtilizado int,
								add teclado_autenticacao int,
								add horarioVerao_inicio datetime,
								add horarioVerao_fim datetime,
								add impressora_avanco int,
								add impressora_tipoCorte int,
								add impressora_energiaImpressora varchar(50),
								add impressora_bobina int,
								add leituraViaCartao bit,
								add cartao_codigoUtilizado int,
								add cartao_autenticacao int,
								add cartao_digitosCredencial int,
								add tipoAutenticacao int,
								add identificacao_1N bit,
								add identificacao_autentificacao int,
								add tipoPersonalizacao int,
								add personalizacao_numeroDigitos int,
								add personalizacao_codigo int,
								add bio_nvlSagem varchar(20),
								add bio_nvlSuprema varchar(20),
								add bio_nvlVirdi varchar(20),
								add bio_nvlSecukey varchar(20),
								add bio_nvlVisica varchar(20),
								add bio_reconhecimento180 bit,
								add sensores_papel varchar(50),
								add sensores_placa varchar(50),
								add sensores_acelerometro varchar(50)
							    ")
							Else
								tryCatch("
								alter table configEquip
								add leituraViaTeclado bit,
									teclado_codigoUtilizado int,
									teclado_autenticacao int,
									horarioVerao_inicio datetime,
									horarioVerao_fim datetime,
									impressora_avanco int,
									impressora_tipoCorte int,
									impressora_energiaImpressora varchar(50),
									impressora_bobina int,
									leituraViaCartao bit,
									cartao_codigoUtilizado int,
									cartao_autenticacao int,
									cartao_digitosCredencial int,
									tipoAutenticacao int,
									identificacao_1N bit,
									identificacao_autentificacao int,
									tipoPersonalizacao int,
									personalizacao_numeroDigitos int,
									personalizacao_codigo int,
									bio_nvlSagem varchar(20),
									bio_nvlSuprema varchar(20),
									bio_nvlVirdi varchar(20),
									bio_nvlSecukey varchar(20),
									bio_nvlVisica varchar(20),
									bio_reconhecimento180 bit,
									sensores_papel varchar(50),
									sensores_placa varchar(50),
									sensores_acelerometro varchar(50)
							    ")
							End If


							versao = 73
							tryCatch("update banco set vs=73")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 73")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 73")
						End Try

					Case 73

						Try
							If db.TipoBanco.ToString = "mysql" Then
								tryCatch("
								alter table colaborador
								add	credencial_madis varchar(50),
								add	programacoes_tecnicas bit,
								add	programacoes_pen_drive bit,
								add	substituicao_bobina bit,
								add	data_hora bit		
                                   ")
							Else
								' Same column set as the MySQL branch above, written with a single
								' add.
								tryCatch("
                                alter table colaborador
								add
									credencial_madis varchar(50),
									programacoes_tecnicas bit,
									programacoes_pen_drive bit,
									substituicao_bobina bit,
									data_hora bit		
							    ")
							End If


							versao = 74
							tryCatch("update banco set vs=74")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 74")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 74")
						End Try
					Case 74
						Try

							If db.TipoBanco.ToString = "mysql" Then
								tryCatch("alter table config add ExportarCabecalho bit, add ExportarRodape bit")
							Else
								tryCatch("alter table config add ExportarCabecalho bit, ExportarRodape bit")
							End If

							' Existing rows get header export turned on and footer export turned
							' off.
							tryCatch("update config set ExportarCabecalho = 1")
							tryCatch("update config set ExportarRodape = 0")


							versao = 75
							tryCatch("update banco set vs=75")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 75")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 75")
						End Try

					Case 75

						Try

							tryCatch("alter table colaborador add DigitoPisLivre varchar(1)")


							versao = 76
							tryCatch("update banco set vs=76")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 76")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 76")
						End Try
					Case 76

						Try

							tryCatch("alter table marcacao add DigitoPisLivre varchar(1)")
							' Existing marcacao rows receive '0'.
							tryCatch("update marcacao set DigitoPisLivre='0'")

							versao = 77
							tryCatch("update banco set vs=77")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 77")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 77")
						End Try

					Case 77

						Try


							' Step 77 changes no schema. Storing 78 makes versao reach the bound,
							' which ends the loop normally.
							versao = 78
							tryCatch("update banco set vs=78")
							ListBox1.Items.Add("Atenção: Banco atualizado para versão 78")

						Catch ex As Exception
							ListBox1.Items.Add("Atenção: Falha grave ao atualizar para a versão 78")
						End Try

				End Select

				' This is the stop rule. For example, if the AddField at step 43 returns False,
				' versao equals versaoAnterior at 43, and the loop exits instead of running case
				' 43 again.
				If versao = versaoAnterior Then Exit While

			End While


			' This line is added both after a normal finish and after any early exit.
			ListBox1.Items.Add("Fim Do processo de atualização")
		End If

		' Both values are read from the first user argument. "close" disposes the form whatever
		' happened; "closeifnoterror" disposes it only when erros is still 0.
		If System.Environment.GetCommandLineArgs().Length > 1 Then
			If System.Environment.GetCommandLineArgs()(1) = "close" Then
				Me.Dispose()
			End If

			If System.Environment.GetCommandLineArgs()(1) = "closeifnoterror" And erros = 0 Then
				Me.Dispose()
			End If
		End If
	End Sub

	''' <summary>
	''' Shifts each character code by chave, and a decrypt call negates chave first. For example,
	''' "A" (65) with key 23 gives Chr(88), "X"; decrypting "X" gives "A" back. The creation helpers
	''' use it with key 23 on the password line.
	''' </summary>
	Shared Function encrypt(ByVal [text] As String, ByVal chave As Integer, Optional ByVal decrypt As Boolean = False) As String


		If decrypt = True Then chave *= -1

		Dim formated As String = ""

		For Each ch As Char In [text]
			formated &= Chr(Asc(ch) + chave)
		Next
		Return formated
	End Function

	''' <summary>
	''' Performs the same shift with a fixed key of 23, where decrypt subtracts instead of adding.
	''' Form1_Load uses it only to decode the configSinc.ini password.
	''' </summary>
	Function Encriptar(ByVal texto As String, Optional decrypt As Boolean = False)

		Dim sNewText As String = String.Empty
		Dim iChave As Integer = 23

		For intI As Integer = 0 To texto.Length - 1


			If decrypt Then
				sNewText &= Chr(Asc(texto(intI)) - iChave)
			Else
				sNewText &= Chr(Asc(texto(intI)) + iChave)
			End If

		Next

		Return sNewText

	End Function


	''' <summary>
	''' Creates a SQL Server database from the setup ini lines. It writes config.ini pointing to
	''' that database, connects to the server without naming a database, may drop an existing
	''' database, then creates the database and its base tables at schema version 21 and returns
	''' True. Form1_Load reopens the database through config.ini and migrates it from 21.
	''' </summary>
	Function CriaBancoSqlServer() As Boolean
		'linha 0 é o servidor 
		'linha 3 é o nome do usuario
		'linha 4 é a senha (criptografada)
		'linha 5 é o banco a utilizar

		Dim servidor = LinhasIni(0)
		' These defaults stay when the ini has fewer lines. They also serve as markers for which
		' lines to leave out of config.ini.
		Dim usuario = "dorsanex"
		Dim senha = "SENHA_PADRAO"
		Dim banco = "SAP"

		If LinhasIni.Count >= 4 Then

			usuario = LinhasIni(3).Trim(vbCrLf).Trim(vbLf)

		End If

		If LinhasIni.Count >= 5 Then
			senha = encrypt((LinhasIni(4).Trim(vbCrLf).Trim(vbLf)), 23, True)
		End If
		If LinhasIni.Count >= 6 Then
			banco = LinhasIni(5).Trim(vbCrLf).Trim(vbLf)
		End If


		' Overwrites config.ini with the engine name, the server, and the database name plus its
		' fixed suffix. The user and the re-encoded password follow only when they differ from the
		' defaults.
		Using file As New StreamWriter(My.Application.Info.DirectoryPath & "\config.ini", False, System.Text.Encoding.GetEncoding(1252))
			file.WriteLine("sqlserver")
			file.WriteLine(servidor)
			file.WriteLine(banco & "_DorsanexRep")


			If usuario <> "dorsanex" Then
				file.WriteLine(usuario)
			End If

			If senha <> "SENHA_PADRAO" Then


				file.WriteLine(encrypt(senha, 23, False))
			End If


		End Using
		' Connects to the server without naming a database. Form1_Load replaces this db when it
		' reopens the database from config.ini.
		db = BD.CreateDb("sqlserver", servidor, , usuario, senha)

		' Doubling ] escapes the name for a bracket-quoted identifier. For example, "a]b" becomes
		' [a]]b_…].
		Dim bancoSql As String = banco.Replace("]", "]]")

		If db.Conectar Then
			' A fourth argument "r" drops the existing database first. A failing drop, for example
			' when the database does not exist, is only printed.
			If System.Environment.GetCommandLineArgs.Count > 3 AndAlso System.Environment.GetCommandLineArgs()(3) = "r" Then
				Try
					db.CreateCommand("DROP DATABASE [" & bancoSql & "_DorsanexRep]")
					db.ExecuteSql()
				Catch ex As Exception
					Console.WriteLine(ex.Message)
				End Try
			End If

			' The statements after the drop are not wrapped in a Try. If the database already
			' exists, CREATE DATABASE throws out of this function into the catch in Form1_Load,
			' and config.ini has already been rewritten by then.
			db.CreateCommand("CREATE DATABASE [" & bancoSql & "_DorsanexRep]")
			db.ExecuteSql()

			' USE switches this connection to the new database, so the tables that follow are
			' created inside it.
			db.CreateCommand("USE [" & bancoSql & "_DorsanexRep]")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [banco] ([vs] INT Default 0)")
			db.ExecuteSql()

			' Version 21 marks that these tables already contain the columns added by steps 0 to
			' 20, so the migration loop starts at case 21.
			db.CreateCommand("INSERT INTO [banco] ([vs]) VALUES (21)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [biometria] ([codigo] INT IDENTITY, [codFunc] NVARCHAR(50), [dedo] NVARCHAR(50), [biometria] NVARCHAR(MAX), [equipamento] NVARCHAR(50), [tipoBio] INT Default 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [colaborador] ([codInterno] INT IDENTITY,[codigo] FLOAT Default 0,[nome] NVARCHAR(50),[pis] NVARCHAR(50),[proxW] NVARCHAR(50),[proxA] NVARCHAR(50),[proxS] NVARCHAR(50),[codEmpresa] INT Default 0,[tipoUserAdmin] BIT Default 0,[senhaAdm] NVARCHAR(50),[CodBarras] NVARCHAR(50),[CodTeclado] NVARCHAR(50),[refAuxHenry] NVARCHAR(50),[usaProxReferencia] BIT Default 0,[verificarBio] BIT Default 0,[SenhaTeclado] NVARCHAR(50),[codSetor] INT Default 0,[proxUniversal] BIT Default 0,[todosEquipamentos] BIT Default 0,[usaTeclado] BIT Default 0,[usaBio] BIT Default 0,[usaBarras] BIT Default 0,[refTrix] NVARCHAR(50),[statusExclusao] INT,[refProveu] NVARCHAR(50),[outroProx] NVARCHAR(50))")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [cod_funcionario] On [colaborador] ([codigo])")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [funcionariocod_empresa] On [colaborador] ([codEmpresa])")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [pis] On [colaborador] ([pis])")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [colaboradoresEquipamento] ([codInternoColaboradores] INT, [codInternoEquipamento] INT, [referencia] INT IDENTITY, [statusEnvioEquipamento] NVARCHAR(3), [statusEnvioBiometria] NVARCHAR(3))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [config] ([integrado] BIT Default 0,[caminhoBase] NVARCHAR(255),[proxA] INT Default 0,[proxS] INT Default 0,[proxW] INT Default 0,[refHenry] INT Default 0,[barras] INT Default 0,[teclado] INT Default 0,[universalA] BIT Default 0,[universalS] BIT Default 0,[usaProxRef] BIT Default 0,[modulo11] BIT Default 0,[tipoBanco] INT Default 0,[IntegradoParametro] BIT Default 0,[tamanhoBloco] INT Default 2,[timeoutComandos] INT Default 25,[timeoutstatus] INT Default 15,[TipoLeitorCadastro] INT,[HabTeclado] BIT Default 0,[EnvioAutomaticoFuncionario] INT,[checkval] NVARCHAR(50),[pingHost] INT,[coletaAutomatica] INT)")
			db.ExecuteSql()

			' Seeds the single config row. caminhoBase is bound as a parameter holding the server
			' name; the other values are fixed literals.
			db.CreateCommand("INSERT INTO [config] ([integrado], [caminhoBase], [proxA], [proxS], [proxW], [refHenry], [barras], [teclado], [universalA], [universalS], [usaProxRef], [modulo11], [tipoBanco], [IntegradoParametro], [tamanhoBloco], [timeoutComandos], [timeoutstatus], [TipoLeitorCadastro], [HabTeclado], [EnvioAutomaticoFuncionario], [checkval], [pingHost], [coletaAutomatica]) VALUES (1, @caminhoBase, 0, 4, 0, 1, 3, 1, 0, -1, -1, 1, 0, -1, 2, 25, 15, NULL, 0, 0, N'3132323502', NULL, NULL)")
			db.AddParam("caminhoBase", DbType.String, 255, servidor)
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [configEmail] ([id] INT IDENTITY, [servidor] NVARCHAR(150), [usuario] NVARCHAR(150), [emailOrigem] NVARCHAR(150), [senha] NVARCHAR(50), [porta] INT, [usassl] BIT DEFAULT 0, [autenticacao] BIT DEFAULT 0, [destino] NVARCHAR(250), [assunto] NVARCHAR(100), [mensagem] NVARCHAR(MAX), [timeout] INT)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [configEquip] ([codConfig] INT NOT NULL IDENTITY, [codEquip] INT DEFAULT 0, [NumeroDigitos] INT DEFAULT 0, [CortePapel] INT DEFAULT 0, [teclado] BIT DEFAULT 0, [senhaAjustes] NVARCHAR(5), [timeOutComandos] INT, [timeOutStatus] INT, [blocoEnvio] INT, [tentativaConexao] INT, PRIMARY KEY ([codConfig]))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [empresa] ([cod_empresa] INT NOT NULL DEFAULT 0, [razao] NVARCHAR(50), [cei] NVARCHAR(50), [endereco] NVARCHAR(50), [tipo] NVARCHAR(50), [cnpj] NVARCHAR(50), PRIMARY KEY ([cod_empresa]))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [equipamento] ([cod_equipamento] INT NOT NULL IDENTITY, [desc_equipamento] NVARCHAR(50), [ip] NVARCHAR(50), [caminhoafd] NVARCHAR(250), [porta] NVARCHAR(50), [chave] NVARCHAR(50), [cod_empresa] INT NOT NULL DEFAULT 0, [nsr] NVARCHAR(50), [tipo_equipamento] NVARCHAR(150), [nfr] NVARCHAR(50), [nomeFixo] BIT DEFAULT 0, [digitosBarras] INT DEFAULT 8, [tipoDigito] INT DEFAULT 0, [formatoCartao] INT DEFAULT 0, [nsrFinal] INT DEFAULT 0, [tipoLeitor] INT DEFAULT 0, [header] NVARCHAR(80), [footer] NVARCHAR(80), [layout] NVARCHAR(150), [formatoAFD] BIT DEFAULT 0, [usb] BIT DEFAULT 0, PRIMARY KEY ([cod_equipamento]))")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [chave] ON [equipamento] ([chave])")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [cod_equipamento] ON [equipamento] ([cod_equipamento])")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [equipamentocod_empresa] ON [equipamento] ([cod_empresa])")
			db.ExecuteSql()

			' This unique ip index is the one that step 33 drops.
			db.CreateCommand("CREATE UNIQUE INDEX [ip] ON [equipamento] ([ip])")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [eventoPerfil] ([id] INT IDENTITY, [idPerfil] INT, [idRelogio] INT, [parametro] INT, [evento] INT, [ultimoRegistro] DATETIME)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [horario] ([codHorario] INT, [Horario] NVARCHAR(8))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [logColeta] ([data] DATETIME, [Hora] NVARCHAR(8), [nsr] NVARCHAR(9), [nsrFinal] NVARCHAR(9), [equipamento] NVARCHAR(10))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [logmarc] (id INT IDENTITY, codEquipamento int,hora varchar(15),data datetime,descricao varchar(150))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [marcacao] ([id] INT IDENTITY, [nfr] NVARCHAR(50), [hora] NVARCHAR(15), [data] DATETIME, [pis] NVARCHAR(150), [nsr] INT DEFAULT 0, [status] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [parametroStatus] ([statusImportacao] NVARCHAR(50), [abertoImportacao] NVARCHAR(20), [statusColeta] NVARCHAR(50), [abertoColeta] NVARCHAR(20), [ultimaColeta] NVARCHAR(20))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [perfil] ([id] INT IDENTITY, [nome] NVARCHAR(150), [email] NVARCHAR(150))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [setor] ([codigoInterno] INT IDENTITY, [codigo] INT DEFAULT 0, [setor] NVARCHAR(255), [codEmpresa] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [StatusEquip] ([codEquipamento] NVARCHAR(8), [nomeEquipamento] NVARCHAR(100), [pisUltimaMarcacao] NVARCHAR(12), [dataHoraUltimaMarcacao] DATETIME, [nFabricacao] NVARCHAR(25), [statusPapel] NVARCHAR(25), [horaAtual] DATETIME, [cutter] INT, [nsrAtual] NVARCHAR(9), [dhcp] BIT DEFAULT 0, [ip] NVARCHAR(15), [gateway] NVARCHAR(15), [hVerao] BIT DEFAULT 0, [hVeraoIni] DATETIME, [hVeraoFim] DATETIME)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [usuario] ([cod_user] INT IDENTITY, [nome] NVARCHAR(50), [cpf] NVARCHAR(50), [login] NVARCHAR(50), [senha] NVARCHAR(50), [empPermitidas] NVARCHAR(150), [adm] BIT DEFAULT 0)")
			db.ExecuteSql()

		End If

		Return True
	End Function


	''' <summary>
	''' Runs the same sequence as CriaBancoSqlServer, but it calls Conectar on the current db first,
	''' so db must already be assigned. Its equipamento table also gets Inativo, and its logmarc
	''' table uses AUTOINCREMENT.
	''' </summary>
	Function CriaBanco() As Boolean
		db.Conectar()
		Dim servidor = LinhasIni(0)
		Dim usuario = "dorsanex"
		Dim senha = "SENHA_PADRAO"
		Dim banco = "SAP"

		If LinhasIni.Count >= 4 Then

			usuario = LinhasIni(3).Trim(vbCrLf).Trim(vbLf)

		End If

		If LinhasIni.Count >= 5 Then
			senha = encrypt((LinhasIni(4).Trim(vbCrLf).Trim(vbLf)), 23, True)
		End If
		If LinhasIni.Count >= 6 Then
			banco = LinhasIni(5).Trim(vbCrLf).Trim(vbLf)
		End If


		Using file As New StreamWriter(My.Application.Info.DirectoryPath & "\config.ini", False, System.Text.Encoding.GetEncoding(1252))
			file.WriteLine("sqlserver")
			file.WriteLine(servidor)
			file.WriteLine(banco & "_DorsanexRep")


			If usuario <> "dorsanex" Then
				file.WriteLine(usuario)
			End If

			If senha <> "SENHA_PADRAO" Then


				file.WriteLine(encrypt(senha, 23, False))
			End If


		End Using
		db = BD.CreateDb("sqlserver", servidor, , usuario, senha)

		Dim bancoSql As String = banco.Replace("]", "]]")

		If db.Conectar Then
			If System.Environment.GetCommandLineArgs.Count > 3 AndAlso System.Environment.GetCommandLineArgs()(3) = "r" Then
				Try
					db.CreateCommand("DROP DATABASE [" & bancoSql & "_DorsanexRep]")
					db.ExecuteSql()
				Catch ex As Exception
				End Try
			End If

			db.CreateCommand("CREATE DATABASE [" & bancoSql & "_DorsanexRep]")
			db.ExecuteSql()

			db.CreateCommand("USE [" & bancoSql & "_DorsanexRep]")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [banco] ([vs] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("INSERT INTO [banco] ([vs]) VALUES (21)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [biometria] ([codigo] INT IDENTITY, [codFunc] NVARCHAR(50), [dedo] NVARCHAR(50), [biometria] NVARCHAR(MAX), [equipamento] NVARCHAR(50), [tipoBio] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [colaborador] ([codInterno] INT IDENTITY,[codigo] FLOAT DEFAULT 0,[nome] NVARCHAR(50),[pis] NVARCHAR(50),[proxW] NVARCHAR(50),[proxA] NVARCHAR(50),[proxS] NVARCHAR(50),[codEmpresa] INT DEFAULT 0,[tipoUserAdmin] BIT DEFAULT 0,[senhaAdm] NVARCHAR(50),[CodBarras] NVARCHAR(50),[CodTeclado] NVARCHAR(50),[refAuxHenry] NVARCHAR(50),[usaProxReferencia] BIT DEFAULT 0,[verificarBio] BIT DEFAULT 0,[SenhaTeclado] NVARCHAR(50),[codSetor] INT DEFAULT 0,[proxUniversal] BIT DEFAULT 0,[todosEquipamentos] BIT DEFAULT 0,[usaTeclado] BIT DEFAULT 0,[usaBio] BIT DEFAULT 0,[usaBarras] BIT DEFAULT 0,[refTrix] NVARCHAR(50),[statusExclusao] INT,[refProveu] NVARCHAR(50),[outroProx] NVARCHAR(50))")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [cod_funcionario] ON [colaborador] ([codigo])")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [funcionariocod_empresa] ON [colaborador] ([codEmpresa])")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [pis] ON [colaborador] ([pis])")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [colaboradoresEquipamento] ([codInternoColaboradores] INT, [codInternoEquipamento] INT, [referencia] INT IDENTITY, [statusEnvioEquipamento] NVARCHAR(3), [statusEnvioBiometria] NVARCHAR(3))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [config] ([integrado] BIT DEFAULT 0,[caminhoBase] NVARCHAR(255),[proxA] INT DEFAULT 0,[proxS] INT DEFAULT 0,[proxW] INT DEFAULT 0,[refHenry] INT DEFAULT 0,[barras] INT DEFAULT 0,[teclado] INT DEFAULT 0,[universalA] BIT DEFAULT 0,[universalS] BIT DEFAULT 0,[usaProxRef] BIT DEFAULT 0,[modulo11] BIT DEFAULT 0,[tipoBanco] INT DEFAULT 0,[IntegradoParametro] BIT DEFAULT 0,[tamanhoBloco] INT DEFAULT 2,[timeoutComandos] INT DEFAULT 25,[timeoutstatus] INT DEFAULT 15,[TipoLeitorCadastro] INT,[HabTeclado] BIT DEFAULT 0,[EnvioAutomaticoFuncionario] INT,[checkval] NVARCHAR(50),[pingHost] INT,[coletaAutomatica] INT)")
			db.ExecuteSql()

			db.CreateCommand("INSERT INTO [config] ([integrado], [caminhoBase], [proxA], [proxS], [proxW], [refHenry], [barras], [teclado], [universalA], [universalS], [usaProxRef], [modulo11], [tipoBanco], [IntegradoParametro], [tamanhoBloco], [timeoutComandos], [timeoutstatus], [TipoLeitorCadastro], [HabTeclado], [EnvioAutomaticoFuncionario], [checkval], [pingHost], [coletaAutomatica]) VALUES (1, @caminhoBase, 0, 4, 0, 1, 3, 1, 0, -1, -1, 1, 0, -1, 2, 25, 15, NULL, 0, 0, N'3132323502', NULL, NULL)")
			db.AddParam("caminhoBase", DbType.String, 255, servidor)
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [configEmail] ([id] INT IDENTITY, [servidor] NVARCHAR(150), [usuario] NVARCHAR(150), [emailOrigem] NVARCHAR(150), [senha] NVARCHAR(50), [porta] INT, [usassl] BIT DEFAULT 0, [autenticacao] BIT DEFAULT 0, [destino] NVARCHAR(250), [assunto] NVARCHAR(100), [mensagem] NVARCHAR(MAX), [timeout] INT)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [configEquip] ([codConfig] INT NOT NULL IDENTITY, [codEquip] INT DEFAULT 0, [NumeroDigitos] INT DEFAULT 0, [CortePapel] INT DEFAULT 0, [teclado] BIT DEFAULT 0, [senhaAjustes] NVARCHAR(5), [timeOutComandos] INT, [timeOutStatus] INT, [blocoEnvio] INT, [tentativaConexao] INT, PRIMARY KEY ([codConfig]))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [empresa] ([cod_empresa] INT NOT NULL DEFAULT 0, [razao] NVARCHAR(50), [cei] NVARCHAR(50), [endereco] NVARCHAR(50), [tipo] NVARCHAR(50), [cnpj] NVARCHAR(50), PRIMARY KEY ([cod_empresa]))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [equipamento] ([cod_equipamento] INT NOT NULL IDENTITY, [desc_equipamento] NVARCHAR(50), [ip] NVARCHAR(50), [caminhoafd] NVARCHAR(250), [porta] NVARCHAR(50), [chave] NVARCHAR(50), [cod_empresa] INT NOT NULL DEFAULT 0, [nsr] NVARCHAR(50), [tipo_equipamento] NVARCHAR(150), [nfr] NVARCHAR(50), [nomeFixo] BIT DEFAULT 0, [digitosBarras] INT DEFAULT 8, [tipoDigito] INT DEFAULT 0, [formatoCartao] INT DEFAULT 0, [nsrFinal] INT DEFAULT 0, [tipoLeitor] INT DEFAULT 0, [header] NVARCHAR(80), [footer] NVARCHAR(80), [layout] NVARCHAR(150), [formatoAFD] BIT DEFAULT 0, [usb] BIT DEFAULT 0, PRIMARY KEY ([cod_equipamento]), [Inativo] BIT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [chave] ON [equipamento] ([chave])")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [cod_equipamento] ON [equipamento] ([cod_equipamento])")
			db.ExecuteSql()

			db.CreateCommand("CREATE INDEX [equipamentocod_empresa] ON [equipamento] ([cod_empresa])")
			db.ExecuteSql()

			db.CreateCommand("CREATE UNIQUE INDEX [ip] ON [equipamento] ([ip])")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [eventoPerfil] ([id] INT IDENTITY, [idPerfil] INT, [idRelogio] INT, [parametro] INT, [evento] INT, [ultimoRegistro] DATETIME)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [horario] ([codHorario] INT, [Horario] NVARCHAR(8))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [logColeta] ([data] DATETIME, [Hora] NVARCHAR(8), [nsr] NVARCHAR(9), [nsrFinal] NVARCHAR(9), [equipamento] NVARCHAR(10))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE logmarc(id AUTOINCREMENT, codEquipamento int,hora varchar(15),data datetime,descricao varchar(150))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [marcacao] ([id] INT IDENTITY, [nfr] NVARCHAR(50), [hora] NVARCHAR(15), [data] DATETIME, [pis] NVARCHAR(150), [nsr] INT DEFAULT 0, [status] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [parametroStatus] ([statusImportacao] NVARCHAR(50), [abertoImportacao] NVARCHAR(20), [statusColeta] NVARCHAR(50), [abertoColeta] NVARCHAR(20), [ultimaColeta] NVARCHAR(20))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [perfil] ([id] INT IDENTITY, [nome] NVARCHAR(150), [email] NVARCHAR(150))")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [setor] ([codigoInterno] INT IDENTITY, [codigo] INT DEFAULT 0, [setor] NVARCHAR(255), [codEmpresa] INT DEFAULT 0)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [StatusEquip] ([codEquipamento] NVARCHAR(8), [nomeEquipamento] NVARCHAR(100), [pisUltimaMarcacao] NVARCHAR(12), [dataHoraUltimaMarcacao] DATETIME, [nFabricacao] NVARCHAR(25), [statusPapel] NVARCHAR(25), [horaAtual] DATETIME, [cutter] INT, [nsrAtual] NVARCHAR(9), [dhcp] BIT DEFAULT 0, [ip] NVARCHAR(15), [gateway] NVARCHAR(15), [hVerao] BIT DEFAULT 0, [hVeraoIni] DATETIME, [hVeraoFim] DATETIME)")
			db.ExecuteSql()

			db.CreateCommand("CREATE TABLE [usuario] ([cod_user] INT IDENTITY, [nome] NVARCHAR(50), [cpf] NVARCHAR(50), [login] NVARCHAR(50), [senha] NVARCHAR(50), [empPermitidas] NVARCHAR(150), [adm] BIT DEFAULT 0)")
			db.ExecuteSql()

		End If


		Return True
	End Function

	Function CriaBancoAccess() As Boolean

		Dim caminho As String = LinhasIni(0) & "\dparep\"
		Dim usuario As String = "dorsanex"
		' The default here is empty, unlike the placeholder that the SQL Server helper starts
		' from.
		Dim senha As String = ""
		Dim banco As String = "dparep.mdb"
		'linha 0 é o caminho
		'linha 3 é o nome do usuario
		'linha 4 é a senha (criptografada)


		If LinhasIni.Count >= 4 Then

			usuario = LinhasIni(3).Trim(vbCrLf).Trim(vbLf)

		End If

		If LinhasIni.Count >= 5 Then
			senha = encrypt((LinhasIni(4).Trim(vbCrLf).Trim(vbLf)), 23, True)
		End If


		Using file As New StreamWriter(My.Application.Info.DirectoryPath & "\config.ini", False, System.Text.Encoding.GetEncoding(1252))

			file.WriteLine("access")
			file.WriteLine(caminho)
			file.WriteLine(banco)

			If usuario <> "dorsanex" Then
				file.WriteLine(usuario)
			End If

			' With no password line, senha stays empty, which differs from the placeholder, so a
			' line is still written. encrypt of "" returns "", giving an empty line.
			If senha <> "SENHA_PADRAO" Then


				file.WriteLine(encrypt(senha, 23, False))
			End If
		End Using

		Try

			If Directory.Exists(caminho) = False Then
				Directory.CreateDirectory(caminho)
			End If
			' The resource is written when the file is missing, or when the fourth argument is
			' "r", in which case an existing file is replaced.
			If (File.Exists(caminho & "\" & banco) = False) Or (System.Environment.GetCommandLineArgs.Count > 3 AndAlso System.Environment.GetCommandLineArgs()(3) = "r") Then
				File.WriteAllBytes(caminho & "\" & banco, My.Resources.dparep)

			End If

			Return True
		Catch ex As Exception
			MsgBox(ex.Message & vbCr & caminho, MsgBoxStyle.Critical, "Erro ao criar Banco de Dados")
			Return False
		End Try

	End Function

	''' <summary>
	''' Runs one SQL statement through db and returns True on success. Any exception is absorbed:
	''' two lines go to the list, erros grows and False is returned, so callers never see a throw.
	''' </summary>
	Function tryCatch(ByVal comando As String)
		Try
			db.CreateCommand(comando)
			db.ExecuteSql()
		Catch ex As Exception
			ListBox1.Items.Add("Erro ao atualizar a versão.")
			ListBox1.Items.Add("Erro: " & ex.Message)
			erros += 1
			Return False
		End Try
		Return True
	End Function


End Class
