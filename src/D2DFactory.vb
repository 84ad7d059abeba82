' Builds D2D1Device instances at the stored frame rate, passing each the result of UseWarp, which
' subclasses may override to return True.
Imports GraphicsEngine
Imports GraphicsEngine.D2DBase
Imports GraphicsEngine.BasicGraphics

Public Class D2DFactory
	Inherits GraphicsFactory
	Public Sub New(fps As GraphicsRational)
		MyBase.New(fps)
	End Sub
	Protected Overridable Function UseWarp() As Boolean
		Return False
	End Function


	Public Overrides Function CreateDevice() As GraphicsEngine.GraphicsDevice
		Return New D2D1Device(m_FPS, UseWarp())
	End Function

End Class
