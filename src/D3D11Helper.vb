''' <summary>
''' Camera for DrawModel: at the distance CreateProjectionDistance gives, the plane z = 0 spans y
''' -1..1, so a point (x, y, 0) lands at normalised device coordinates (x / aspect, y).
''' </summary>
Public Module D3D11Helper
	''' <summary>
	''' Vertical field of view in degrees; it is the same for every aspect.
	''' </summary>
	Public Function CreateProjectionDegrees(aspect As Single) As Single
		Return 45
	End Function

	Public Function CreateProjectionDistance(degrees As Single) As Single
		Return CSng(1 / Math.Tan(degrees * Math.PI / 360))
	End Function

	''' <summary>
	''' Near and far planes lie a hundredfold either side of the camera distance.
	''' </summary>
	Public Function CreateProjectionMatrix(aspect As Single, degrees As Single) As Matrix
		Dim distance = CreateProjectionDistance(degrees)
		Return Matrix.PerspectiveFovLH(CSng(degrees * Math.PI / 180), aspect, distance / 100, distance * 100)
	End Function

	Public Function CreateViewMatrix(distance As Single) As Matrix
		Return Matrix.LookAtLH(New Vector3(0, 0, -distance), New Vector3(0, 0, 0), New Vector3(0, 1, 0))
	End Function
End Module
