' Declares the service module's concrete history enquiries, each binding a generic history base to
' one object type. Each constructor assigns ObjectTypeId, which the class keeps in its own backing
' field behind an overridable property. The three journal classes derive from
' ServiceJournalHistory, which passes ObjectTypeId to ServiceJournalLineInfoList.GetList when it
' first loads lines. That value becomes the stored procedure's @ObjectType, so item, model and
' request journals share one query. The stock transfer and timesheet classes bind shared bases
' from the Common enquiry namespace the same way.
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

  Public Class ServiceItemStockTransferHistory
    Inherits Common.Enquiry.StockTransferHistory(Of ServiceItemStockTransferHistory)

    ''' <summary>
    ''' The object type is assigned here, at construction, so any code in the base that reads the
    ''' override later sees ServiceItem.
    ''' </summary>
    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceItem
    End Sub

    ''' <summary>
    ''' Each class holds its own field because the base only declares ObjectTypeId. The setter lets
    ''' a caller change the type after construction.
    ''' </summary>
    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class


  ''' <summary>
  ''' Same pattern as the service item transfer history, but fixed to ServiceModel.
  ''' </summary>
  Public Class ServiceModelStockTransferHistory
    Inherits Common.Enquiry.StockTransferHistory(Of ServiceModelStockTransferHistory)

    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceModel
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class


  ''' <summary>
  ''' Binds the shared timesheet history to ServiceModel. It is the only timesheet variant declared
  ''' in this file.
  ''' </summary>
  Public Class ServiceModelTimeSheetHistory
    Inherits Common.Enquiry.TimesheetHistory(Of ServiceModelTimeSheetHistory)

    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceModel
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class


  Public Class ServiceModelJournalHistory
    Inherits ServiceJournalHistory(Of ServiceModelJournalHistory)

    ''' <summary>
    ''' ServiceJournalHistory reads ObjectTypeId only when LineList is first loaded. Setting it in
    ''' the constructor therefore fixes the object type used for the first line fetch.
    ''' </summary>
    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceModel
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class

  Public Class ServiceItemJournalHistory
    Inherits ServiceJournalHistory(Of ServiceItemJournalHistory)

    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceItem
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' Service requests get only a journal history here, with ServiceRequest passed through to the
  ''' journal line query.
  ''' </summary>
  Public Class ServiceRequestJournalHistory
    Inherits ServiceJournalHistory(Of ServiceRequestJournalHistory)

    Public Sub New()
      ObjectTypeId = Enumerations.ObjectType.ServiceRequest
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
      Get
        Return _ObjectTypeId
      End Get
      Set(value As Enumerations.ObjectType)
        _ObjectTypeId = value
      End Set
    End Property

  End Class

End Namespace
