' The other halves of FormTemplate's nested classes: their accessors.

Partial Friend NotInheritable Class FormTemplate

	Partial Public NotInheritable Class Region
		Public Function GetRegionName() As String
			Return mRegionName
		End Function

		Public Sub SetRegionName(ByVal value As String)
			mRegionName = value
		End Sub

		Public Function GetRegionType() As RegionType
			Return mRegionType
		End Function

		Public Sub SetRegionType(ByVal value As RegionType)
			mRegionType = value
		End Sub

		Public Function GetBarcodeType() As BarcodeType
			Return mBarcodeType
		End Function

		Public Sub SetBarcodeType(ByVal value As BarcodeType)
			mBarcodeType = value
		End Sub

		Public Function GetIndex() As Integer
			Return mIndex
		End Function

		Public Sub SetIndex(ByVal value As Integer)
			mIndex = value
		End Sub

		Public Function GetRegionId() As Integer
			Return mRegionId
		End Function

		Public Sub SetRegionId(ByVal value As Integer)
			mRegionId = value
		End Sub

		Public Function GetPosition() As PointF
			Return mPosition
		End Function

		Public Sub SetPosition(ByVal value As PointF)
			mPosition = value
		End Sub

		Public Function GetRegionSize() As SizeF
			Return mRegionSize
		End Function

		Public Sub SetRegionSize(ByVal value As SizeF)
			mRegionSize = value
		End Sub
	End Class

	Partial Public NotInheritable Class RegionCondition
		Public Function GetRegion() As Region
			Return mRegion
		End Function

		Public Sub SetRegion(ByVal value As Region)
			mRegion = value
		End Sub

		Public Function GetCompareType() As CompareType
			Return mCompareType
		End Function

		Public Sub SetCompareType(ByVal value As CompareType)
			mCompareType = value
		End Sub

		Public Function GetStringValue() As Object
			Return mStringValue
		End Function

		Public Sub SetStringValue(ByVal value As Object)
			mStringValue = value
		End Sub

		Public Function GetThreshold() As Integer
			Return mThreshold
		End Function

		Public Sub SetThreshold(ByVal value As Integer)
			mThreshold = value
		End Sub

		Public Function GetCaseSensitive() As Boolean
			Return mCaseSensitive
		End Function

		Public Sub SetCaseSensitive(ByVal value As Boolean)
			mCaseSensitive = value
		End Sub
	End Class

	Partial Public NotInheritable Class PageImage
		Public Function GetSize() As Size
			Return mSize
		End Function

		Public Function GetImage() As Image
			Return mImage
		End Function

		Public Sub SetImage(ByVal value As Image)
			mImage = value
		End Sub

		Public Sub SetOcrContent(ByVal value As TelvoTra.FTR.OCRContent)
			mOcrContent = value
		End Sub

		Public Sub SetLayout(ByVal value As PageLayout2)
			mLayout = value
		End Sub
	End Class

End Class
