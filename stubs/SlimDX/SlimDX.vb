' Stand-in for SlimDX (Windows-only DirectX), namespace SlimDX: the math is real; no GPU is behind it.
Public Class ComObject
	Implements IDisposable
	Public Property Tag As Object
	Public ReadOnly Property Disposed As Boolean
	Public Sub Dispose() Implements IDisposable.Dispose
		' Dispose here only sets Disposed, whereas the SlimDX ComObject's Dispose also releases
		' the underlying COM interface.
		_Disposed = True
	End Sub
End Class

Public Class CompilationException
	Inherits Exception
	Public Sub New(message As String)
		MyBase.New(message)
	End Sub
End Class

Public Structure Matrix
	Private M As Matrix4x4
	Public Shared ReadOnly Property Identity As New Matrix With {.M = Matrix4x4.Identity}
	Public Shared Function Transpose(m As Matrix) As Matrix
		Return New Matrix With {.M = Matrix4x4.Transpose(m.M)}
	End Function
	Public Shared Function Multiply(a As Matrix, b As Matrix) As Matrix
		Return New Matrix With {.M = a.M * b.M}
	End Function
	Public Shared Function Translation(x As Single, y As Single, z As Single) As Matrix
		Return New Matrix With {.M = Matrix4x4.CreateTranslation(x, y, z)}
	End Function
	Public Shared Function Scaling(x As Single, y As Single, z As Single) As Matrix
		Return New Matrix With {.M = Matrix4x4.CreateScale(x, y, z)}
	End Function
	Public Shared Function PerspectiveFovLH(fov As Single, aspect As Single, znear As Single, zfar As Single) As Matrix
		Dim yScale = CSng(1 / Math.Tan(fov / 2)), q = zfar / (zfar - znear)
		Return New Matrix With {.M = New Matrix4x4(yScale / aspect, 0, 0, 0, 0, yScale, 0, 0, 0, 0, q, 1, 0, 0, -q * znear, 0)}
	End Function
	Public Shared Function LookAtLH(eye As Vector3, target As Vector3, up As Vector3) As Matrix
		Return New Matrix With {.M = Matrix4x4.CreateLookAtLeftHanded(eye.N, target.N, up.N)}
	End Function
	Friend Function Transform(v As Numerics.Vector4) As Numerics.Vector4
		Return Numerics.Vector4.Transform(v, M)
	End Function
End Structure

Public Structure Vector3
	Public X, Y, Z As Single
	Public Sub New(x As Single, y As Single, z As Single)
		Me.X = x
		Me.Y = y
		Me.Z = z
	End Sub
	Friend ReadOnly Property N As Numerics.Vector3
		Get
			Return New Numerics.Vector3(X, Y, Z)
		End Get
	End Property
	Public Shared Function TransformCoordinate(coordinate As Vector3, transformation As Matrix) As Vector3
		Dim v = transformation.Transform(New Numerics.Vector4(coordinate.N, 1))
		Return New Vector3(v.X / v.W, v.Y / v.W, v.Z / v.W)
	End Function
End Structure

Public Structure Vector4
	Public X, Y, Z, W As Single
	Public Shared ReadOnly Zero As Vector4
	Public Sub New(x As Single, y As Single, z As Single, w As Single)
		Me.X = x
		Me.Y = y
		Me.Z = z
		Me.W = w
	End Sub
End Structure

Public Structure Color4
	Public Red, Green, Blue, Alpha As Single
End Structure

Public Class DataBox
	Public ReadOnly Property Data As DataStream
	Public Sub New(data As DataStream)
		Me.Data = data
	End Sub
End Class

Public Class DataStream
	Private ReadOnly m_Bytes As Byte()
	Private m_Position As Integer
	Friend Sub New(bytes As Byte())
		m_Bytes = bytes
	End Sub
	Private Function Advance(size As Integer) As Integer
		If m_Position + size > m_Bytes.Length Then Throw New IO.EndOfStreamException()
		Advance = m_Position
		m_Position += size
	End Function
	Public Sub Write(Of T As Structure)(value As T)
		Dim h = GCHandle.Alloc(m_Bytes, GCHandleType.Pinned)
		Marshal.StructureToPtr(value, h.AddrOfPinnedObject() + Advance(Marshal.SizeOf(Of T)()), False)
		h.Free()
	End Sub
	Public Function Read(Of T As Structure)() As T
		Dim h = GCHandle.Alloc(m_Bytes, GCHandleType.Pinned)
		Read = Marshal.PtrToStructure(Of T)(h.AddrOfPinnedObject() + Advance(Marshal.SizeOf(Of T)()))
		h.Free()
	End Function
End Class
