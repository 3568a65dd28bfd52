' Read-only enquiry objects for one customer: opportunity history, head-office branches, delivery
' methods, and thin subclasses of generic cashbook, service, activity, casefile and contract
' enquiries that pin the ledger or object type to the debtor and customer case. The three lists
' share one load pattern: unlock the list, run a command against the Platform connection, and turn
' each reader row into an item through that item's GetObject, then lock the list again.
' OpportunityInfoList is fetched as a root object through DataPortal_Fetch. CustomerBranchInfoList
' and DeliveryMethodInfoList are fetched as children through Child_Fetch, and each of their rows
' goes through FetchChild into the item's own Child_Fetch.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry
<Serializable()> _
Public NotInheritable Class OpportunityInfoList
    Inherits CalvefenReadOnlyListBase(Of OpportunityInfoList, OpportunityInfo)

    ''' <summary>
    ''' Private so instances come only from GetList through the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#Region " Factory "
    Friend Shared Function GetList(ByVal CustomerId As Integer) As OpportunityInfoList
        ' Fetch, not FetchChild, so the portal routes to DataPortal_Fetch below with the customer
        ' id wrapped as criteria.
        Return DataPortal.Fetch(Of OpportunityInfoList)(New SingleCriteria(Of OpportunityInfoList, Integer)(CustomerId))
    End Function
#End Region

#Region " Server side DataPortal "
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OpportunityInfoList, Integer))

        ' Adding to a read-only list is refused, so it is unlocked first, and list-changed events
        ' are muted so bound views are not notified once per row; both are restored after the
        ' reader closes.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getOpportunityHistory]"
                cmd.Parameters.AddWithValue("@CustomerId", criteria.Value)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        ' Items keep the row order the procedure returns; nothing here sorts or
                        ' removes duplicates.
                        Me.Add(OpportunityInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub
#End Region

End Class

''' <summary>
''' Represents a Cashbook History object.
''' </summary>
<Serializable()> _
Public Class CashbookHistory
    Inherits Common.Enquiry.CashbookHistory(Of CashbookHistory)

    ''' <summary>
    ''' Initialised to the debtor ledger and never assigned elsewhere here, so LedgerType is fixed
    ''' for this subclass.
    ''' </summary>
    Private _LedgerType As Core.Enumerations.LedgerType = Core.Enumerations.LedgerType.DebtorLedger

    Public Overrides ReadOnly Property LedgerType() As Core.Enumerations.LedgerType
        Get
            Return _LedgerType
        End Get
    End Property

End Class

''' <summary>
''' Represents a Service History object.
''' </summary>
<Serializable()> _
Public NotInheritable Class ServiceHistory
    Inherits Service.Enquiry.ServiceHistory(Of ServiceHistory)

#Region " Properties & Methods "

    ''' <summary>
    ''' Fixes the object type the generic service history reports to Customer.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return Core.Enumerations.ObjectType.Customer
        End Get
    End Property


#End Region

End Class

''' <summary>
''' Represents a Customer Activity History enquiry.
''' </summary>
''' <remarks>Inherits from the Generic Activity History enquiry</remarks>
<Serializable()> _
Public Class ActivityHistory
    Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistory)

    ''' <summary>
    ''' Fixes the object type of the generic activity history to Customer.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return Core.Enumerations.ObjectType.Customer
        End Get
    End Property

End Class

''' <summary>
''' Represents the Branch information for a Customer
''' </summary>
<Serializable()> _
Public Class CustomerBranchInfo
    Inherits CalvefenReadOnlyBase(Of CustomerBranchInfo)

    ''' <summary>
    ''' Filled from the CustomerId column of the branch row, not from a separate branch key.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)

    Private Shared _CodeDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CodeDescription)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property CodeDescription() As String
        Get
            Return GetProperty(_CodeDescriptionProperty)
        End Get
    End Property

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Called once per row by CustomerBranchInfoList.Child_Fetch; FetchChild hands the reader,
    ''' already on that row, to Child_Fetch, which reads fields but does not advance the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomerBranchInfo
        Return DataPortal.FetchChild(Of CustomerBranchInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("CustomerId"))

        ' Code and Name are merged into one display string by the shared formatter rather than
        ' kept as two properties.
        LoadProperty(_CodeDescriptionProperty, Commands.CommonCommands.FormatCodeAndDescription(edr.GetString("Code"), edr.GetString("Name")))
    End Sub

End Class

