''' <summary>
''' A render target with its depth-stencil view. A proxy is drawn through MultiSampleRenderTarget,
''' which EndCompose resolves back into the proxy's surface.
''' </summary>
Public Class D3D11RenderTarget
	Inherits GraphicsRenderTarget
	Public ReadOnly Property Proxy As Boolean
	Public ReadOnly Property AlphaType As GraphicsAlphaType
	Public ReadOnly Property DepthView As DepthStencilView
	Public ReadOnly Property MultiSampleRenderTarget As D3D11RenderTarget

	Public Sub New(d As D3D11Device, s As D3D11Surface, quality As Integer, alphaType As GraphicsAlphaType, proxy As Boolean)
		MyBase.New(s)
		Me.Proxy = proxy
		Me.AlphaType = alphaType
		Dim desc = s.Texture.Description
		desc.Format = Format.D24_UNorm_S8_UInt
		desc.BindFlags = BindFlags.DepthStencil
		DepthView = New DepthStencilView(d.Device, New Texture2D(d.Device, desc))
		If proxy Then
			MultiSampleRenderTarget = New D3D11RenderTarget(d, d.CreateSurfaceInternal(s.Properties, False), quality, alphaType, False)
		End If
	End Sub
End Class
