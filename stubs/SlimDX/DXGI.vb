' Stand-in for SlimDX.DXGI: the formats and sample description D2DEngine names.
Namespace DXGI
	Public Enum Format
		B8G8R8A8_UNorm
		R16G16B16A16_UNorm
		R32G32B32_Float
		R32G32_Float
		R32_UInt
		D24_UNorm_S8_UInt
	End Enum

	Public Structure SampleDescription
		Public Count, Quality As Integer
		Public Sub New(count As Integer, quality As Integer)
			Me.Count = count
			Me.Quality = quality
		End Sub
	End Structure
End Namespace
