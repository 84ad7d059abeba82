' Stand-in for SlimDX.Direct3D11: objects keep what they are given, textures keep texels, nothing is rendered.
Namespace Direct3D11
	Public Enum DriverType
		Hardware
		Warp
	End Enum
	Public Enum DeviceCreationFlags
		None
	End Enum
	Public Enum ResourceUsage
		[Default]
		Dynamic
	End Enum
	<Flags> Public Enum BindFlags
		None
		VertexBuffer = 1
		IndexBuffer = 2
		ConstantBuffer = 4
		ShaderResource = 8
		RenderTarget = 32
		DepthStencil = 64
	End Enum
	<Flags> Public Enum CpuAccessFlags
		None
		Write = 1
	End Enum
	Public Enum MapMode
		Read
		WriteDiscard
	End Enum
	Public Enum MapFlags
		None
	End Enum
	Public Enum QueryFlags
		None
	End Enum
	Public Enum QueryType
		[Event]
	End Enum
	Public Enum Filter
		MinMagMipLinear
	End Enum
	Public Enum TextureAddressMode
		Wrap
		Mirror
		Clamp
	End Enum
	Public Enum Comparison
		Never
		LessEqual
		NotEqual
		Always
	End Enum
	Public Enum BlendOption
		Zero
		One
		InverseSourceAlpha
	End Enum
	Public Enum BlendOperation
		Add
	End Enum
	Public Enum ColorWriteMaskFlags
		All
	End Enum
	Public Enum CullMode
		None
		Back
	End Enum
	Public Enum FillMode
		Solid
	End Enum
	Public Enum DepthWriteMask
		All
	End Enum
	Public Enum StencilOperation
		Keep
		Zero
		IncrementAndClamp
	End Enum
	<Flags> Public Enum DepthStencilClearFlags
		Depth = 1
		Stencil = 2
	End Enum
	Public Enum InputClassification
		PerVertexData
	End Enum
	Public Enum PrimitiveTopology
		TriangleList
		TriangleStrip
	End Enum

	Public Class Device
		Inherits ComObject
		Public ReadOnly Property DriverType As DriverType
		Public ReadOnly Property ImmediateContext As DeviceContext
		''' <summary>
		''' The driver type is only stored and the flags are ignored, so creation never fails here,
		''' whereas SlimDX throws when no device of that type can be made.
		''' </summary>
		Public Sub New(driverType As DriverType, flags As DeviceCreationFlags)
			Me.DriverType = driverType
			ImmediateContext = New DeviceContext(Me)
		End Sub
	End Class

	Public MustInherit Class Resource
		Inherits ComObject
	End Class

	Public Structure BufferDescription
		Public Usage As ResourceUsage
		Public SizeInBytes As Integer
		Public BindFlags As BindFlags
		Public CpuAccessFlags As CpuAccessFlags
	End Structure

	Public Class Buffer
		Inherits Resource
		Friend ReadOnly Bytes As Byte()
		Public Sub New(device As Device, description As BufferDescription)
			Bytes = New Byte(description.SizeInBytes - 1) {}
		End Sub
	End Class

	Public Structure Texture2DDescription
		Public Width, Height, MipLevels, ArraySize As Integer
		Public Format As Format
		Public SampleDescription As SampleDescription
		Public Usage As ResourceUsage
		Public BindFlags As BindFlags
	End Structure

	Public Class Texture2D
		Inherits Resource
		Public ReadOnly Property Description As Texture2DDescription
		Public ReadOnly Texels As Color4()
		Public Sub New(device As Device, description As Texture2DDescription)
			Me.Description = description
			' Holds one Color4 per pixel whatever the format or sample count, while Direct3D sizes
			' its storage by both.
			Texels = New Color4(description.Width * description.Height - 1) {}
		End Sub
	End Class

	Public MustInherit Class ResourceView
		Inherits ComObject
		Public ReadOnly Property Resource As Resource
		Protected Sub New(resource As Resource)
			Me.Resource = resource
		End Sub
	End Class

	Public Class RenderTargetView
		Inherits ResourceView
		Public Sub New(device As Device, resource As Resource)
			MyBase.New(resource)
		End Sub
	End Class

	Public Class ShaderResourceView
		Inherits ResourceView
		Public Sub New(device As Device, resource As Resource)
			MyBase.New(resource)
		End Sub
	End Class

	Public Class DepthStencilView
		Inherits ResourceView
		Public Sub New(device As Device, resource As Resource)
			MyBase.New(resource)
		End Sub
	End Class

	Public Class VertexShader
		Inherits ComObject
		''' <summary>
		''' The bytecode is ignored and no shader is built, so bytecode that is not valid raises no
		''' error here, unlike SlimDX.
		''' </summary>
		Public Sub New(device As Device, shaderBytecode As D3DCompiler.ShaderBytecode)
		End Sub
	End Class

	Public Class PixelShader
		Inherits ComObject
		Public Sub New(device As Device, shaderBytecode As D3DCompiler.ShaderBytecode)
		End Sub
	End Class

	Public Structure InputElement
		Public Const AppendAligned As Integer = -1
		Public SemanticName As String
		Public SemanticIndex, AlignedByteOffset As Integer
		Public Format As Format
		Public Classification As InputClassification
	End Structure

	Public Class InputLayout
		Inherits ComObject
		''' <summary>
		''' The elements are not checked against the shader's input signature, which Direct3D does,
		''' failing on a mismatch.
		''' </summary>
		Public Sub New(device As Device, shaderBytecode As D3DCompiler.ShaderBytecode, elements As InputElement())
		End Sub
	End Class

	Public Structure QueryDescription
		Public Type As QueryType
		Public Flags As QueryFlags
	End Structure

	Public Class Query
		Inherits ComObject
		Public Sub New(device As Device, description As QueryDescription)
		End Sub
	End Class

	Public Structure SamplerDescription
		Public Filter As Filter
		Public AddressU, AddressV, AddressW As TextureAddressMode
		Public MaximumAnisotropy As Integer
		Public ComparisonFunction As Comparison
		Public MaximumLod As Single
	End Structure

	Public Class SamplerState
		Inherits ComObject
		Public Property Description As SamplerDescription
		Public Shared Function FromDescription(device As Device, description As SamplerDescription) As SamplerState
			Return New SamplerState With {.Description = description}
		End Function
	End Class

	Public Structure RenderTargetBlendDescription
		Public BlendEnable As Boolean
		Public SourceBlend, DestinationBlend, SourceBlendAlpha, DestinationBlendAlpha As BlendOption
		Public BlendOperation, BlendOperationAlpha As BlendOperation
		Public RenderTargetWriteMask As ColorWriteMaskFlags
	End Structure

	Public Class BlendStateDescription
		Public IndependentBlendEnable As Boolean
		Public RenderTargets(7) As RenderTargetBlendDescription
	End Class

	Public Class BlendState
		Inherits ComObject
		Public Property Description As BlendStateDescription
		Public Shared Function FromDescription(device As Device, description As BlendStateDescription) As BlendState
			Dim copy As New BlendStateDescription With {.IndependentBlendEnable = description.IndependentBlendEnable, .RenderTargets = description.RenderTargets.Clone()}
			Return New BlendState With {.Description = copy}
		End Function
	End Class

	Public Structure RasterizerStateDescription
		Public CullMode As CullMode
		Public FillMode As FillMode
		Public IsDepthClipEnabled, IsScissorEnabled, IsMultisampleEnabled, IsFrontCounterclockwise As Boolean
	End Structure

	Public Class RasterizerState
		Inherits ComObject
		Public Property Description As RasterizerStateDescription
		Public Shared Function FromDescription(device As Device, description As RasterizerStateDescription) As RasterizerState
			Return New RasterizerState With {.Description = description}
		End Function
	End Class

	Public Structure DepthStencilOperationDescription
		Public FailOperation, DepthFailOperation, PassOperation As StencilOperation
		Public Comparison As Comparison
	End Structure

	Public Structure DepthStencilStateDescription
		Public IsDepthEnabled, IsStencilEnabled As Boolean
		Public DepthWriteMask As DepthWriteMask
		Public DepthComparison As Comparison
		Public StencilReadMask, StencilWriteMask As Byte
		Public FrontFace, BackFace As DepthStencilOperationDescription
	End Structure

	Public Class DepthStencilState
		Inherits ComObject
		Public Property Description As DepthStencilStateDescription
		Public Shared Function FromDescription(device As Device, description As DepthStencilStateDescription) As DepthStencilState
			Return New DepthStencilState With {.Description = description}
		End Function
	End Class

	Public Structure Viewport
		Public X, Y, Width, Height, MinZ, MaxZ As Single
		Public Sub New(x As Single, y As Single, width As Single, height As Single)
			Me.X = x
			Me.Y = y
			Me.Width = width
			Me.Height = height
		End Sub
	End Structure

	Public Structure ResourceRegion
		Public Left, Top, Front, Right, Bottom, Back As Integer
		Public Sub New(left As Integer, top As Integer, front As Integer, right As Integer, bottom As Integer, back As Integer)
			Me.Left = left
			Me.Top = top
			Me.Front = front
			Me.Right = right
			Me.Bottom = bottom
			Me.Back = back
		End Sub
	End Structure

	Public Structure VertexBufferBinding
		Public Buffer As Buffer
		Public Stride, Offset As Integer
		Public Sub New(buffer As Buffer, stride As Integer, offset As Integer)
			Me.Buffer = buffer
			Me.Stride = stride
			Me.Offset = offset
		End Sub
	End Structure

	Public Class CommonShaderWrapper(Of T)
		Private m_Shader As T
		Private ReadOnly m_Samplers(15) As SamplerState
		Private ReadOnly m_Resources(127) As ShaderResourceView
		Private ReadOnly m_Buffers(13) As Buffer
		Public Sub [Set](shader As T)
			m_Shader = shader
		End Sub
		Public Function [Get]() As T
			Return m_Shader
		End Function
		Public Sub SetSampler(sampler As SamplerState, slot As Integer)
			m_Samplers(slot) = sampler
		End Sub
		Public Function GetSamplers(startSlot As Integer, count As Integer) As SamplerState()
			Return m_Samplers.Skip(startSlot).Take(count).ToArray()
		End Function
		Public Sub SetShaderResource(resourceView As ShaderResourceView, slot As Integer)
			m_Resources(slot) = resourceView
		End Sub
		Public Function GetShaderResources(startSlot As Integer, count As Integer) As ShaderResourceView()
			Return m_Resources.Skip(startSlot).Take(count).ToArray()
		End Function
		Public Sub SetConstantBuffer(constantBuffer As Buffer, slot As Integer)
			m_Buffers(slot) = constantBuffer
		End Sub
		Public Function GetConstantBuffers(startSlot As Integer, count As Integer) As Buffer()
			Return m_Buffers.Skip(startSlot).Take(count).ToArray()
		End Function
	End Class

	Public Class PixelShaderWrapper
		Inherits CommonShaderWrapper(Of PixelShader)
	End Class

	Public Class VertexShaderWrapper
		Inherits CommonShaderWrapper(Of VertexShader)
	End Class

	Public Class InputAssemblerWrapper
		Private ReadOnly m_VertexBuffers(31) As VertexBufferBinding
		Private m_IndexBuffer As Buffer, m_IndexFormat As Format, m_IndexOffset As Integer
		Public Property InputLayout As InputLayout
		Public Property PrimitiveTopology As PrimitiveTopology
		Public Sub SetVertexBuffers(slot As Integer, vertexBufferBinding As VertexBufferBinding)
			m_VertexBuffers(slot) = vertexBufferBinding
		End Sub
		Public Function GetVertexBuffers(firstSlot As Integer, count As Integer) As VertexBufferBinding()
			Return m_VertexBuffers.Skip(firstSlot).Take(count).ToArray()
		End Function
		Public Sub SetIndexBuffer(indexBuffer As Buffer, format As Format, offset As Integer)
			m_IndexBuffer = indexBuffer
			m_IndexFormat = format
			m_IndexOffset = offset
		End Sub
		Public Sub GetIndexBuffer(ByRef indexBuffer As Buffer, ByRef format As Format, ByRef offset As Integer)
			indexBuffer = m_IndexBuffer
			format = m_IndexFormat
			offset = m_IndexOffset
		End Sub
	End Class

	Public Class OutputMergerWrapper
		Private m_RenderTargetView As RenderTargetView
		Public Property BlendState As BlendState
		Public Property DepthStencilState As DepthStencilState
		''' <summary>
		''' The depth-stencil view is dropped and only the render target view is kept, whereas
		''' Direct3D binds both.
		''' </summary>
		Public Sub SetTargets(depthStencilView As DepthStencilView, renderTargetView As RenderTargetView)
			m_RenderTargetView = renderTargetView
		End Sub
		''' <summary>
		''' The count is ignored and a one-element array always comes back, whereas SlimDX returns
		''' count views.
		''' </summary>
		Public Function GetRenderTargets(count As Integer) As RenderTargetView()
			Return {m_RenderTargetView}
		End Function
	End Class

	Public Class RasterizerWrapper
		Private m_Viewports As Viewport() = {}
		Public Property State As RasterizerState
		Public Sub SetViewports(ParamArray viewports As Viewport())
			m_Viewports = viewports
		End Sub
		Public Function GetViewports() As Viewport()
			Return m_Viewports
		End Function
	End Class

	Public Class DeviceContext
		Inherits ComObject
		Public ReadOnly Property Device As Device
		Public ReadOnly Property PixelShader As New PixelShaderWrapper()
		Public ReadOnly Property VertexShader As New VertexShaderWrapper()
		Public ReadOnly Property InputAssembler As New InputAssemblerWrapper()
		Public ReadOnly Property OutputMerger As New OutputMergerWrapper()
		Public ReadOnly Property Rasterizer As New RasterizerWrapper()
		Public ReadOnly Property Draws As New List(Of (IndexCount As Integer, Target As RenderTargetView, DepthStencilState As DepthStencilState))
		Friend Sub New(device As Device)
			Me.Device = device
		End Sub

		Public Function MapSubresource(resource As Resource, mode As MapMode, flags As MapFlags) As DataBox
			' The mode is ignored, so WriteDiscard keeps the earlier bytes, and only a Buffer can
			' be mapped here.
			Return New DataBox(New DataStream(DirectCast(resource, Buffer).Bytes))
		End Function
		Public Sub UnmapSubresource(resource As Resource, subresource As Integer)
		End Sub
		Public Sub ClearRenderTargetView(renderTargetView As RenderTargetView, color As Color4)
			Array.Fill(DirectCast(renderTargetView.Resource, Texture2D).Texels, color)
		End Sub
		''' <summary>
		''' Does nothing in this stub, whereas Direct3D writes the given depth and stencil values.
		''' </summary>
		Public Sub ClearDepthStencilView(depthStencilView As DepthStencilView, flags As DepthStencilClearFlags, depth As Single, stencil As Byte)
		End Sub
		Public Sub Flush()
		End Sub
		Public Sub CopyResource(source As Resource, destination As Resource)
			' Copies texels without checking that sizes and formats match, which Direct3D
			' requires; a shorter destination makes CopyTo throw.
			DirectCast(source, Texture2D).Texels.CopyTo(DirectCast(destination, Texture2D).Texels, 0)
		End Sub
		Public Sub CopySubresourceRegion(source As Resource, sourceSubresource As Integer, region As ResourceRegion, destination As Resource, destinationSubresource As Integer, x As Integer, y As Integer, z As Integer)
			Dim s = DirectCast(source, Texture2D), d = DirectCast(destination, Texture2D)
			For row = region.Top To region.Bottom - 1
				Array.Copy(s.Texels, row * s.Description.Width + region.Left, d.Texels, (y + row - region.Top) * d.Description.Width + x, region.Right - region.Left)
			Next
		End Sub
		Public Sub ResolveSubresource(source As Resource, sourceSubresource As Integer, destination As Resource, destinationSubresource As Integer, format As Format)
			' Only the formats are checked, and the copy averages no samples, since each texture
			' holds one texel per pixel whatever its sample count.
			If DirectCast(source, Texture2D).Description.Format <> format OrElse DirectCast(destination, Texture2D).Description.Format <> format Then
				Throw New ArgumentException("Both textures must have the resolve format.")
			End If
			CopyResource(source, destination)
		End Sub
		Public Sub DrawIndexed(indexCount As Integer, startIndexLocation As Integer, baseVertexLocation As Integer)
			' Records the index count, the bound target view and the depth state, and rasterises
			' nothing, so the target's texels keep their cleared values; the start and base
			' locations are dropped.
			Draws.Add((indexCount, OutputMerger.GetRenderTargets(1)(0), OutputMerger.DepthStencilState))
		End Sub
	End Class
End Namespace
