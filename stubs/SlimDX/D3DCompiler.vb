' Stand-in for SlimDX.D3DCompiler: compiles HLSL through glslangValidator (Debian's glslang-tools).
Namespace D3DCompiler
	Public Enum ShaderFlags
		None
	End Enum

	Public Enum EffectFlags
		None
	End Enum

	Public Class ShaderBytecode
		Inherits ComObject

		Public Shared Function Compile(shaderSource As String, entryPoint As String, profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags) As ShaderBytecode
			Dim source = IO.Path.GetTempFileName(), output = source & ".spv"
			Try
				IO.File.WriteAllText(source, shaderSource)
				Dim info As New ProcessStartInfo("glslangValidator", {"-D", "-S", If(profile.StartsWith("ps"), "frag", "vert"), "-e", entryPoint, "-V", "-o", output, source})
				info.RedirectStandardOutput = True
				Using p = Process.Start(info)
					Dim log = p.StandardOutput.ReadToEnd()
					p.WaitForExit()
					If p.ExitCode <> 0 OrElse log.Contains("Entry point not found") Then Throw New CompilationException(log)
				End Using
				' The compiled output is deleted and an empty ShaderBytecode is returned, whereas
				' SlimDX's result holds the bytecode.
				Return New ShaderBytecode()
			Finally
				IO.File.Delete(source)
				IO.File.Delete(output)
			End Try
		End Function
	End Class
End Namespace
