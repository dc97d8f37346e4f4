Namespace Global.BdAdapter.MapObjects

	'Descrição de uma tabela para BD.CreateTable
	Public Class SqlStatement
		Public tabela As Table
		Public id As Id
		Public campos As New List(Of Campo)
	End Class

	Public Class Table
		Public nome As String
		Public esquema As String

		Public Sub New(ByVal nome As String, ByVal esquema As String)
			Me.nome = nome
			Me.esquema = esquema
		End Sub
	End Class

	'Com naoNulo False a coluna aceita NULL, como nas tabelas que CriaBancoSqlServer cria
	Public Class Campo
		Public nome As String
		Public tipo As DbType
		Public tamanho As Integer
		Public naoNulo As Boolean

		Public Sub New(ByVal nome As String, ByVal tipo As DbType, ByVal tamanho As Integer, ByVal naoNulo As Boolean)
			Me.nome = nome
			Me.tipo = tipo
			Me.tamanho = tamanho
			Me.naoNulo = naoNulo
		End Sub
	End Class

	'Chave primária da tabela; com Identity.Sim o banco numera sozinho
	Public Class Id
		Inherits Campo

		Public Enum Identity
			Sim
			Não
		End Enum

		Public identidade As Identity

		Public Sub New(ByVal nome As String, ByVal tipo As DbType, ByVal tamanho As Integer, ByVal identidade As Identity)
			MyBase.New(nome, tipo, tamanho, False)
			Me.identidade = identidade
		End Sub
	End Class

End Namespace
