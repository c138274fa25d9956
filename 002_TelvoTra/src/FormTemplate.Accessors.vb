' The accessors of the template's rules, zones and pages.

Partial Friend NotInheritable Class FormTemplate

    Partial Public NotInheritable Class ValidationRule
        Public Function GetZone() As Zone
            Return ruleZone
        End Function

        Public Sub SetZone(ByVal value As Zone)
            ruleZone = value
        End Sub

        Public Function GetCompareType() As CompareType
            Return ruleCompareType
        End Function

        Public Sub SetCompareType(ByVal value As CompareType)
            ruleCompareType = value
        End Sub

        Public Function GetCheckValue() As Object
            Return checkValue
        End Function

        Public Sub SetCheckValue(ByVal value As Object)
            checkValue = value
        End Sub

        Public Function GetAreaCode() As Integer
            Return areaCode
        End Function

        Public Sub SetAreaCode(ByVal value As Integer)
            areaCode = value
        End Sub

        Public Function GetAcceptInverted() As Boolean
            Return acceptInverted
        End Function

        Public Sub SetAcceptInverted(ByVal value As Boolean)
            acceptInverted = value
        End Sub
    End Class

    Partial Public NotInheritable Class Zone
        Public Function GetId() As Integer
            Return zoneId
        End Function

        Public Sub SetId(ByVal value As Integer)
            zoneId = value
        End Sub

        Public Function GetName() As String
            Return zoneName
        End Function

        Public Sub SetName(ByVal value As String)
            zoneName = value
        End Sub

        Public Function GetRegionType() As RegionType
            Return zoneRegionType
        End Function

        Public Sub SetRegionType(ByVal value As RegionType)
            zoneRegionType = value
        End Sub

        Public Function GetBarcodeType() As BarcodeType
            Return zoneBarcodeType
        End Function

        Public Sub SetBarcodeType(ByVal value As BarcodeType)
            zoneBarcodeType = value
        End Sub

        Public Function GetPageNumber() As Integer
            Return pageNumber
        End Function

        Public Sub SetPageNumber(ByVal value As Integer)
            pageNumber = value
        End Sub

        Public Function GetLocation() As PointF
            Return zoneLocation
        End Function

        Public Sub SetLocation(ByVal value As PointF)
            zoneLocation = value
        End Sub

        Public Function GetSize() As SizeF
            Return zoneSize
        End Function

        Public Sub SetSize(ByVal value As SizeF)
            zoneSize = value
        End Sub
    End Class

    Partial Public NotInheritable Class TemplatePage
        Public Function GetSize() As Size
            Return pageSize
        End Function

        Public Function GetImage() As Drawing.Image
            Return pageImage
        End Function

        Public Sub SetImage(ByVal value As Drawing.Image)
            pageImage = value
        End Sub

        Public Sub SetOcrContent(ByVal value As TelvoTra.FTR.OCRContent)
            ocrContent = value
        End Sub

        Public Sub SetSelections(ByVal value As PreparedSelection)
            selections = value
        End Sub
    End Class
End Class
