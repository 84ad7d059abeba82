''' <summary>
''' The resource behind a model's GraphicsTransformProperties: a scaling by the owner scale, read at
''' each call because DrawModel sets it just before.
''' </summary>
Public Class D3D11Transform
	Private ReadOnly m_Props As GraphicsTransformProperties

	Public Sub New(props As GraphicsTransformProperties)
		m_Props = props
	End Sub

	Public ReadOnly Property Matrix As Matrix
		Get
			Dim s = m_Props.OwnerScale
			Return SlimDX.Matrix.Scaling(s.X, s.Y, s.Z)
		End Get
	End Property
End Class
