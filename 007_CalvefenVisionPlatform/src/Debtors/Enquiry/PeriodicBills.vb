' Enquiry object for one id that holds header and line lists for periodic bills, each fetched only
' on first read. Fetching stores only the id. InvalidateData clears both cached lists, so the next
' read of HeaderList or LineList queries again with the same id.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Enquiry
<Serializable()> _
Public Class PeriodicBills
  Inherits CalvefenBusinessBase(Of PeriodicBills)
  Implements Platform.Enquiry.IInvalidateViewData

  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

  Public Overrides ReadOnly Property Id As Integer
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property

  Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PeriodicBillsHeaderInfoList) = RegisterProperty(Of PeriodicBillsHeaderInfoList)(Function(c) c.HeaderList)

  Public ReadOnly Property HeaderList() As PeriodicBillsHeaderInfoList
    Get
      ' The list is loaded only when it is read while unset. This keeps the fetch cheap, and a
      ' cleared property triggers a reload.
      If ReadProperty(_HeaderListProperty) Is Nothing Then
        LoadProperty(_HeaderListProperty, PeriodicBillsHeaderInfoList.GetList(Id))
      End If
      Return GetProperty(_HeaderListProperty)
    End Get
  End Property

  Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PeriodicBillsLineInfoList) = RegisterProperty(Of PeriodicBillsLineInfoList)(Function(c) c.LineList)

  Public ReadOnly Property LineList() As PeriodicBillsLineInfoList
    Get
      If ReadProperty(_LineListProperty) Is Nothing Then
        LoadProperty(_LineListProperty, PeriodicBillsLineInfoList.GetList(Id))
      End If
      Return GetProperty(_LineListProperty)
    End Get
  End Property

#Region " constructors "

  Private Sub New()
    'prevent direct creation
  End Sub

#End Region

#Region " DataPortal "

  Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of PeriodicBills, Integer))
    LoadProperty(Of Integer)(_IdProperty, criteria.Value)
  End Sub

#End Region

#Region " IInvalidate "

  ''' <summary>
  ''' Setting both lists to Nothing is what makes the getters reload. Id is kept, so the reloads
  ''' fetch data for the same record.
  ''' </summary>
  Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
    LoadProperty(_HeaderListProperty, Nothing)
    LoadProperty(_LineListProperty, Nothing)
  End Sub

#End Region

End Class
End Namespace
