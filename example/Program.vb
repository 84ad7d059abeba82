''' <summary>
''' Does the engine's part: a device and context from D2DFactory, a composed target, and a quad
''' textured with that target's surface drawn into a second target.
''' </summary>
Module Program
	Sub Main()
		Dim device = New D2DFactory(New GraphicsRational(25, 1)).CreateDevice()
		Dim d3d = DirectCast(device, D3D11Device)
		Using context = DirectCast(device.CreateContext(), D3D11Context)
			Dim props As New GraphicsRenderTargetProperties With {.Size = New GraphicsSize(64, 36), .Quality = 4}
			Dim source = context.CreateRenderTarget(props)
			source.BackgroundColor = New ColorF(1, 0.5F, 0, 1)
			context.BeginCompose(source)
			context.EndCompose()
			Print("source", source)

			' Position xyz, texcoord uv, normal xyz for each corner; two clockwise triangles.
			Dim quad As New D3D11VertexBuffer(d3d, {-1, 1, 0, 0, 0, 0, 0, -1, 1, 1, 0, 1, 0, 0, 0, -1, -1, -1, 0, 0, 1, 0, 0, -1, 1, -1, 0, 1, 1, 0, 0, -1},
				{0, 1, 2, 2, 1, 3}, SlimDX.Direct3D11.PrimitiveTopology.TriangleList, False)
			Dim target = context.CreateRenderTarget(props)
			target.BackgroundColor = New ColorF(0, 0, 1, 1)
			context.BeginCompose(target)
			context.DrawModel(New GraphicsModelProperties With {.Surface = source.Surface, .Transform = New GraphicsTransformProperties(device),
				.Buffer = quad, .Location = New GraphicsVector(16, 9, 0), .Dimensions = New GraphicsVector(32, 18, 0)})
			context.EndCompose()
			Print("target", target)
			Console.WriteLine($"draw recorded: {d3d.Context.Draws.Last().IndexCount} indices")
		End Using
	End Sub

	Private Sub Print(name As String, rt As GraphicsRenderTarget)
		Dim t = DirectCast(rt.Surface, D3D11Surface).Texture.Texels(0)
		Console.WriteLine($"{name} texel after resolve: R {t.Red} G {t.Green} B {t.Blue} A {t.Alpha}")
	End Sub
End Module
