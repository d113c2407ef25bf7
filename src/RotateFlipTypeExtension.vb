''' <summary>
''' Maps an image orientation, held as a System.Drawing RotateFlipType, to the orientation produced
''' by one more action: a 90-degree clockwise turn, a horizontal mirror or a vertical mirror. Each
''' function is a fixed lookup over the eight distinct orientations, so its result can be passed
''' back in to chain actions.
''' </summary>
Module RotateFlipTypeExtension
	Public Function RotateClockwise(ByVal currentType As RotateFlipType) As RotateFlipType
		Dim result As RotateFlipType
		Select Case currentType
			Case RotateFlipType.RotateNoneFlipNone
				result = RotateFlipType.Rotate90FlipNone
			Case RotateFlipType.Rotate90FlipNone
				result = RotateFlipType.Rotate180FlipNone
			Case RotateFlipType.Rotate180FlipNone
				result = RotateFlipType.Rotate270FlipNone
			Case RotateFlipType.Rotate270FlipNone
				result = RotateFlipType.RotateNoneFlipNone
			' The enum applies its flip after its rotation, so a clockwise turn on a mirrored
			' image moves the stored rotation backwards: RotateNoneFlipX becomes Rotate270FlipX,
			' and four calls starting from Rotate90FlipX return to it.
			Case RotateFlipType.RotateNoneFlipX
				result = RotateFlipType.Rotate270FlipX
			Case RotateFlipType.Rotate90FlipX
				result = RotateFlipType.RotateNoneFlipX
			Case RotateFlipType.Rotate180FlipX
				result = RotateFlipType.Rotate90FlipX
			Case RotateFlipType.Rotate270FlipX
				result = RotateFlipType.Rotate180FlipX
		End Select
		' A value that matches no case leaves result at its default, RotateNoneFlipNone.
		Return result
	End Function
	Public Function FlipHorizontal(ByVal currentType As RotateFlipType) As RotateFlipType
		Dim result As RotateFlipType
		' Toggles only the X flip and keeps the rotation, so two calls restore the input.
		Select Case currentType
			Case RotateFlipType.RotateNoneFlipNone
				result = RotateFlipType.RotateNoneFlipX
			Case RotateFlipType.Rotate90FlipNone
				result = RotateFlipType.Rotate90FlipX
			Case RotateFlipType.Rotate180FlipNone
				result = RotateFlipType.Rotate180FlipX
			Case RotateFlipType.Rotate270FlipNone
				result = RotateFlipType.Rotate270FlipX
			Case RotateFlipType.RotateNoneFlipX
				result = RotateFlipType.RotateNoneFlipNone
			Case RotateFlipType.Rotate90FlipX
				result = RotateFlipType.Rotate90FlipNone
			Case RotateFlipType.Rotate180FlipX
				result = RotateFlipType.Rotate180FlipNone
			Case RotateFlipType.Rotate270FlipX
				result = RotateFlipType.Rotate270FlipNone
		End Select
		Return result
	End Function
	Public Function FlipVertical(ByVal currentType As RotateFlipType) As RotateFlipType
		Dim result As RotateFlipType
		' A vertical mirror equals a horizontal mirror plus a 180-degree turn, so each case
		' toggles the flip and shifts the rotation by 180; for example, Rotate90FlipNone becomes
		' Rotate270FlipX.
		Select Case currentType
			Case RotateFlipType.RotateNoneFlipNone
				result = RotateFlipType.Rotate180FlipX
			Case RotateFlipType.Rotate90FlipNone
				result = RotateFlipType.Rotate270FlipX
			Case RotateFlipType.Rotate180FlipNone
				result = RotateFlipType.RotateNoneFlipX
			Case RotateFlipType.Rotate270FlipNone
				result = RotateFlipType.Rotate90FlipX
			Case RotateFlipType.RotateNoneFlipX
				result = RotateFlipType.Rotate180FlipNone
			Case RotateFlipType.Rotate90FlipX
				result = RotateFlipType.Rotate270FlipNone
			Case RotateFlipType.Rotate180FlipX
				result = RotateFlipType.RotateNoneFlipNone
			Case RotateFlipType.Rotate270FlipX
				result = RotateFlipType.Rotate90FlipNone
		End Select
		Return result
	End Function
End Module
