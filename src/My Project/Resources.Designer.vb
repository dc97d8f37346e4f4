Namespace My.Resources

	'Recursos do projeto: dparep é o banco Access vazio que CriaBancoAccess grava em disco.
	Friend Module Resources

		Private resourceMan As Global.System.Resources.ResourceManager

		Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				If resourceMan Is Nothing Then
					resourceMan = New Global.System.Resources.ResourceManager("atualizaBanco.Resources", GetType(Resources).Assembly)
				End If
				Return resourceMan
			End Get
		End Property

		Friend ReadOnly Property dparep() As Byte()
			Get
				Return CType(ResourceManager.GetObject("dparep"), Byte())
			End Get
		End Property

	End Module

End Namespace
