' Stand-in for the engine's base library (GraphicsEngine): only the members D2DEngine calls.
Public Structure GraphicsRational
	Public Numerator, Denominator As Integer
	Public Sub New(numerator As Integer, denominator As Integer)
		Me.Numerator = numerator
		Me.Denominator = denominator
	End Sub
End Structure

Public MustInherit Class GraphicsFactory
	Protected m_FPS As GraphicsRational
	Public Sub New(fps As GraphicsRational)
		m_FPS = fps
	End Sub
	Public MustOverride Function CreateDevice() As GraphicsDevice
End Class

Public MustInherit Class GraphicsDevice
	Public Sub New(fps As GraphicsRational)
	End Sub
	Public MustOverride Function CreateContext() As GraphicsContext
	Public MustOverride Function CreateResource(props As GraphicsResourceProperties) As Object
End Class

Public MustInherit Class GraphicsContext
	Implements IDisposable
	Protected m_Device As GraphicsDevice
	Private ReadOnly m_Disp As New List(Of IDisposable)
	Public Sub New(device As GraphicsDevice)
		m_Device = device
	End Sub
	Protected Sub AddDisp(d As IDisposable)
		m_Disp.Add(d)
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		For i = m_Disp.Count - 1 To 0 Step -1
			m_Disp(i).Dispose()
		Next
		m_Disp.Clear()
	End Sub
	Public MustOverride Sub Clear(s As GraphicsSurface, c As ColorF)
	Public MustOverride Sub BeginRender(s As GraphicsSurface)
	Public MustOverride Sub EndRender()
	Public MustOverride Sub BeginCompose(rt As GraphicsRenderTarget)
	Public MustOverride Sub EndCompose()
	Public MustOverride Function CreateRenderTarget(props As GraphicsRenderTargetProperties) As GraphicsRenderTarget
	Public MustOverride Sub DrawModel(props As GraphicsModelProperties)
	Public MustOverride Sub Flush()
	Public MustOverride Sub CopySurface(src As GraphicsSurface, dst As GraphicsSurface)
	Public MustOverride Sub DrawBitmap(props As BasicGraphics.GraphicsBitmapProperties)
	Public MustOverride Sub DrawText(t As BasicGraphics.GraphicsText, x As Single, y As Single)
	Public MustOverride Sub DrawRectangle(props As BasicGraphics.GraphicsRectangleProperties)
	Public MustOverride Sub FillRectangle(props As BasicGraphics.GraphicsRectangleProperties)
	Public MustOverride Sub DrawEllipse(props As BasicGraphics.GraphicsEllipseProperties)
	Public MustOverride Sub FillEllipse(props As BasicGraphics.GraphicsEllipseProperties)
	Public MustOverride Sub DrawLine(props As BasicGraphics.GraphicsLineProperties)
	Public MustOverride Sub DrawEffect(props As BasicGraphics.GraphicsDrawEffectProperties)
	Public MustOverride Sub DrawFillShape(props As BasicGraphics.GraphicsDrawShapeProperties)
End Class

Public MustInherit Class GraphicsSurface
	Public ReadOnly Property Properties As GraphicsSurfaceProperties
	Public Sub New(props As GraphicsSurfaceProperties)
		Properties = props
	End Sub
	Public ReadOnly Property Size As GraphicsSize
		Get
			Return Properties.Size
		End Get
	End Property
End Class

Public Class GraphicsSurfaceProperties
	Public Property Size As GraphicsSize
	Public Property PixelFormat As GraphicsPixelFormat
	Public Property AlphaType As GraphicsAlphaType
	Public Property Quality As Integer
	Public Shared Function Create(props As GraphicsRenderTargetProperties) As GraphicsSurfaceProperties
		Return New GraphicsSurfaceProperties With {.Size = props.Size, .PixelFormat = props.PixelFormat, .AlphaType = props.AlphaType, .Quality = props.Quality}
	End Function
End Class

Public Class GraphicsRenderTargetProperties
	Public Property Size As GraphicsSize
	Public Property PixelFormat As GraphicsPixelFormat
	Public Property AlphaType As GraphicsAlphaType
	Public Property Quality As Integer = 1
End Class

