''' <summary>
''' A texture bound as render target and shader resource. A8 surfaces use R16G16B16A16_UNorm, the
''' format CopyRenderTarget resolves them in; a proxy has one sample, others props.Quality.
''' </summary>
Public Class D3D11Surface
	Inherits GraphicsSurface
	Public ReadOnly Property Texture As Texture2D
	Public ReadOnly Property RenderView As RenderTargetView
	Public ReadOnly Property ShaderView As ShaderResourceView
	Public ReadOnly Property AlphaType As GraphicsAlphaType

	Public Sub New(d As D3D11Device, props As GraphicsSurfaceProperties, proxy As Boolean)
		MyBase.New(props)
		AlphaType = props.AlphaType
		Dim desc As New Texture2DDescription()
		desc.Width = props.Size.Width
		desc.Height = props.Size.Height
		desc.MipLevels = 1
		desc.ArraySize = 1
		desc.Format = If(props.PixelFormat = GraphicsPixelFormat.A8, Format.R16G16B16A16_UNorm, Format.B8G8R8A8_UNorm)
		desc.SampleDescription = New SampleDescription(If(proxy, 1, props.Quality), 0)
		desc.Usage = ResourceUsage.Default
		desc.BindFlags = BindFlags.RenderTarget Or BindFlags.ShaderResource
		Texture = New Texture2D(d.Device, desc)
		RenderView = New RenderTargetView(d.Device, Texture)
		ShaderView = New ShaderResourceView(d.Device, Texture)
	End Sub
End Class
