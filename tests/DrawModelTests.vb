''' <summary>
''' Tests DrawModel by inspecting the stub device state it leaves behind. Draw fills a
''' GraphicsModelProperties with fixed defaults (a quad buffer, a 100 x 50 size at (20, 10) and
''' opacity 0.5), lets a test alter it through a callback, then composes a target and draws. It
''' returns the device's last recorded draw. Corners and PixelBuffer map the vertex and pixel
''' constant buffers and read back what the latest draw uploaded, so they must follow a Draw call.
''' The tests cover bound resources, geometry after pan, zoom and aspect ratio, blend state and
''' shader settings, sampler wrap, crop feather, stencil masking and culling.
''' </summary>
Public Class DrawModelTests
	Inherits ContextTest

	' A quad spanning -1..1, vertices of position, texcoord and normal, two clockwise triangles.
	Private Shared ReadOnly s_Vertices As Single() = {-1, 1, 0, 0, 0, 0, 0, -1, 1, 1, 0, 1, 0, 0, 0, -1, -1, -1, 0, 0, 1, 0, 0, -1, 1, -1, 0, 1, 1, 0, 0, -1}
	''' <summary>
	''' Six indices over four vertices, with triangles top-left, top-right, bottom-left and then
	''' bottom-left, top-right, bottom-right; the first test expects an IndexCount of 6.
	''' </summary>
	Private Shared ReadOnly s_Indices As Integer() = {0, 1, 2, 2, 1, 3}

	''' <summary>
	''' Composes a 200 x 100 target and draws a 100 x 50 quad at (20, 10) with opacity 0.5 into it.
	''' </summary>
	Private Function Draw(Optional change As Action(Of GraphicsModelProperties) = Nothing, Optional target As D3D11RenderTarget = Nothing, Optional source As GraphicsAlphaType = GraphicsAlphaType.Premultiplied, Optional cullBack As Boolean = True) As (IndexCount As Integer, Target As RenderTargetView, DepthStencilState As DepthStencilState)
		' Each call builds a fresh source target with the requested alpha type and a fresh vertex
		' buffer carrying cullBack.
		Dim props As New GraphicsModelProperties With {
			.Surface = CreateTarget(alpha:=source).Surface,
			.Transform = New GraphicsTransformProperties(m_Device),
			.Buffer = New D3D11VertexBuffer(m_Device, s_Vertices, s_Indices, PrimitiveTopology.TriangleList, cullBack),
			.Location = New GraphicsVector(20, 10, 0),
			.Dimensions = New GraphicsVector(100, 50, 0),
			.Opacity = 0.5F}
		' The callback runs after the defaults are set, so a test overrides only what it needs.
		' Without a target, a new 200 x 100 one is composed.
		change?.Invoke(props)
		m_Context.BeginCompose(If(target, CreateTarget(200, 100)))
		m_Context.DrawModel(props)
		' Only the latest draw is returned; a conceal draw records Nothing as its Target.
		Return m_Device.Context.Draws.Last()
	End Function

	Private Function Map(b As SlimDX.Direct3D11.Buffer) As DataStream
		Return m_Device.Context.MapSubresource(b, MapMode.Read, MapFlags.None).Data
	End Function

	''' <summary>
	''' Settings, crop and cropfeather, as the pixel shader gets them.
	''' </summary>
	Private Function PixelBuffer() As Vector4()
		' Three Vector4 values are read in sequence from the pixel constant buffer. In the first,
		' X follows opacity or masking, Y is 1 for a straight target, Z is 1 for a straight
		' source, and W is 1 for Replace_Destination.
		Dim stream = Map(m_Device.Context.PixelShader.GetConstantBuffers(0, 1)(0))
		Return {stream.Read(Of Vector4)(), stream.Read(Of Vector4)(), stream.Read(Of Vector4)()}
	End Function

	''' <summary>
	''' The quad's left, top, right and bottom in pixels of the 200 x 100 viewport, through the
	''' uploaded world, view and projection.
	''' </summary>
	Private Function Corners() As Double()
		Dim stream = Map(m_Device.Context.VertexShader.GetConstantBuffers(0, 1)(0))
		Dim m = Matrix.Identity
		' Three matrices are read in upload order, each transposed back and multiplied left to
		' right, so a row vector passes through them in that order.
		For i = 1 To 3
			m = Matrix.Multiply(m, Matrix.Transpose(stream.Read(Of Matrix)()))
		Next
		' TransformCoordinate divides by W, so the perspective case yields screen-space
		' coordinates too.
		Dim tl = Vector3.TransformCoordinate(New Vector3(-1, 1, 0), m), br = Vector3.TransformCoordinate(New Vector3(1, -1, 0), m)
		' Maps -1..1 to 0..200 across and flips y onto 0..100. For example, tl.X = -0.8 gives left
		' 20 and tl.Y = 0.8 gives top 10. Rounding to 3 places absorbs float error.
		Return {(tl.X + 1) * 100, (1 - tl.Y) * 50, (br.X + 1) * 100, (1 - br.Y) * 50}.Select(Function(v) Math.Round(v, 3)).ToArray()
	End Function

	<Fact>
	Public Sub DrawModelDrawsTexturedModelIntoComposedTarget()
		Dim target = CreateTarget(200, 100)
		Dim source As D3D11Surface = Nothing
		Dim buffer As D3D11VertexBuffer = Nothing
		' The callback captures the surface and buffer Draw created, so the bindings can be
		' checked against them.
		Dim draw = Me.Draw(Sub(p)
							   source = p.Surface
							   buffer = p.Buffer
						   End Sub, target)
		Dim ia = m_Device.Context.InputAssembler, index As SlimDX.Direct3D11.Buffer = Nothing, indexFormat As Format
		' GetIndexBuffer fills index and indexFormat by reference; 32-bit indices are expected.
		ia.GetIndexBuffer(index, indexFormat, 0)
		Assert.Equal(6, draw.IndexCount)
		Assert.Same(DirectCast(target.MultiSampleRenderTarget.Surface, D3D11Surface).RenderView, draw.Target)
		Assert.Same(source.ShaderView, m_Device.Context.PixelShader.GetShaderResources(0, 1)(0))
		Assert.Equal(PrimitiveTopology.TriangleList, ia.PrimitiveTopology)
		Assert.Equal(buffer.Binding, ia.GetVertexBuffers(0, 1)(0))
		Assert.Equal((buffer.Index, Format.R32_UInt), (index, indexFormat))
	End Sub

	<Theory>
	<InlineData(GraphicsPerspective.Orthographic, 0, 0, 1, 20, 10, 120, 60)>
	<InlineData(GraphicsPerspective.Perspective, 10, 5, 2, -80, -40, 120, 60)>
	Public Sub ModelCoversItsPixelsAfterPanAndZoom(perspective As GraphicsPerspective, panX As Single, panY As Single, zoom As Single, left As Double, top As Double, right As Double, bottom As Double)
		Dim target = CreateTarget(200, 100)
		target.SetPanZoom(New GraphicsVector(panX, panY, zoom))
		Draw(Sub(p) p.Perspective = perspective, target)
		Assert.Equal({left, top, right, bottom}, Corners())
	End Sub

	<Fact>
	Public Sub AspectRatioReplacesViewportsUntilItChangesBack()
		' With AspectRatio 1, the quad spans 200 x 50 px around the same centre x of 70. The next
		' Draw leaves AspectRatio unset and gets 100 x 50 again.
		Draw(Sub(p) p.AspectRatio = 1)
		Assert.Equal({-30.0, 10, 170, 60}, Corners())
		Draw()
		Assert.Equal({20.0, 10, 120, 60}, Corners())
	End Sub

	<Theory>
	<InlineData(GraphicsAlphaType.Premultiplied, GraphicsAlphaType.Premultiplied, GraphicsCompositingMode.Normal, True, BlendOption.InverseSourceAlpha, 0, 0, 0)>
	<InlineData(GraphicsAlphaType.Straight, GraphicsAlphaType.Straight, GraphicsCompositingMode.Normal, True, BlendOption.Zero, 1, 1, 0)>
	<InlineData(GraphicsAlphaType.Premultiplied, GraphicsAlphaType.Straight, GraphicsCompositingMode.Replace_Destination, False, BlendOption.Zero, 0, 1, 1)>
	<InlineData(GraphicsAlphaType.Straight, GraphicsAlphaType.Premultiplied, GraphicsCompositingMode.Additive, True, BlendOption.One, 1, 0, 0)>
	Public Sub BlendAndSettingsFollowAlphaTypesAndMode(targetAlpha As GraphicsAlphaType, sourceAlpha As GraphicsAlphaType, mode As GraphicsCompositingMode, blendEnable As Boolean, destinationBlend As BlendOption, targetStraight As Single, sourceStraight As Single, replace As Single)
		' Premultiplied to premultiplied Normal blends with InverseSourceAlpha, a straight target
		' uses Zero, Additive uses One, and Replace_Destination turns blending off.
		Draw(Sub(p) p.CompositingMode = mode, CreateTarget(200, 100, alpha:=targetAlpha), sourceAlpha)
		Dim blend = m_Device.Context.OutputMerger.BlendState.Description.RenderTargets(0)
		Assert.Equal((blendEnable, destinationBlend), (blend.BlendEnable, blend.DestinationBlend))
		Assert.Equal(New Vector4(0.5F, targetStraight, sourceStraight, replace), PixelBuffer()(0))
	End Sub

	<Theory>
	<InlineData(GraphicsWrap.None, TextureAddressMode.Clamp)>
	<InlineData(GraphicsWrap.Mirror, TextureAddressMode.Mirror)>
	<InlineData(GraphicsWrap.Repeat, TextureAddressMode.Wrap)>
	Public Sub WrapPicksSampler(wrap As GraphicsWrap, expected As TextureAddressMode)
		Draw(Sub(p) p.Wrap = wrap)
		' None maps to Clamp, Mirror to Mirror and Repeat to Wrap; only AddressU is checked.
		Assert.Equal(expected, m_Device.Context.PixelShader.GetSamplers(0, 1)(0).Description.AddressU)
	End Sub

	<Fact>
	Public Sub CropAndFeatherFillPixelBuffer()
		Draw()
		' With no crop, the range is the whole texture (0, 0, 1, 1) and the feather is all zero.
		Assert.Equal({New Vector4(0, 0, 1, 1), Vector4.Zero}, PixelBuffer().Skip(1))
		' Feather 10, 5, 60, 10 px on 100 x 50; the right one, 0.6, is capped at the crop edge 0.5.
		Draw(Sub(p) p.Crop = New GraphicsCrop With {.Range = New GraphicsCropEdges(0.1F, 0.2F, 0.5F, 0.8F), .Feather = New GraphicsCropEdges(10, 5, 60, 10)})
		' Feathers are divided by the quad's pixel size: 10/100 = 0.1, 5/50 = 0.1 and 10/50 = 0.2.
		Assert.Equal({New Vector4(0.1F, 0.2F, 0.5F, 0.8F), New Vector4(0.1F, 0.1F, 0.5F, 0.2F)}, PixelBuffer().Skip(1))
	End Sub

	<Fact>
	Public Sub ConcealWritesStencilAloneAndRevealReadsIt()
		Dim target = CreateTarget(200, 100)
		Dim om = m_Device.Context.OutputMerger
		' Conceal draws with no render target and increments the stencil on pass, and settings X
		' becomes 1 instead of the 0.5 opacity. Afterwards the composed target's view is bound
		' again and stenciling is off.
		Dim conceal = Draw(Sub(p) p.MaskMode = GraphicsMaskMode.Conceal, target)
		Assert.Null(conceal.Target)
		Assert.Equal(StencilOperation.IncrementAndClamp, conceal.DepthStencilState.Description.FrontFace.PassOperation)
		Assert.Equal(1, PixelBuffer()(0).X)
		Assert.Same(DirectCast(target.MultiSampleRenderTarget.Surface, D3D11Surface).RenderView, om.GetRenderTargets(1)(0))
		Assert.False(om.DepthStencilState.Description.IsStencilEnabled)
		' Reveal passes only where the stencil differs from its reference, and X goes back to the
		' opacity of 0.5.
		Dim reveal = Draw(Sub(p) p.MaskMode = GraphicsMaskMode.Reveal)
		Assert.Equal(Comparison.NotEqual, reveal.DepthStencilState.Description.FrontFace.Comparison)
		Assert.Equal(0.5F, PixelBuffer()(0).X)
	End Sub

	<Theory>
	<InlineData(True, CullMode.Back)>
	<InlineData(False, CullMode.None)>
	Public Sub BufferCullBackPicksRasterizerState(cullBack As Boolean, expected As CullMode)
		' The cullBack flag given to D3D11VertexBuffer picks CullMode Back when True and None when
		' False.
		Draw(cullBack:=cullBack)
		Assert.Equal(expected, m_Device.Context.Rasterizer.State.Description.CullMode)
	End Sub
End Class