Public MustInherit Class GraphicsRenderTarget
	Public ReadOnly Property Surface As GraphicsSurface
	Public ReadOnly Property PanZoom As New GraphicsVector(0, 0, 1)
	Public Property BackgroundColor As ColorF
	Public Property ViewPortSize As GraphicsSize
	Public Sub New(surface As GraphicsSurface)
		Me.Surface = surface
	End Sub
	Public Sub SetPanZoom(v As GraphicsVector)
		_PanZoom = v
	End Sub
End Class

Public Class GraphicsModelProperties
	Public Property Surface As GraphicsSurface
	Public Property Transform As GraphicsTransformProperties
	Public Property Buffer As Object
	Public Property Location As GraphicsVector
	Public Property Dimensions As GraphicsVector
	Public Property Opacity As Single = 1
	Public Property AspectRatio As Single
	Public Property Wrap As GraphicsWrap
	Public Property CompositingMode As GraphicsCompositingMode
	Public Property MaskMode As GraphicsMaskMode
	Public Property Perspective As GraphicsPerspective
	Public Property Crop As GraphicsCrop
End Class

Public Class GraphicsCrop
	Public Property Range As GraphicsCropEdges
	Public Property Feather As GraphicsCropEdges
End Class

Public Structure GraphicsCropEdges
	Public X0, Y0, X1, Y1 As Single
	Public Sub New(x0 As Single, y0 As Single, x1 As Single, y1 As Single)
		Me.X0 = x0
		Me.Y0 = y0
		Me.X1 = x1
		Me.Y1 = y1
	End Sub
End Structure

Public MustInherit Class GraphicsResourceProperties
	Private ReadOnly m_Device As GraphicsDevice
	Private m_Resource As Object
	Public Sub New(device As GraphicsDevice)
		m_Device = device
	End Sub
	Public Function GetResource() As Object
		If m_Resource Is Nothing Then m_Resource = m_Device.CreateResource(Me)
		Return m_Resource
	End Function
End Class

Public Class GraphicsTransformProperties
	Inherits GraphicsResourceProperties
	Public ReadOnly Property OwnerScale As GraphicsVector
	Public Sub New(device As GraphicsDevice)
		MyBase.New(device)
	End Sub
	Public Sub SetOwnerScale(v As GraphicsVector)
		_OwnerScale = v
	End Sub
End Class

Public Structure ColorF
	Public R, G, B, A As Single
	Public Sub New(r As Single, g As Single, b As Single, a As Single)
		Me.R = r
		Me.G = g
		Me.B = b
		Me.A = a
	End Sub
End Structure

Public Structure GraphicsVector
	Public X, Y, Z As Single
	Public Sub New(x As Single, y As Single, z As Single)
		Me.X = x
		Me.Y = y
		Me.Z = z
	End Sub
End Structure

Public Structure GraphicsVector2
	Public X, Y As Single
	Public Sub New(x As Single, y As Single)
		Me.X = x
		Me.Y = y
	End Sub
End Structure

Public Structure GraphicsSize
	Public Width, Height As Integer
	Public Shared ReadOnly Empty As GraphicsSize
	Public Sub New(width As Integer, height As Integer)
		Me.Width = width
		Me.Height = height
	End Sub
	Public Shared Operator =(a As GraphicsSize, b As GraphicsSize) As Boolean
		Return a.Width = b.Width AndAlso a.Height = b.Height
	End Operator
	Public Shared Operator <>(a As GraphicsSize, b As GraphicsSize) As Boolean
		Return Not a = b
	End Operator
End Structure

Public Enum GraphicsWrap
	None
	Mirror
	Repeat
End Enum

Public Enum GraphicsAlphaType
	Premultiplied
	Straight
End Enum

Public Enum GraphicsCompositingMode
	Normal
	Replace_Destination
	Additive
End Enum

Public Enum GraphicsMaskMode
	None
	Conceal
	Reveal
End Enum

Public Enum GraphicsPerspective
	Orthographic
	Perspective
End Enum

Public Enum GraphicsPixelFormat
	BGRA
	A8
End Enum

Namespace BasicGraphics
	Public Class GraphicsBitmapProperties
	End Class
	Public Class GraphicsText
	End Class
	Public Class GraphicsRectangleProperties
	End Class
	Public Class GraphicsEllipseProperties
	End Class
	Public Class GraphicsLineProperties
	End Class
	Public Class GraphicsDrawEffectProperties
	End Class
	Public Class GraphicsDrawShapeProperties
	End Class
End Namespace
