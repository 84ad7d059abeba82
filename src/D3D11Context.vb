' Renders textured models into a multisampled or direct render target through Direct3D 11 via
' SlimDX. The constructor builds the fixed pipeline objects once: constant buffers, depth-stencil,
' rasterizer, shader, sampler, input layout and blend states. Each is registered with AddDisp.
' BeginCompose must run before DrawModel, because it sets m_RenderTarget and m_TargetViewport,
' which DrawModel reads. DrawModel picks sampler, blend, stencil and rasterizer state for each
' draw and uploads the pixel settings and matrices before an indexed draw. EndCompose resolves the
' multisample target into the proxy's surface when composing to a proxy.
Imports GraphicsEngine
Imports SlimDX
Imports SlimDX.D3DCompiler
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports System.Runtime.InteropServices 'marshal namespace
Imports System.IO
Imports GraphicsEngine.BasicGraphics
Imports System.Drawing

Public Class D3D11Context
	Inherits GraphicsContext
	Private m_Context As DeviceContext


	''' <summary>
	''' UploadMatrix writes this structure whole into m_MatrixBuffer, and its marshalled size of
	''' three 64-byte matrices (192 bytes) sizes that buffer.
	''' </summary>
	Private Structure MatrixBufferType
		Public World As Matrix
		Public View As Matrix
		Public Projection As Matrix
	End Structure

	''' <summary>
	''' Holds transposed projection and view for the cached aspect ratio, so DrawModel rebuilds them
	''' only when the aspect changes.
	''' </summary>
	Private m_Matrix As MatrixBufferType
	''' <summary>
	''' Still 0 when the constructor calls SetupMatrices, so the first DrawModel with a real aspect
	''' ratio rebuilds the projection.
	''' </summary>
	Private m_MatrixAspectRatio As Single
	Private m_MatrixBuffer As SlimDX.Direct3D11.Buffer
	Private m_PixelBuffer As SlimDX.Direct3D11.Buffer
	''' <summary>
	''' True from BeginCompose until EndCompose.
	''' </summary>
	Protected m_Composing As Boolean = False
	''' <summary>
	''' Set in BeginCompose; DrawModel divides positions by its width and height to reach normalized
	''' coordinates.
	''' </summary>
	Private m_TargetViewport As Viewport
	Private m_CullBack As RasterizerState
	Private m_CullNone As RasterizerState

	Private m_PS As PixelShader
	Private m_VS As VertexShader

	Private m_RenderTarget As D3D11RenderTarget
	''' <summary>
	''' Non-Nothing only while composing to a proxy target; EndCompose resolves into its surface,
	''' then clears it.
	''' </summary>
	Private m_ProxyRenderTarget As D3D11RenderTarget

	Private m_BlendStatePremultiplied As BlendState
	Private m_BlendStateReplace As BlendState
	Private m_BlendStateStraight As BlendState
	Private m_BlendStateAdditive As BlendState

	Private m_DepthStencilDefault As DepthStencilState
	Private m_DepthStencilWrite As DepthStencilState
	Private m_DepthStencilRead As DepthStencilState

	''' <summary>
	''' Full 0..1 crop range, used when a draw has no crop.
	''' </summary>
	Dim m_DefaultCrop As Vector4 = New Vector4(0, 0, 1, 1)

	Dim m_WrapSampler As SamplerState
	Dim m_ClampSampler As SamplerState
	Dim m_MirrorSampler As SamplerState
	Dim m_Event As Query

	''' <summary>
	''' Order matters: SetupMatrices creates m_MatrixBuffer before UploadMatrix maps it, and
	''' SetupShaders must precede SetInputLayout, which reads the bytecode from m_VS.Tag.
	''' </summary>
	Public Sub New(d As D3D11Device)
		MyBase.New(d)
		m_Context = d.Context

		SetupMatrices()
		UploadMatrix(m_Matrix)
		SetupPixelBuffer()

		SetupDepthStencilState()
		SetupRasterizerState()
		SetupShaders()
		SetInputLayout()
		SetupBlendState()

		Dim detail As New QueryDescription()
		detail.Flags = QueryFlags.None
		detail.Type = QueryType.Event

		m_Event = New Query(d.Device, detail)
		AddDisp(m_Event)
	End Sub

	''' <summary>
	''' Compiles both shaders from resources and binds them once for the context's lifetime; each
	''' shader's Tag is also disposed and, for the vertex shader, cast to ShaderBytecode in
	''' SetInputLayout. The three samplers share one description and differ only in addressing mode.
	''' </summary>
	Private Sub SetupShaders()
		Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
		m_VS = d.CompileVertexShader(My.Resources.texturevs, "TextureVertexShader")
		m_PS = d.CompilePixelShader(My.Resources.textureps, "TexturePixelShader")

		m_Context.PixelShader.Set(m_PS)
		m_Context.VertexShader.Set(m_VS)

		AddDisp(m_PS)
		AddDisp(m_VS)

		AddDisp(DirectCast(m_PS.Tag, IDisposable))
		AddDisp(DirectCast(m_VS.Tag, IDisposable))

		Dim samp As New SamplerDescription()
		samp.Filter = SlimDX.Direct3D11.Filter.MinMagMipLinear
		samp.AddressU = TextureAddressMode.Wrap
		samp.AddressV = TextureAddressMode.Wrap
		samp.AddressW = TextureAddressMode.Wrap
		samp.MaximumAnisotropy = 1
		samp.ComparisonFunction = Comparison.Always
		' Allows every mip level to be sampled.
		samp.MaximumLod = Single.MaxValue
		m_WrapSampler = SamplerState.FromDescription(d.Device, samp)
		AddDisp(m_WrapSampler)

		samp.AddressU = TextureAddressMode.Clamp
		samp.AddressV = TextureAddressMode.Clamp
		samp.AddressW = TextureAddressMode.Clamp
		m_ClampSampler = SamplerState.FromDescription(d.Device, samp)
		AddDisp(m_ClampSampler)

		samp.AddressU = TextureAddressMode.Mirror
		samp.AddressV = TextureAddressMode.Mirror
		samp.AddressW = TextureAddressMode.Mirror
		m_MirrorSampler = SamplerState.FromDescription(d.Device, samp)
		AddDisp(m_MirrorSampler)

		' Clamp is the starting sampler, matching the GraphicsWrap.None case in DrawModel.
		m_Context.PixelShader.SetSampler(m_ClampSampler, 0)
	End Sub

	''' <summary>
	''' One description is mutated in turn, so each later state keeps any field not reset before it.
	''' </summary>
	Private Sub SetupBlendState()
		Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
		Dim desc As New BlendStateDescription()

		desc.IndependentBlendEnable = False
		' Premultiplied over: out = src + dst*(1-srcA); e.g. src (0.5,0,0,0.5) over dst (0,0,1,1)
		' gives (0.5,0,0.5,1).
		desc.RenderTargets(0).BlendEnable = True
		desc.RenderTargets(0).SourceBlend = BlendOption.One
		desc.RenderTargets(0).DestinationBlend = BlendOption.InverseSourceAlpha
		desc.RenderTargets(0).BlendOperation = BlendOperation.Add
		desc.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
		desc.RenderTargets(0).SourceBlendAlpha = BlendOption.One
		desc.RenderTargets(0).DestinationBlendAlpha = BlendOption.InverseSourceAlpha
		desc.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All

		m_BlendStatePremultiplied = BlendState.FromDescription(d.Device, desc)
		AddDisp(m_BlendStatePremultiplied)

		' One/Zero makes the output exactly the shader's color, replacing the target; DrawModel
		' selects this when the target holds straight alpha and tells the shader via
		' targetStraight=1.
		desc.RenderTargets(0).BlendEnable = True
		desc.RenderTargets(0).SourceBlend = BlendOption.One
		desc.RenderTargets(0).DestinationBlend = BlendOption.Zero
		desc.RenderTargets(0).BlendOperation = BlendOperation.Add
		desc.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
		desc.RenderTargets(0).SourceBlendAlpha = BlendOption.One
		desc.RenderTargets(0).DestinationBlendAlpha = BlendOption.Zero
		desc.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All

		m_BlendStateStraight = BlendState.FromDescription(d.Device, desc)
		AddDisp(m_BlendStateStraight)

		' Blending off yields the same result as One/Zero.
		desc.RenderTargets(0).BlendEnable = False
		m_BlendStateReplace = BlendState.FromDescription(d.Device, desc)
		AddDisp(m_BlendStateReplace)

		' Additive color: src + dst, e.g. 0.3 onto 0.4 gives 0.7; alpha still uses premultiplied
		' over.
		desc.RenderTargets(0).BlendEnable = True
		desc.RenderTargets(0).SourceBlend = BlendOption.One
		desc.RenderTargets(0).DestinationBlend = BlendOption.One
		desc.RenderTargets(0).BlendOperation = BlendOperation.Add
		desc.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
		desc.RenderTargets(0).SourceBlendAlpha = BlendOption.One
		desc.RenderTargets(0).DestinationBlendAlpha = BlendOption.InverseSourceAlpha
		desc.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All

		m_BlendStateAdditive = BlendState.FromDescription(d.Device, desc)
		AddDisp(m_BlendStateAdditive)

		' Stays bound until DrawModel picks a state for the draw.
		m_Context.OutputMerger.BlendState = m_BlendStatePremultiplied
	End Sub

	''' <summary>
	''' Describes a 32-byte vertex: float3 position at offset 0, float2 texcoord at 12 and float3
	''' normal at 20, with AppendAligned computing the later offsets.
	''' </summary>
	Private Sub SetInputLayout()
		Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
		Dim elements As InputElement() = New InputElement(2) {}

		'position
		elements(0) = New InputElement()
		elements(0).SemanticName = "POSITION"
		elements(0).SemanticIndex = 0
		elements(0).Format = Format.R32G32B32_Float
		elements(0).Classification = InputClassification.PerVertexData

		'texcoord
		elements(1) = New InputElement()
		elements(1).SemanticName = "TEXCOORD"
		elements(1).SemanticIndex = 0
		elements(1).Format = Format.R32G32_Float
		elements(1).Classification = InputClassification.PerVertexData
		elements(1).AlignedByteOffset = InputElement.AppendAligned

		'normal
		elements(2) = New InputElement()
		elements(2).SemanticName = "NORMAL"
		elements(2).SemanticIndex = 0
		elements(2).Format = Format.R32G32B32_Float
		elements(2).Classification = InputClassification.PerVertexData
		elements(2).AlignedByteOffset = InputElement.AppendAligned

		' The input layout is validated against this vertex shader signature.
		Dim sig As ShaderBytecode = DirectCast(m_VS.Tag, ShaderBytecode)

		Dim layout As New InputLayout(d.Device, sig, elements)
		AddDisp(layout)

		'want to do it here, cause its set ONCE now, its a waste to do it in setrender
		m_Context.InputAssembler.InputLayout = layout
		' DrawModel replaces this with each vertex buffer's own Type.
		m_Context.InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip
	End Sub


	''' <summary>
	''' Two states differing only in culling; clockwise triangles are front faces. DrawModel
	''' switches on the vertex buffer's CullBack flag, and no-cull is the start state.
	''' </summary>
	Private Sub SetupRasterizerState()
		Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
		Dim desc As New RasterizerStateDescription()
		desc.CullMode = SlimDX.Direct3D11.CullMode.Back
		desc.FillMode = SlimDX.Direct3D11.FillMode.Solid
		desc.IsDepthClipEnabled = True
		desc.IsScissorEnabled = False
		desc.IsMultisampleEnabled = True
		desc.IsFrontCounterclockwise = False

		m_CullBack = RasterizerState.FromDescription(d.Device, desc)
		desc.CullMode = SlimDX.Direct3D11.CullMode.None
		m_CullNone = RasterizerState.FromDescription(d.Device, desc)
		m_Context.Rasterizer.State = m_CullNone
		AddDisp(m_CullBack)
		AddDisp(m_CullNone)

	End Sub
	''' <summary>
	''' Builds three states from one description. Default: depth test LessEqual with writes and no
	''' stencil. Write: stencil on; front faces always pass and increment-and-clamp, depth failures
	''' zero the value. Read: front faces pass where the stencil compares NotEqual to the reference;
	''' with a reference of 0 that means where the mask pass left a nonzero value. Back faces never
	''' pass the stencil test in the stenciled states.
	''' </summary>
	Private Sub SetupDepthStencilState()
		Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)


		Dim dsodefault As New DepthStencilOperationDescription()
		Dim depthStencilDesc As New DepthStencilStateDescription()
		depthStencilDesc.IsDepthEnabled = True
		depthStencilDesc.DepthWriteMask = SlimDX.Direct3D11.DepthWriteMask.All
		depthStencilDesc.DepthComparison = Comparison.LessEqual
		depthStencilDesc.IsStencilEnabled = False
		' Masks cover all eight stencil bits.
		depthStencilDesc.StencilReadMask = &HFF
		depthStencilDesc.StencilWriteMask = &HFF

		dsodefault.FailOperation = StencilOperation.Keep
		dsodefault.DepthFailOperation = StencilOperation.Keep
		dsodefault.PassOperation = StencilOperation.Keep
		dsodefault.Comparison = Comparison.Always
		depthStencilDesc.FrontFace = dsodefault

		depthStencilDesc.BackFace = New DepthStencilOperationDescription() With {
			.FailOperation = StencilOperation.Keep,
			.DepthFailOperation = StencilOperation.Keep,
			.PassOperation = StencilOperation.Keep,
			.Comparison = Comparison.Never
		}


		' The default state is bound immediately, so depth testing is active from construction on.
		Dim state As DepthStencilState = DepthStencilState.FromDescription(d.Device, depthStencilDesc)
		AddDisp(state)
		m_Context.OutputMerger.DepthStencilState = state
		m_DepthStencilDefault = state

		' dsodefault is reused, so its Always comparison from above carries into the write state.
		dsodefault.FailOperation = StencilOperation.Zero
		dsodefault.DepthFailOperation = StencilOperation.Zero
		dsodefault.PassOperation = StencilOperation.IncrementAndClamp
		depthStencilDesc.IsStencilEnabled = True
		depthStencilDesc.FrontFace = dsodefault

		m_DepthStencilWrite = DepthStencilState.FromDescription(d.Device, depthStencilDesc)
		AddDisp(m_DepthStencilWrite)

		dsodefault.FailOperation = StencilOperation.Zero
		dsodefault.DepthFailOperation = StencilOperation.Zero
		dsodefault.PassOperation = StencilOperation.Keep
		dsodefault.Comparison = Comparison.NotEqual
		depthStencilDesc.FrontFace = dsodefault

		m_DepthStencilRead = DepthStencilState.FromDescription(d.Device, depthStencilDesc)
		AddDisp(m_DepthStencilRead)


	End Sub
	''' <summary>
	''' Three Vector4 values, 48 bytes, keep the constant buffer a multiple of 16 bytes as Direct3D
	''' 11 requires.
	''' </summary>
	Private Sub SetupPixelBuffer()

		Dim desc As New BufferDescription
		desc.Usage = ResourceUsage.Dynamic
		desc.SizeInBytes = Marshal.SizeOf(GetType(Vector4)) * 3
		desc.BindFlags = BindFlags.ConstantBuffer
		desc.CpuAccessFlags = CpuAccessFlags.Write

		m_PixelBuffer = New SlimDX.Direct3D11.Buffer(m_Context.Device, desc)
		AddDisp(m_PixelBuffer)
	End Sub

	''' <summary>
	''' WriteDiscard hands back a fresh region, so data for draws still in flight is not
	''' overwritten. The write order of settings, crop and feather fixes the buffer layout, and the
	''' buffer is rebound to pixel slot 0 on every call.
	''' </summary>
	Private Sub UpdatePixelBuffer(settings As Vector4, crop As Vector4, cropfeather As Vector4)
		Dim data As DataBox = m_Context.MapSubresource(m_PixelBuffer, MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None)
		data.Data.Write(settings)
		data.Data.Write(crop)
		data.Data.Write(cropfeather)
		m_Context.UnmapSubresource(m_PixelBuffer, 0)
		m_Context.PixelShader.SetConstantBuffer(m_PixelBuffer, 0)
	End Sub

	''' <summary>
	''' Computes projection and view from m_MatrixAspectRatio and creates the 192-byte dynamic
	''' buffer that UploadMatrix fills.
	''' </summary>
	Private Sub SetupMatrices()
		Dim degrees As Single = D3D11Helper.CreateProjectionDegrees(m_MatrixAspectRatio)
		Dim distance As Single = D3D11Helper.CreateProjectionDistance(degrees)

		m_Matrix.Projection = D3D11Helper.CreateProjectionMatrix(m_MatrixAspectRatio, degrees)
		m_Matrix.View = D3D11Helper.CreateViewMatrix(distance)
		m_Matrix.World = Matrix.Identity

		'the shader expects its matrices transposed

		m_Matrix.Projection = Matrix.Transpose(m_Matrix.Projection)
		m_Matrix.View = Matrix.Transpose(m_Matrix.View)
		m_Matrix.World = Matrix.Transpose(m_Matrix.World)

		Dim desc As New BufferDescription
		desc.Usage = ResourceUsage.Dynamic
		desc.SizeInBytes = Marshal.SizeOf(GetType(MatrixBufferType))
		desc.BindFlags = BindFlags.ConstantBuffer
		desc.CpuAccessFlags = CpuAccessFlags.Write
		m_MatrixBuffer = New SlimDX.Direct3D11.Buffer(m_Context.Device, desc)
		AddDisp(m_MatrixBuffer)

	End Sub

	''' <summary>
	''' Clears only the color view; depth is cleared separately in BeginCompose and DrawModel.
	''' </summary>
	Public Overrides Sub Clear(s As GraphicsSurface, c As GraphicsEngine.ColorF)
		Dim d3d As D3D11Surface = DirectCast(s, D3D11Surface)
		Dim clearColor As New Color4
		clearColor.Red = c.R
		clearColor.Green = c.G
		clearColor.Blue = c.B
		clearColor.Alpha = c.A
		m_Context.ClearRenderTargetView(d3d.RenderView, clearColor)
	End Sub


	Public Overrides Sub EndRender()

	End Sub

	Public Overrides Sub DrawModel(props As GraphicsEngine.GraphicsModelProperties)
		Dim s As D3D11Surface = DirectCast(props.Surface, D3D11Surface)
		If s Is Nothing Then
			Exit Sub
		End If
		' Set by BeginCompose, so DrawModel needs a composition in progress.
		Dim r As D3D11RenderTarget = m_RenderTarget

		'clear the depth buffer, thats our copy into the source texture
		m_Context.ClearDepthStencilView(r.DepthView, DepthStencilClearFlags.Depth, 1F, 0)

		Dim pz = m_RenderTarget.PanZoom
		' Visible area shrinks with zoom; e.g. a 1920x1080 viewport at zoom 2 shows 960x540.
		Dim visibleSize = New GraphicsVector2(m_TargetViewport.Width / pz.Z, m_TargetViewport.Height / pz.Z)

		' All three dimensions are divided by the visible height, so scale is in units of target
		' height; a 960x540 model with 540 visible rows scales to about (1.78, 1, ...).
		props.Transform.SetOwnerScale(New GraphicsVector(props.Dimensions.X / visibleSize.Y, props.Dimensions.Y / visibleSize.Y, props.Dimensions.Z / visibleSize.Y))
		Dim t As D3D11Transform = DirectCast(props.Transform.GetResource(), D3D11Transform)

		If t Is Nothing Then
			Exit Sub
		End If

		m_Context.PixelShader.SetShaderResource(s.ShaderView, 0)

		' Wrap values not listed leave the previously bound sampler in place.
		Select Case props.Wrap
			Case GraphicsWrap.None
				m_Context.PixelShader.SetSampler(m_ClampSampler, 0)
			Case GraphicsWrap.Mirror
				m_Context.PixelShader.SetSampler(m_MirrorSampler, 0)
			Case GraphicsWrap.Repeat
				m_Context.PixelShader.SetSampler(m_WrapSampler, 0)
		End Select


		' 0 or 1 flags passed to the pixel shader in the settings vector.
		Dim targetStraight As Single = 0
		Dim sourceStraight As Single = 0

		If m_RenderTarget.AlphaType = GraphicsAlphaType.Premultiplied Then
			targetStraight = 0
			m_Context.OutputMerger.BlendState = m_BlendStatePremultiplied
		Else
			targetStraight = 1
			m_Context.OutputMerger.BlendState = m_BlendStateStraight
		End If

		If s.AlphaType = GraphicsAlphaType.Premultiplied Then
			sourceStraight = 0
		Else
			sourceStraight = 1
		End If

		Dim replacef As Single = 0

		' The compositing mode overrides the blend state picked above; only Replace sets replacef.
		If props.CompositingMode = GraphicsCompositingMode.Replace_Destination Then
			m_Context.OutputMerger.BlendState = m_BlendStateReplace
			replacef = 1
		ElseIf props.CompositingMode = GraphicsCompositingMode.Additive Then
			m_Context.OutputMerger.BlendState = m_BlendStateAdditive
		End If

		Dim cropv4 As Vector4 = m_DefaultCrop
		Dim cropfeather As Vector4 = Vector4.Zero

		' Crop applies only with a crop and positive width and height. The range is used as given,
		' while feather is converted from pixels to a fraction: 10 on a 200-wide model gives 0.05.
		If props.Crop IsNot Nothing AndAlso props.Dimensions.X > 0 And props.Dimensions.Y > 0 Then
			Dim range = props.Crop.Range
			Dim feather = props.Crop.Feather

			cropv4 = New Vector4(range.X0, range.Y0, range.X1, range.Y1)
			cropfeather = New Vector4(feather.X0 / props.Dimensions.X, feather.Y0 / props.Dimensions.Y, feather.X1 / props.Dimensions.X, feather.Y1 / props.Dimensions.Y)

			' Keeps the right and bottom feather no larger than their range edge, e.g. range 0.1
			' with feather 0.2 clamps the feather to 0.1.
			If cropv4.Z - cropfeather.Z < 0 Then
				cropfeather.Z = cropv4.Z
			End If
			If cropv4.W - cropfeather.W < 0 Then
				cropfeather.W = cropv4.W
			End If
		End If

		Dim opacity = props.Opacity

		' Mask draws always go out at full opacity, whatever props.Opacity holds.
		If props.MaskMode = GraphicsMaskMode.Conceal Then
			opacity = 1
		End If
		' Settings layout: x opacity, y targetStraight, z sourceStraight, w replacef.
		UpdatePixelBuffer(New Vector4(opacity, targetStraight, sourceStraight, replacef), cropv4, cropfeather)

		Dim y = props.Location.Y
		Dim x = props.Location.X


		x -= pz.X
		y -= pz.Y

		Dim w = props.Dimensions.X
		Dim h = props.Dimensions.Y
		' Location is the top-left corner; this gives the model center in -1..1 across the
		' viewport. For a 1920x1080 viewport, x=0 and w=960 give -0.5, and y=0 with h=1080 gives
		' 0. Zoom then scales the offsets.
		Dim nx = (-1 + (w + (x * 2)) / m_TargetViewport.Width)
		Dim ny = (1 - (h + (y * 2)) / (m_TargetViewport.Height))


		Dim nz = props.Location.Z / m_TargetViewport.Height
		nx *= pz.Z
		ny *= pz.Z

		'we have to specialize for different resolutions for more precision
		'this guarantees a single source uv1 pixel == single output pixel 1:1 no issues
		'because we scale the vertex buffers in the model to actual size

		Dim drawMatrix = m_Matrix
		' Structure assignment copies, so edits to drawMatrix reach m_Matrix only where written
		' back below.
		drawMatrix.World = t.Matrix

		' The viewport aspect is used unless props gives a different positive aspect ratio.
		Dim targetaspect = m_TargetViewport.Width / m_TargetViewport.Height
		If props.AspectRatio > 0 AndAlso props.AspectRatio <> targetaspect Then
			targetaspect = props.AspectRatio
		End If

		' Rebuilds projection and view only on an aspect change and caches them, e.g. switching
		' from 0 to 1920/1080 ≈ 1.78.
		If targetaspect <> m_MatrixAspectRatio Then

			Dim degrees As Single = D3D11Helper.CreateProjectionDegrees(targetaspect)
			Dim distance As Single = D3D11Helper.CreateProjectionDistance(degrees)

			drawMatrix.Projection = D3D11Helper.CreateProjectionMatrix(targetaspect, degrees)
			drawMatrix.View = D3D11Helper.CreateViewMatrix(distance)

			drawMatrix.Projection = Matrix.Transpose(drawMatrix.Projection)
			drawMatrix.View = Matrix.Transpose(drawMatrix.View)

			m_Matrix.Projection = drawMatrix.Projection
			m_Matrix.View = drawMatrix.View
			m_MatrixAspectRatio = targetaspect
		End If
		' Orthographic draws move in world space, with x scaled by the aspect because world units
		' are target heights. Perspective draws keep only depth in world space and shift x and y
		' after projection, so each model is projected around its own center. The projection is
		' stored transposed, so it is transposed back, translated, then transposed again.
		If props.Perspective = GraphicsPerspective.Orthographic Then
			drawMatrix.World = Matrix.Multiply(drawMatrix.World, Matrix.Translation(nx * targetaspect, ny, nz))
		Else

			drawMatrix.World = Matrix.Multiply(drawMatrix.World, Matrix.Translation(0, 0, nz))
			drawMatrix.Projection = Matrix.Transpose(drawMatrix.Projection)
			drawMatrix.Projection = Matrix.Multiply(drawMatrix.Projection, Matrix.Translation(nx, ny, 0))
			drawMatrix.Projection = Matrix.Transpose(drawMatrix.Projection)
		End If
		' World is transposed last, so all three matrices reach the shader in the same transposed
		' form.
		drawMatrix.World = Matrix.Transpose(drawMatrix.World)
		UploadMatrix(drawMatrix)
		' props.Buffer must be a D3D11VertexBuffer.
		Dim vertexBuffer = DirectCast(props.Buffer, D3D11VertexBuffer)

		If vertexBuffer.CullBack Then
			m_Context.Rasterizer.State = m_CullBack
		Else
			m_Context.Rasterizer.State = m_CullNone
		End If

		' Reveal draws test against the stencil; Conceal draws write it through BeginDrawMask;
		' other draws use plain depth testing.
		If props.MaskMode = GraphicsMaskMode.Reveal Then
			m_Context.OutputMerger.DepthStencilState = m_DepthStencilRead
		ElseIf props.MaskMode = GraphicsMaskMode.Conceal Then
			BeginDrawMask()
		Else
			m_Context.OutputMerger.DepthStencilState = m_DepthStencilDefault
		End If

		' Topology comes from the buffer, indices are 32-bit, and Count indices are drawn from the
		' start.
		m_Context.InputAssembler.PrimitiveTopology = vertexBuffer.Type
		m_Context.InputAssembler.SetVertexBuffers(0, vertexBuffer.Binding)
		m_Context.InputAssembler.SetIndexBuffer(vertexBuffer.Index, Format.R32_UInt, 0)
		m_Context.DrawIndexed(vertexBuffer.Count, 0, 0)

		' Rebinds the color target that BeginDrawMask removed.
		If props.MaskMode = GraphicsMaskMode.Conceal Then
			EndDrawMask()
		End If

	End Sub

	Public Overrides Sub Flush()
		m_Context.Flush()
	End Sub


	Public Overrides Sub CopySurface(src As GraphicsSurface, dst As GraphicsSurface)
		Dim s As D3D11Surface = DirectCast(src, D3D11Surface)
		Dim d As D3D11Surface = DirectCast(dst, D3D11Surface)

		' CopyResource copies the whole texture, so source and destination must match in size and
		' format.
		m_Context.CopyResource(s.Texture, d.Texture)
	End Sub

	Public Sub CopySurfaceRegion(src As GraphicsSurface, dst As GraphicsSurface)
		Dim s As D3D11Surface = DirectCast(src, D3D11Surface)
		Dim d As D3D11Surface = DirectCast(dst, D3D11Surface)

		' Copies a box the size of dst from the source's origin in subresource 0 to the
		' destination's origin.
		Dim region As ResourceRegion = New ResourceRegion(0, 0, 0, dst.Size.Width, dst.Size.Height, 1)
		m_Context.CopySubresourceRegion(s.Texture, 0, region, d.Texture, 0, 0, 0, 0)
	End Sub

	''' <summary>
	''' Maps with WriteDiscard, writes all three matrices and rebinds to vertex slot 0.
	''' </summary>
	Private Sub UploadMatrix(m As MatrixBufferType)
		m_Context.MapSubresource(m_MatrixBuffer, MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None).Data.Write(m)
		m_Context.UnmapSubresource(m_MatrixBuffer, 0)
		m_Context.VertexShader.SetConstantBuffer(m_MatrixBuffer, 0)
	End Sub

	Public Overrides Sub DrawBitmap(props As GraphicsBitmapProperties)



	End Sub


	Public Overrides Sub BeginRender(s As GraphicsSurface)

	End Sub

	''' <summary>
	''' A proxy target redirects drawing to its multisample target, which first receives the proxy's
	''' pan/zoom, background and viewport size. Drawing then clears color and depth, binds the views
	''' and sets a viewport. An empty viewport size falls back to the surface size.
	''' </summary>
	Public Overrides Sub BeginCompose(rt As GraphicsEngine.GraphicsRenderTarget)
		m_Composing = True

		Dim targ As D3D11RenderTarget = DirectCast(rt, D3D11RenderTarget)

		If targ.Proxy Then
			m_ProxyRenderTarget = targ
			rt = targ.MultiSampleRenderTarget
			rt.SetPanZoom(m_ProxyRenderTarget.PanZoom)
			rt.BackgroundColor = m_ProxyRenderTarget.BackgroundColor
			rt.ViewPortSize = m_ProxyRenderTarget.ViewPortSize
		Else
			m_ProxyRenderTarget = Nothing
		End If

		Clear(rt.Surface, rt.BackgroundColor)

		Dim r As D3D11RenderTarget = DirectCast(rt, D3D11RenderTarget)
		m_Context.ClearDepthStencilView(r.DepthView, DepthStencilClearFlags.Depth, 1F, 0)

		Dim s As D3D11Surface = DirectCast(r.Surface, D3D11Surface)

		'we MUST let the swapchain clear the depth buffer its owns.
		'i had nasty issues, where when you resized or activated some (any) kind of fullscreen made d3d11 pick the second last depth buffer.... clearing crap contents
		m_Context.OutputMerger.SetTargets(r.DepthView, s.RenderView)
		Dim vp = r.ViewPortSize

		If vp = GraphicsSize.Empty Then
			vp = s.Size
		End If

		m_TargetViewport = New Viewport(0, 0, vp.Width, vp.Height)
		' Depth range 0..1.
		m_TargetViewport.MaxZ = 1
		m_Context.Rasterizer.SetViewports(m_TargetViewport)
		m_RenderTarget = r

	End Sub

	Public Overrides Sub EndCompose()
		If m_ProxyRenderTarget IsNot Nothing Then
			' m_RenderTarget here is the multisample target bound in BeginCompose.
			CopyRenderTarget(m_RenderTarget, m_ProxyRenderTarget.Surface)
			m_ProxyRenderTarget = Nothing
		End If

		m_Composing = False
	End Sub

	Public Overrides Sub DrawText(t As GraphicsText, x As Single, y As Single)

	End Sub


	Public Overrides Sub DrawRectangle(props As GraphicsRectangleProperties)

	End Sub


	Public Overrides Sub FillRectangle(props As GraphicsRectangleProperties)
	End Sub

	Public Overrides Function CreateRenderTarget(props As GraphicsEngine.GraphicsRenderTargetProperties) As GraphicsEngine.GraphicsRenderTarget

		' Public creation always produces a proxy target.
		Return CreateRenderTargetInternal(props, True)

	End Function

	''' <summary>
	''' Lets code within the assembly choose whether the surface and target are proxies.
	''' </summary>
	Friend Function CreateRenderTargetInternal(props As GraphicsEngine.GraphicsRenderTargetProperties, proxy As Boolean) As GraphicsEngine.GraphicsRenderTarget

		Dim s As D3D11Surface = DirectCast(DirectCast(m_Device, D3D11Device).CreateSurfaceInternal(GraphicsSurfaceProperties.Create(props), proxy), D3D11Surface)
		Return New D3D11RenderTarget(DirectCast(m_Device, D3D11Device), s, props.Quality, props.AlphaType, proxy)

	End Function

	''' <summary>
	''' ResolveSubresource collapses the multisampled source into the single-sample destination,
	''' using B8G8R8A8 unless the destination is A8, which resolves as R16G16B16A16_UNorm.
	''' </summary>
	Public Sub CopyRenderTarget(src As GraphicsRenderTarget, dst As GraphicsSurface)
		Dim s As D3D11Surface = DirectCast(src.Surface, D3D11Surface)
		Dim d As D3D11Surface = DirectCast(dst, D3D11Surface)
		Dim resolveFormat = Format.B8G8R8A8_UNorm

		If dst.Properties.PixelFormat = GraphicsPixelFormat.A8 Then
			resolveFormat = Format.R16G16B16A16_UNorm
		End If

		m_Context.ResolveSubresource(s.Texture, 0, d.Texture, 0, resolveFormat)

	End Sub

	Public Overrides Sub DrawEllipse(props As GraphicsEllipseProperties)
	End Sub


	Public Overrides Sub DrawLine(props As GraphicsLineProperties)

	End Sub


	Public Overrides Sub FillEllipse(props As GraphicsEllipseProperties)

	End Sub

	Public Overrides Sub DrawEffect(props As GraphicsDrawEffectProperties)

	End Sub

	''' <summary>
	''' Clears only the stencil to 0, keeping depth, and binds no color view, so the mask draw
	''' changes only stencil and depth.
	''' </summary>
	Private Sub BeginDrawMask()
		m_Context.OutputMerger.DepthStencilState = m_DepthStencilWrite

		Dim r = m_RenderTarget
		m_Context.ClearDepthStencilView(r.DepthView, DepthStencilClearFlags.Stencil, 0, 0)

		Dim noRenderView As RenderTargetView = Nothing

		m_Context.OutputMerger.SetTargets(r.DepthView, noRenderView)

	End Sub

	''' <summary>
	''' Restores the default depth-stencil state and the render target's color view.
	''' </summary>
	Private Sub EndDrawMask()
		m_Context.OutputMerger.DepthStencilState = m_DepthStencilDefault

		Dim r = m_RenderTarget
		Dim s As D3D11Surface = DirectCast(r.Surface, D3D11Surface)

		m_Context.OutputMerger.SetTargets(r.DepthView, s.RenderView)
	End Sub

	Public Overrides Sub DrawFillShape(props As GraphicsDrawShapeProperties)

	End Sub
End Class
