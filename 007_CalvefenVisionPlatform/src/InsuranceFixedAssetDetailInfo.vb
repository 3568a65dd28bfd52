''' <summary>
''' Declares InsuranceFixedAssetDetailInfo and InsuranceFixedAssetDetailInfoList, both without
''' members.
''' </summary>
Public Class InsuranceFixedAssetDetailInfo
End Class
Public Class InsuranceFixedAssetDetailInfoList

End Class
