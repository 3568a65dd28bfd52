Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Creditors.Enquiry
  ''' <summary>
  ''' Contains details of Purchase Saved Transaction History (both headers and lines).
  ''' </summary>
  ''' <seealso cref="PurchaseTransactionHistory(Of T)"/>
  <Serializable()>
  Public Class PurchaseSavedTransactionHistory
    Inherits PurchaseTransactionHistory(Of PurchaseSavedTransactionHistory)

#Region " Business Properties "
    Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PurchaseSavedTransactionHeaderInfoList) = RegisterProperty(Of PurchaseSavedTransactionHeaderInfoList)(GetType(PurchaseSavedTransactionHistory), New PropertyInfo(Of PurchaseSavedTransactionHeaderInfoList)("HeaderList"))
    ''' <summary>
    ''' Gets the header list.
    ''' </summary>
    Public ReadOnly Property HeaderList() As PurchaseSavedTransactionHeaderInfoList
      Get
        ' The list loads on first use and again after InvalidateData sets it to Nothing. It uses
        ' the current Id as the supplier and the current dates, so a changed range is seen only
        ' after invalidating.
        If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
          LoadProperty(_HeaderListProperty, PurchaseSavedTransactionHeaderInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_HeaderListProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseSavedTransactionLineInfoList) = RegisterProperty(Of PurchaseSavedTransactionLineInfoList)(GetType(PurchaseSavedTransactionHistory), New PropertyInfo(Of PurchaseSavedTransactionLineInfoList)("LineList"))
    ''' <summary>
    ''' Gets the line list.
    ''' </summary>
    Public ReadOnly Property LineList() As PurchaseSavedTransactionLineInfoList
      Get
        If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, PurchaseSavedTransactionLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

#End Region

#Region "Constructors"
    Private Sub New()
      ' The default range is last year. DataPortal_Create repeats this before the base call so a
      ' newly created object gets it too.
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastYear)
    End Sub
#End Region


    ''' <summary>
    ''' Creates a new instance of the object
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastYear)
      MyBase.DataPortal_Create()
    End Sub
    ''' <summary>
    ''' invalidates the state of this object by clearing the cached data.
    ''' </summary>
    Public Overrides Sub InvalidateData()
      ' Nothing, not a removed field, marks the lists as unloaded. The cast gives Nothing the
      ' list's type for the generic LoadProperty.
      LoadProperty(_HeaderListProperty, DirectCast(Nothing, PurchaseSavedTransactionHeaderInfoList))
      LoadProperty(_LineListProperty, DirectCast(Nothing, PurchaseSavedTransactionLineInfoList))
    End Sub
  End Class
End Namespace
