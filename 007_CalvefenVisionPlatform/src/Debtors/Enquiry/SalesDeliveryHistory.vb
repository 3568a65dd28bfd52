Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Enquiry
<Serializable()> Public Class SalesDeliveryHistory
    Inherits SalesTransactionHistory(Of SalesDeliveryHistory)

#Region "Properties"

    Private Shared ReadOnly _HeaderListProperty As Csla.PropertyInfo(Of
      SalesDeliveryHeaderInfoList) =
      Csla.Core.BusinessBase.RegisterProperty(Of SalesDeliveryHeaderInfoList)(GetType(SalesDeliveryHistory), New Csla.PropertyInfo(Of SalesDeliveryHeaderInfoList)("HeaderList"))

    ''' <summary>
    ''' List of Sales Item information.
    ''' </summary>
    ''' <returns>HeaderInfoobject containting details of Sales Transactions.</returns>
    Public ReadOnly Property HeaderList() As SalesDeliveryHeaderInfoList
        Get
            ' IMPORTANT! - You must only load values actually used
            ' in the process of this method.  Otherwise unecessary
            ' database access will be made.
            If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                ' Loaded on first read, or again after InvalidateData clears it. Id is passed as
                ' the customer id, with the dates current at load time. Changing the dates alone
                ' does not reload the list.
                LoadProperty(_HeaderListProperty, SalesDeliveryHeaderInfoList.GetList(Id, StartDate, EndDate))
            End If

            Return GetProperty(_HeaderListProperty)
        End Get
    End Property

    Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of
      SalesDeliveryLineInfoList) =
      Csla.Core.BusinessBase.RegisterProperty(Of SalesDeliveryLineInfoList)(GetType(SalesDeliveryHistory), New Csla.PropertyInfo(Of SalesDeliveryLineInfoList)("LineList"))

    ''' <summary>
    ''' List of Sales Item information.
    ''' </summary>
    ''' <returns>LineInfo objects containting details of Sales Transactions.</returns>
    Public ReadOnly Property LineList() As SalesDeliveryLineInfoList
        Get
            ' IMPORTANT! - You must only load values actually used
            ' in the process of this method.  Otherwise unecessary
            ' database access will be made.
            If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                ' Fetched separately from HeaderList, so each list costs its own database call and
                ' only when it is read.
                LoadProperty(_LineListProperty, SalesDeliveryLineInfoList.GetList(Id, _
                                                                                  StartDate, EndDate))
            End If

            Return GetProperty(_LineListProperty)
        End Get
    End Property

#End Region

#Region "Constructors"

    ' constructor is private to force use of object via factory methods.
    Private Sub New()

    End Sub

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesDeliveryHistory, Integer))

        LoadProperty(_IdProperty, criteria.Value)

        ' A newly fetched history defaults to last month. The rules are checked straight away so
        ' its validity reflects this default before any edit.
        LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)

        Me.ValidationRules.CheckRules(_DateRangeProperty)
    End Sub

    ''' <summary>
    ''' Clears both lists so the next read of HeaderList or LineList fetches again with the current
    ''' customer and dates.
    ''' </summary>
    Public Overrides Sub InvalidateData()
        'Clear any lists
        LoadProperty(_HeaderListProperty, CType(Nothing, SalesDeliveryHeaderInfoList))
        LoadProperty(_LineListProperty, CType(Nothing, SalesDeliveryLineInfoList))
    End Sub


#End Region


End Class
End Namespace
