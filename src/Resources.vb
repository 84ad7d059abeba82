Namespace My.Resources
	''' <summary>
	''' The HLSL source of the context's two shaders, embedded from texturevs.hlsl and textureps.hlsl.
	''' </summary>
	Friend Module Resources
		Friend ReadOnly Property texturevs As String
			Get
				Return Read("texturevs.hlsl")
			End Get
		End Property

		Friend ReadOnly Property textureps As String
			Get
				Return Read("textureps.hlsl")
			End Get
		End Property

		Private Function Read(name As String) As String
			Using reader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("D2DEngine." & name))
				Return reader.ReadToEnd()
			End Using
		End Function
	End Module
End Namespace
