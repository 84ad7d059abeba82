''' <summary>
''' Starts as the engine does: a D2DFactory's device and that device's context.
''' </summary>
Public MustInherit Class ContextTest
	''' <summary>
	''' Field initializers run in declaration order, so m_Device exists before m_Context is created
	''' from it, and each test instance gets its own pair.
	''' </summary>
	Protected ReadOnly m_Device As D3D11Device = New D2DFactory(New GraphicsRational(25, 1)).CreateDevice()
	Protected ReadOnly m_Context As D3D11Context = m_Device.CreateContext()

	''' <summary>
	''' The defaults give an 8 x 4 BGRA premultiplied target. With Quality 4, the tests expect 4
	''' samples in its multisample partner.
	''' </summary>
	Protected Function CreateTarget(Optional width As Integer = 8, Optional height As Integer = 4, Optional format As GraphicsPixelFormat = GraphicsPixelFormat.BGRA, Optional alpha As GraphicsAlphaType = GraphicsAlphaType.Premultiplied) As D3D11RenderTarget
		Return m_Context.CreateRenderTarget(New GraphicsRenderTargetProperties With {.Size = New GraphicsSize(width, height), .PixelFormat = format, .AlphaType = alpha, .Quality = 4})
	End Function

	''' <summary>
	''' Tests read and write pixels through this array of the stub texture behind the target's
	''' surface.
	''' </summary>
	Protected Shared Function Texels(rt As GraphicsRenderTarget) As Color4()
		Return DirectCast(rt.Surface, D3D11Surface).Texture.Texels
	End Function
End Class
