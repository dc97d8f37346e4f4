Namespace Global.BdAdapter

	'Tela de boas-vindas de BD.CreateDbByIni: pede a conexão do primeiro uso
	Public Class FormBemVindo
		Inherits Form

		''' <summary>
		''' Friend so CreateDbByIni can read each Text after the dialog closes; cboTipo keeps the
		''' default editable style, so a typed type name is accepted too.
		''' </summary>
		Friend cboTipo As New ComboBox
		Friend txtServidor As New TextBox
		Friend txtBanco As New TextBox
		Friend txtUsuario As New TextBox
		Friend txtSenha As New TextBox With {.UseSystemPasswordChar = True}

		Public Sub New(ByVal mensagem As String)
			' Two columns: each AdicionaCampo call puts its label in the left cell and the field
			' in the right cell of the next row.
			Dim painel As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill, .Padding = New Padding(5)}
			Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
			Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}

			cboTipo.Items.AddRange(New Object() {"access", "sqlserver", "mysql"})
			painel.Controls.Add(New Label With {.Text = mensagem, .AutoSize = True}, 0, 0)
			' The message spans both columns of row 0, so the field rows start at row 1.
			painel.SetColumnSpan(painel.GetControlFromPosition(0, 0), 2)
			AdicionaCampo(painel, "Tipo", cboTipo)
			AdicionaCampo(painel, "Servidor ou pasta", txtServidor)
			AdicionaCampo(painel, "Banco ou arquivo", txtBanco)
			AdicionaCampo(painel, "Usuário", txtUsuario)
			AdicionaCampo(painel, "Senha", txtSenha)
			painel.Controls.Add(btnOk)
			painel.Controls.Add(btnCancelar)

			Text = mensagem
			AutoSize = True
			AutoSizeMode = AutoSizeMode.GrowAndShrink
			FormBorderStyle = FormBorderStyle.FixedDialog
			StartPosition = FormStartPosition.CenterScreen
			' Enter triggers OK and Escape triggers Cancel; each button's DialogResult closes the
			' form with the value CreateDbByIni checks.
			AcceptButton = btnOk
			CancelButton = btnCancelar
			Controls.Add(painel)
		End Sub

		Private Sub AdicionaCampo(ByVal painel As TableLayoutPanel, ByVal rotulo As String, ByVal campo As Control)
			campo.Width = 200
			painel.Controls.Add(New Label With {.Text = rotulo, .AutoSize = True})
			painel.Controls.Add(campo)
		End Sub

	End Class

End Namespace
