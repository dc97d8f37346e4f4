Imports System.IO
Imports System.Text

Namespace Global.Model

	Public Class fnIni

		'Valor de chave na [secao] do arquivo INI; "" quando não há
		Public Shared Function LeArquivoINI(ByVal arquivo As String, ByVal secao As String, ByVal chave As String) As String
			' Lines before the first [section] count as section "", and a key matches only inside
			' the requested section; both names compare case-insensitively.
			Dim secaoAtual As String = ""
			For Each linha As String In File.ReadAllLines(arquivo, Encoding.Default)
				linha = linha.Trim
				If linha.StartsWith("[") AndAlso linha.EndsWith("]") Then
					secaoAtual = linha.Substring(1, linha.Length - 2).Trim
				ElseIf secaoAtual.Equals(secao, StringComparison.OrdinalIgnoreCase) AndAlso linha.Contains("=") Then
					' Split only at the first =, so values may hold = themselves; the first
					' matching line wins.
					Dim partes As String() = linha.Split(New Char() {"="c}, 2)
					If partes(0).Trim.Equals(chave, StringComparison.OrdinalIgnoreCase) Then Return partes(1).Trim
				End If
			Next
			Return ""
		End Function

	End Class

End Namespace
