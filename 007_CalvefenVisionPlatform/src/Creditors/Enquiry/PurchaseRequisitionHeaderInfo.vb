' Holds the read-only header of one purchase requisition, extending the shared purchase
' transaction header with a status, the assessor, and the approval group's code and description.
' Child_Fetch fills every property from one reader row, but it takes the transaction type from its
' argument rather than from the row. PurchaseRequisitionHeaderInfoList supplies
' PurchaseRequisition as that argument when it builds each item. StatusName has no stored value
' and is worked out from Status each time it is read.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry
    <Serializable()> _
    Public NotInheritable Class PurchaseRequisitionHeaderInfo
    Inherits PurchaseTransactionHeaderInfo(Of PurchaseRequisitionHeaderInfo)


#Region " Business Properties "


#Region " Status Property "

        ''' <summary>
        ''' Registered so that Child_Fetch can set it through LoadProperty, since the public
        ''' property has no setter.
        ''' </summary>
        Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(c) c.Status)

        ''' <summary>
        ''' Gets the Status
        ''' </summary>
        Public ReadOnly Property Status() As PurchaseRequisitionStatus
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        Public ReadOnly Property StatusName() As String
            Get
                ' The g format yields the enumeration member's name, or the value's number as text
                ' when it matches no member, and ToFriendlyName then reformats that text. Nothing
                ' is cached, so the result always follows Status.
                Return Status.ToString("g").ToFriendlyName()
            End Get
        End Property

#End Region

#Region " Assessed By Property "

        Protected Shared ReadOnly _AssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssessedBy)

        ''' <summary>
        ''' Gets the Assessed By
        ''' </summary>
        Public ReadOnly Property AssessedBy() As String
            Get
                Return GetProperty(_AssessedByProperty)
            End Get
        End Property

#End Region

#Region " Approval Group Code Property "

        Protected Shared ReadOnly _ApprovalGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupCode)

        ''' <summary>
        ''' Gets the Approval Group Code
        ''' </summary>
        Public ReadOnly Property ApprovalGroupCode() As String
            Get
                Return GetProperty(_ApprovalGroupCodeProperty)
            End Get
        End Property

#End Region

#Region " Approval Group DescriptionProperty "

        Protected Shared ReadOnly _ApprovalGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupDescription)

        ''' <summary>
        ''' Gets the Name of the Approval Group
        ''' </summary>
        Public ReadOnly Property ApprovalGroupDescription() As String
            Get
                Return GetProperty(_ApprovalGroupDescriptionProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Business Rules "


#End Region


        Public Sub New()
            ' must use factory methods
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Shadows hides the base member of this name rather than overriding it, so a call made
        ''' through a base-class reference does not reach this method. It expects the reader to be
        ''' on a row that has every column named below.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal purchaseTransactionType As TransactionType)
            With edr
                ' type 
                LoadProperty(_TransactionTypeProperty, purchaseTransactionType)
                ' transaction
                LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionId"))
                ' Id and number come from the requisition-specific columns PurchaseRequisitionId
                ' and PurchaseRequisitionNumber.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseRequisitionNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                LoadProperty(_NoteProperty, .GetString("Notes"))
                '                analysis & project
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                ' Analysis, project and currency are each stored as an id with its own code and
                ' description. All three parts are read from separate columns of the same row
                ' rather than looked up.
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                'currency
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))

                ' The assessor and the approval group fields are loaded as plain strings straight
                ' from the row.
                LoadProperty(_AssessedByProperty, .GetString("AssessedBy"))
                LoadProperty(_ApprovalGroupCodeProperty, .GetString("ApprovalGroupCode"))
                LoadProperty(_ApprovalGroupDescriptionProperty, .GetString("ApprovalGroupDescription"))
                ' StatusId is converted to PurchaseRequisitionStatus here, and that value is what
                ' Status and StatusName then return.
                LoadProperty(_StatusProperty, .GetEnum(Of PurchaseRequisitionStatus)("StatusId"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

#End Region


    End Class


End Namespace
