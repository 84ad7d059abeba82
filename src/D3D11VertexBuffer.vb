''' <summary>
''' Vertices of 8 floats (position xyz, texcoord uv, normal xyz, as the context's input layout) and
''' 32-bit indices. At scale 1 a model spans -1..1 in x and y.
''' </summary>
Public Class D3D11VertexBuffer
	Public ReadOnly Property Binding As VertexBufferBinding
	Public ReadOnly Property Index As SlimDX.Direct3D11.Buffer
	Public ReadOnly Property Count As Integer
	Public ReadOnly Property Type As PrimitiveTopology
	Public ReadOnly Property CullBack As Boolean

	Public Sub New(d As D3D11Device, vertices As Single(), indices As Integer(), type As PrimitiveTopology, cullBack As Boolean)
		Binding = New VertexBufferBinding(Upload(d, vertices, BindFlags.VertexBuffer), 32, 0)
		Index = Upload(d, indices, BindFlags.IndexBuffer)
		Count = indices.Length
		Me.Type = type
		Me.CullBack = cullBack
	End Sub

	Private Shared Function Upload(Of T As Structure)(d As D3D11Device, data As T(), flags As BindFlags) As SlimDX.Direct3D11.Buffer
		Dim desc As New BufferDescription()
		desc.Usage = ResourceUsage.Dynamic
		desc.SizeInBytes = data.Length * 4
		desc.BindFlags = flags
		desc.CpuAccessFlags = CpuAccessFlags.Write
		Dim b As New SlimDX.Direct3D11.Buffer(d.Device, desc)
		Dim stream = d.Context.MapSubresource(b, MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None).Data
		For Each v In data
			stream.Write(v)
		Next
		d.Context.UnmapSubresource(b, 0)
		Return b
	End Function
End Class