''' <summary>
''' Represents a list of Customer Branches
''' </summary>
<Serializable()> _
Public Class CustomerBranchInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomerBranchInfoList, CustomerBranchInfo)

    Private Sub New()

    End Sub

#Region " Factory "
    ''' <summary>
    ''' parentId is the head-office customer id; FetchChild routes to Child_Fetch below and loads
    ''' the list as a child of its parent object.
    ''' </summary>
    Friend Shared Function GetList(ByVal parentId As Integer) As CustomerBranchInfoList
        Return DataPortal.FetchChild(Of CustomerBranchInfoList)(parentId)
    End Function
#End Region

#Region " Server side DataPortal "
    Private Shadows Sub Child_Fetch(ByVal parentId As Integer)
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Only a positive parentId builds the query and adds the parameter.
                If parentId > 0 Then
                    ' Only fixed column and table names are formatted in, and the id stays a
                    ' parameter. The result reads "SELECT BO.CustomerId, BO.Code, BO.Name FROM
                    ' [dr].[Customer] AS BO LEFT OUTER JOIN [dr].[Customer] AS HO ON
                    ' BO.HeadOfficeId = HO.CustomerId WHERE BO.HeadOfficeId = @HeadOfficeId". It
                    ' returns every customer whose head office is parentId, and the left join
                    ' keeps each such row even when no head-office match is found.
                    cmd.CommandText = String.Format("SELECT BO.{0}, BO.{1}, BO.{2}
                                  FROM {3} AS BO 
                                  LEFT OUTER JOIN {4} AS HO 
                                    ON BO.{5} = HO.{6}
                                 WHERE BO.{7} = @HeadOfficeId ", "CustomerId", "Code", "Name", "[dr].[Customer]", "[dr].[Customer]", "HeadOfficeId", "CustomerId", "HeadOfficeId")

                    cmd.Parameters.AddWithValue("@HeadOfficeId", parentId)
                End If
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(CustomerBranchInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub
#End Region

End Class

''' <summary>
''' Represents a Customer Casefile History enquiry.
''' </summary>
''' <remarks>Inherits from the Generic Casefile History enquiry</remarks>
<Serializable()> _
Public Class CaseFileHistory
    Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistory)

#Region " Properties & Methods "

    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return Core.Enumerations.ObjectType.Customer
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Represents a Customer Contract enquiry.
''' </summary>
''' <remarks>Inherits from the Generic Contract enquiry</remarks>
<Serializable()>
Public Class ContractEnquiry
    Inherits Common.Enquiry.ContractEnquiry(Of ContractEnquiry)

#Region " Properties & Methods "

    ''' <summary>
    ''' Initialised to Customer and never reassigned here, so ContractEnquiry always reports
    ''' Customer.
    ''' </summary>
    Private _ObjectType As Core.Enumerations.ObjectType = Core.Enumerations.ObjectType.Customer

    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return _ObjectType
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Represents a Customer Delivery Method enquiry.
''' </summary>
<Serializable()> _
Public NotInheritable Class DeliveryMethodInfo
    Inherits CalvefenReadOnlyBase(Of DeliveryMethodInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Id holds the CustomerDeliveryMethodId of the customer's link row, while DeliveryMethod holds
    ''' the DeliveryMethodId it points to.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)
    Private Shared ReadOnly _DeliveryMethodCodeAndDescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.DeliveryMethodCodeAndDescription)
    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.AccountNumber)
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Priority)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Public ReadOnly Property DeliveryMethod() As Integer
        Get
            Return GetProperty(_DeliveryMethodProperty)
        End Get
    End Property
    Public ReadOnly Property DeliveryMethodCodeAndDescription() As String
        Get
            Return GetProperty(_DeliveryMethodCodeAndDescriptionProperty)
        End Get
    End Property
    Public ReadOnly Property AccountNumber() As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
    End Property

#End Region

#Region " Factory "

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Called once per reader row by DeliveryMethodInfoList.Child_Fetch; the reader is passed on to
    ''' Child_Fetch unchanged.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DeliveryMethodInfo
        Return DataPortal.FetchChild(Of DeliveryMethodInfo)(dr)
    End Function

#End Region

#Region " Server-side CSLA Enquiry "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("CustomerDeliveryMethodId"))
        LoadProperty(_DeliveryMethodProperty, edr.GetInteger("DeliveryMethodId"))
        ' Formatted inline rather than through the shared formatter, so Code "A1" with Description
        ' "Post" gives "A1 (Post)".
        LoadProperty(_DeliveryMethodCodeAndDescriptionProperty, String.Format("{0} ({1})", edr.GetString("Code"), edr.GetString("Description")))
        LoadProperty(_AccountNumberProperty, edr.GetString("AccountNumber"))
        ' Priority is stored as read; the list does not sort by it, so ordering comes from the
        ' procedure.
        LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
    End Sub

#End Region
End Class

''' <summary>
''' Child list of one customer's delivery methods, loaded in-process through FetchChild.
''' </summary>
<Serializable()> _
Public NotInheritable Class DeliveryMethodInfoList
    Inherits CalvefenReadOnlyListBase(Of DeliveryMethodInfoList, DeliveryMethodInfo)

#Region " Hide Core Methods "

    Private Sub New()

    End Sub


#End Region


#Region " Factory Methods "

    Friend Shared Function GetList(ByVal customerId As Integer) _
    As DeliveryMethodInfoList
        Return DataPortal.FetchChild(Of DeliveryMethodInfoList)(customerId)
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Shadows replaces the base Child_Fetch so the portal calls this overload with the customer
    ''' id. It uses the same unlock, read and relock pattern as the other lists.
    ''' </summary>
    Private Shadows Sub Child_Fetch(ByVal customerId As Integer)
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getCustomerDeliveryMethodEnquiry]"
                cmd.Parameters.AddWithValue("@CustomerId", customerId)
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(DeliveryMethodInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class


End Namespace
