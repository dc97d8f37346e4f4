Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Encryption

	Public Class Criptografia

		'Chave e vetor fixos: o mesmo texto dá sempre o mesmo valor, que se compara com o gravado (ex.: usuario.senha)
		Private Shared ReadOnly Chave As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("atualizaBanco.Criptografia.Chave"))
		Private Shared ReadOnly Vetor As Byte() = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("atualizaBanco.Criptografia.Vetor"))

		'AES (CBC, PKCS7) em Base64: 50 caracteres dão 88
		Public Shared Function Criptografar(ByVal texto As String) As String
			Dim dados As Byte() = Encoding.UTF8.GetBytes(texto)
			Using cifra As Aes = Aes.Create()
				Using cifrador As ICryptoTransform = cifra.CreateEncryptor(Chave, Vetor)
					Return Convert.ToBase64String(cifrador.TransformFinalBlock(dados, 0, dados.Length))
				End Using
			End Using
		End Function

	End Class

End Namespace
