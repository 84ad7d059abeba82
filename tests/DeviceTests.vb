''' <summary>
''' Checks the factory and context against the SlimDX stub by inspecting pipeline state after each
''' call. A plain factory yields a hardware device, and a subclass that answers UseWarp with True
''' yields a WARP device. A context binds its shaders, states, sampler and constant buffer at setup
''' and disposes them when it is disposed. A render target is a single-sample proxy with a
''' multisample partner: BeginCompose binds the partner's view, and EndCompose resolves into the
''' proxy. The remaining tests cover viewport fallback, the A8 storage format, surface clear and
''' copy operations, and HLSL compile failure.
''' </summary>
Public Class DeviceTests
	Inherits ContextTest

	Private Class WarpFactory
		Inherits D2DFactory
		Public Sub New()
			MyBase.New(New GraphicsRational(25, 1))
		End Sub
		Protected Overrides Function UseWarp() As Boolean
			Return True
		End Function
	End Class

	<Fact>
	Public Sub FactoryCreatesHardwareDevice()
		Dim device = New D2DFactory(New GraphicsRational(25, 1)).CreateDevice()
		Assert.IsType(Of D2D1Device)(device)
		Assert.Equal(DriverType.Hardware, DirectCast(device, D3D11Device).Device.DriverType)
	End Sub

	<Fact>
	Public Sub FactoryThatUsesWarpCreatesWarpDevice()
		Assert.Equal(DriverType.Warp, DirectCast(New WarpFactory().CreateDevice(), D3D11Device).Device.DriverType)
	End Sub

	<Fact>
	Public Sub ContextIsSetUpAndDisposesWhatItRegistered()
		Dim dc = m_Device.Context
		' Collects each object the context bound at setup, including the Tag object hung on the
		' pixel shader, the first sampler and the first vertex constant buffer.
		Dim registered As ComObject() = {dc.PixelShader.Get(), dc.PixelShader.Get().Tag, dc.VertexShader.Get(), dc.InputAssembler.InputLayout,
			dc.OutputMerger.BlendState, dc.OutputMerger.DepthStencilState, dc.Rasterizer.State, dc.PixelShader.GetSamplers(0, 1)(0), dc.VertexShader.GetConstantBuffers(0, 1)(0)}
		Assert.All(registered, Sub(o) Assert.False(o.Disposed))
		' Disposing the context, not the device, must dispose every collected object.
		m_Context.Dispose()
		Assert.All(registered, Sub(o) Assert.True(o.Disposed))
	End Sub

	<Fact>
	Public Sub RenderTargetIsSingleSampleProxyWithMultiSamplePartner()
		Dim rt = CreateTarget()
		Dim partner = rt.MultiSampleRenderTarget
		' Only rt is a proxy, with 1 sample, while the partner carries the 4 samples and a D24S8
		' depth view.
		Assert.True(rt.Proxy)
		Assert.False(partner.Proxy)
		Assert.Equal(1, DirectCast(rt.Surface, D3D11Surface).Texture.Description.SampleDescription.Count)
		Assert.Equal(4, DirectCast(partner.Surface, D3D11Surface).Texture.Description.SampleDescription.Count)
		Assert.Equal(Format.D24_UNorm_S8_UInt, DirectCast(partner.DepthView.Resource, Texture2D).Description.Format)
	End Sub

	<Fact>
	Public Sub ComposeResolvesBackgroundIntoTarget()
		Dim rt = CreateTarget()
		rt.BackgroundColor = New ColorF(1, 0.5F, 0.25F, 1)
		m_Context.BeginCompose(rt)
		' Between BeginCompose and EndCompose, output goes to the partner's multisample view, not
		' to rt.
		Assert.Same(DirectCast(rt.MultiSampleRenderTarget.Surface, D3D11Surface).RenderView, m_Device.Context.OutputMerger.GetRenderTargets(1)(0))
		m_Context.EndCompose()
		' Only after EndCompose is rt filled: all 32 texels hold the background colour.
		Assert.All(Texels(rt), Sub(t) Assert.Equal(New Color4 With {.Red = 1, .Green = 0.5F, .Blue = 0.25F, .Alpha = 1}, t))
	End Sub

	<Theory>
	<InlineData(0, 0, 8, 4)>
	<InlineData(6, 2, 6, 2)>
	Public Sub ViewportIsViewPortSizeOrWholeSurface(width As Integer, height As Integer, expectedWidth As Single, expectedHeight As Single)
		Dim rt = CreateTarget()
		rt.ViewPortSize = New GraphicsSize(width, height)
		m_Context.BeginCompose(rt)
		Dim vp = m_Device.Context.Rasterizer.GetViewports()(0)
		Assert.Equal((expectedWidth, expectedHeight), (vp.Width, vp.Height))
	End Sub

	<Fact>
	Public Sub A8TargetIsResolvedInItsOwnFormat()
		Dim rt = CreateTarget(format:=GraphicsPixelFormat.A8)
		' A8 is stored as R16G16B16A16_UNorm, and the background's alpha of 0.5 survives the
		' resolve.
		Assert.Equal(Format.R16G16B16A16_UNorm, DirectCast(rt.Surface, D3D11Surface).Texture.Description.Format)
		rt.BackgroundColor = New ColorF(0, 0, 0, 0.5F)
		m_Context.BeginCompose(rt)
		m_Context.EndCompose()
		Assert.Equal(0.5F, Texels(rt)(0).Alpha)
	End Sub

	<Fact>
	Public Sub SurfacesAreClearedCopiedAndResolved()
		Dim a = CreateTarget(), b = CreateTarget(), corner = CreateTarget(2, 2)
		m_Context.Clear(a.Surface, New ColorF(0, 1, 0, 1))
		m_Context.CopySurface(a.Surface, b.Surface)
		Assert.All(Texels(b), Sub(t) Assert.Equal(1, t.Green))
		' Each of a's 32 texels gets Red equal to its row-major index, so texel (x, y) holds 8y +
		' x.
		For i = 0 To 31
			Texels(a)(i).Red = i
		Next
		' The 2 x 2 region comes from a's top-left corner: row 0 gives 0 and 1, row 1 gives 8 and
		' 9.
		m_Context.CopySurfaceRegion(a.Surface, corner.Surface)
		Assert.Equal({0F, 1, 8, 9}, Texels(corner).Select(Function(t) t.Red))
		m_Context.CopyRenderTarget(a, b.Surface)
		' b is compared with a only after Flush.
		m_Context.Flush()
		Assert.Equal(Texels(a), Texels(b))
	End Sub

	<Fact>
	Public Sub ShaderThatFailsToCompileThrows()
		' The source uses an undeclared identifier, so compilation fails and CompilePixelShader
		' must raise CompilationException.
		Assert.Throws(Of CompilationException)(Function() m_Device.CompilePixelShader("float4 main() : SV_TARGET { return missing; }", "main"))
	End Sub
End Class
