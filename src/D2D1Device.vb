''' <summary>
''' The device D2DFactory hands to the engine; D3D11Context runs on it.
''' </summary>
Public Class D2D1Device
	Inherits D3D11Device
	Public Sub New(fps As GraphicsRational, useWarp As Boolean)
		MyBase.New(fps, useWarp)
	End Sub
End Class
