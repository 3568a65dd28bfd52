' Enquiry view of the service requests for one service item, built on the shared service item
' transaction history base. The line list is fetched lazily on first read, using the inherited Id,
' StartDate and EndDate. InvalidateData clears the list so the next read fetches it again. Both
' construction paths default the date range to the last year.
Namespace Service.Enquiry

    <Serializable()> _
  Public NotInheritable Class ServiceItemServiceRequests
  Inherits ServiceItemTransactionHistory(Of ServiceItemServiceRequests)


#Region " Properties and Methods "

#Region " Properties "
  Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of ServiceItemServiceRequestInfoList) = RegisterProperty(Of ServiceItemServiceRequestInfoList)(Function(x) x.LineList)
  Public ReadOnly Property LineList() As ServiceItemServiceRequestInfoList
    Get
      ' Checks FieldExists as well as Nothing, so the first read works even before the field has
      ' ever been loaded.
      If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
        LoadProperty(_LineListProperty, ServiceItemServiceRequestInfoList.GetList(Id, StartDate, EndDate))
      End If

      Return GetProperty(_LineListProperty)
    End Get
  End Property

#End Region

#End Region

#Region " Constructors "

    Private Sub New()
        MyBase.LoadProperty(Of Core.Enumerations.DateChoice)(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
    End Sub

#End Region

#Region " Data Access "

    Protected Overrides Sub DataPortal_Create()
        ' The default is set before the base DataPortal_Create runs, so base creation logic that
        ' reads the date range sees LastYear.
        MyBase.LoadProperty(Of Core.Enumerations.DateChoice)(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
        MyBase.DataPortal_Create()
    End Sub

    Public Overrides Sub InvalidateData()
        ' Setting the field to Nothing makes the next LineList read call GetList again, picking up
        ' any changed dates.
        LoadProperty(_LineListProperty, CType(Nothing, ServiceItemServiceRequestInfoList))
    End Sub

#End Region

End Class

End Namespace
