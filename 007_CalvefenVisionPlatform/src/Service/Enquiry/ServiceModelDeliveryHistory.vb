' Delivery history enquiry for one service model. The line list is fetched on first read with the
' inherited Id and date range, and cached until InvalidateData clears it.
Namespace Service.Enquiry

    <Serializable()> _
  Public NotInheritable Class ServiceModelDeliveryHistory
    Inherits ServiceModelTransactionHistory(Of ServiceModelDeliveryHistory)
    Implements Platform.Enquiry.IInvalidateViewData

#Region " Properties and Methods "

#Region " Properties "
    Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of ServiceModelDeliveryLineInfoList) = RegisterProperty(Of ServiceModelDeliveryLineInfoList)(Function(x) x.LineList)
    Public ReadOnly Property LineList() As ServiceModelDeliveryLineInfoList
      Get
        ' Only Nothing is tested, so a cleared or never-loaded field triggers a fetch with the
        ' current StartDate and EndDate.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, ServiceModelDeliveryLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property


#End Region

#End Region

#Region " Authorisation Rules "


#End Region

#Region " Data Access "

    Public Overrides Sub InvalidateData()
        LoadProperty(_LineListProperty, CType(Nothing, ServiceModelDeliveryLineInfoList))

    End Sub
#End Region
  End Class

End Namespace
