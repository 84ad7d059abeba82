''' <summary>
''' Direct3D 11 device on a hardware driver, or on WARP when asked. It creates the context, the
''' surfaces and the transform resources, and compiles the context's shaders.
''' </summary>
Public Class D3D11Device
	Inherits GraphicsDevice
	Public ReadOnly Property Device As Device
	Public ReadOnly Property Context As DeviceContext

	Public Sub New(fps As GraphicsRational, warp As Boolean)
		MyBase.New(fps)
		Device = New Device(If(warp, DriverType.Warp, DriverType.Hardware), DeviceCreationFlags.None)
		Context = Device.ImmediateContext
	End Sub

	''' <summary>
	''' The shader's Tag holds its bytecode, which the caller reads and disposes.
	''' </summary>
	Public Function CompileVertexShader(source As String, entryPoint As String) As VertexShader
		Dim code = ShaderBytecode.Compile(source, entryPoint, "vs_4_0", ShaderFlags.None, EffectFlags.None)
		Return New VertexShader(Device, code) With {.Tag = code}
	End Function

	Public Function CompilePixelShader(source As String, entryPoint As String) As PixelShader
		Dim code = ShaderBytecode.Compile(source, entryPoint, "ps_4_0", ShaderFlags.None, EffectFlags.None)
		Return New PixelShader(Device, code) With {.Tag = code}
	End Function

	Public Function CreateSurfaceInternal(props As GraphicsSurfaceProperties, proxy As Boolean) As GraphicsSurface
		Return New D3D11Surface(Me, props, proxy)
	End Function

	Public Overrides Function CreateContext() As GraphicsContext
		Return New D3D11Context(Me)
	End Function

	Public Overrides Function CreateResource(props As GraphicsResourceProperties) As Object
		Return New D3D11Transform(DirectCast(props, GraphicsTransformProperties))
	End Function
End Class
