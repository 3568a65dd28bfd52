' Represents one purchase requisition row on an approval screen, read-only, filled from a data
' reader that the approval list supplies. Child_Fetch maps the reader columns into private fields
' that the read-only properties return. CreatePurchaseOrder turns the requisition into a purchase
' order and then reloads this row from the database. RefreshSelf reuses Child_Fetch for that
' reload and raises a change event so that bound views redraw. GetPurchaseRequisitionStatus reads
' the status currently stored in the database, not the value cached when the row was loaded.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class PurchaseRequisitionApprovalInfo
        Inherits CalvefenReadOnlyBase(Of PurchaseRequisitionApprovalInfo)

#Region " Variable "

        Private _Id As Integer
        Private _PurchaseRequisitionNumber As String
        Private _TransactionDate As Date
        Private _DeliveryDate As Date
        Private _CreatedBy As String
        Private _LocationCode As String
        Private _LocationDescription As String

        Private _SupplierCode As String
        Private _SupplierName As String

        Private _Total As Decimal
        ''' <summary>
        ''' Raw status as loaded; _Status holds its display text.
        ''' </summary>
        Private _StatusId As PurchaseRequisitionStatus
        ''' <summary>
        ''' Derived in Child_Fetch from the name of the status enum member, never read from its own
        ''' column.
        ''' </summary>
        Private _Status As String
        Private _AssessedBy As String

        Private _ApprovalGroupCode As String
        Private _ApprovalGroupDescription As String
        Private _SupplierId As Integer
        Private _Notes As String
        Private _UserId As Integer


        Private _NextAssessor As String
        Private _TabPosition As Integer
#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property PurchaseRequisitionNumber() As String
            Get
                Return _PurchaseRequisitionNumber
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return _TransactionDate
            End Get
        End Property

        Public ReadOnly Property DeliveryDate() As Date
            Get
                Return _DeliveryDate
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return _CreatedBy
            End Get
        End Property

        Public ReadOnly Property LocationCode() As String
            Get
                Return _LocationCode
            End Get
        End Property

        Public ReadOnly Property LocationDescription() As String
            Get
                Return _LocationDescription
            End Get
        End Property

        Public ReadOnly Property SupplierCode() As String
            Get
                Return _SupplierCode
            End Get
        End Property

        Public ReadOnly Property SupplierName() As String
            Get
                Return _SupplierName
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return _Total
            End Get
        End Property

        Public ReadOnly Property StatusId() As PurchaseRequisitionStatus
            Get
                Return _StatusId
            End Get
        End Property

        Public ReadOnly Property Status() As String
            Get
                Return _Status
            End Get
        End Property

        Public ReadOnly Property AssessedBy() As String
            Get
                Return _AssessedBy
            End Get
        End Property

        Public ReadOnly Property ApprovalGroupCode() As String
            Get
                Return _ApprovalGroupCode
            End Get
        End Property

        Public ReadOnly Property ApprovalGroupDescription() As String
            Get
                Return _ApprovalGroupDescription
            End Get
        End Property

        Public ReadOnly Property SupplierId() As Integer
            Get
                Return _SupplierId
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return _Notes
            End Get
        End Property

        Public ReadOnly Property UserId() As Integer
            Get
                Return _UserId
            End Get
        End Property

        Public ReadOnly Property NextAssessor() As String
            Get
                Return _NextAssessor
            End Get
        End Property

        Public ReadOnly Property TabPosition() As Integer
            Get
                Return _TabPosition
            End Get
        End Property

#End Region


        ''' <summary>
        ''' The parameter SupplierId hides the SupplierId property, so the order uses the supplier
        ''' the caller passes, which may differ from the row's supplier.
        ''' </summary>
        Public Function CreatePurchaseOrder(ByVal SupplierId As Integer) As PurchaseOrder

            ' The purchase order is built by PurchaseRequisition using only this row's Id; nothing
            ' in this object is changed until RefreshSelf runs.
            Dim order = PurchaseRequisition.CreatePurchaseOrder(Id, SupplierId)

            ' The row is reloaded because creating the order may change its status and other
            ' columns in the database.
            RefreshSelf()

            Return order

        End Function

        Public Function GetPurchaseRequisitionStatus() As PurchaseRequisitionStatus

            ' The query is built from fixed strings only, and the Id goes in as the @Id parameter,
            ' so the database's current status is returned even if this object is stale.
            Return ScalarCommand.Execute(Of PurchaseRequisitionStatus)(String.Format("SELECT {0} FROM {1} " & vbNewLine & _
                                "WHERE {2} = @Id", "StatusId", "[cr].[PurchaseRequisition]", _
                                    "PurchaseRequisitionId"), "@Id", Id)

        End Function

        ''' <summary>
        ''' Re-runs the single-requisition approval procedure for this Id and refills every field
        ''' through Child_Fetch.
        ''' </summary>
        Private Sub RefreshSelf()

            Using dbConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = dbConnection.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cr].[getPurchaseRequisitionForApproval]"
                    cm.Parameters.AddWithValue("@PurchaseRequisitionId", Id)
                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cm.ExecuteReader())
                        ' If the procedure returns no row, the fields keep their old values, yet
                        ' the change event below is still raised.
                        If dr.Read() Then

                            Child_Fetch(dr)

                        End If
                    End Using
                End Using
            End Using

            ' An empty property name tells INotifyPropertyChanged listeners that all properties
            ' may have changed.
            OnPropertyChanged("")

        End Sub

        Private Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' Called once per reader row by PurchaseRequisitionApprovalInfoList; the reader must
        ''' already be on the row to load.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PurchaseRequisitionApprovalInfo
            Return DataPortal.FetchChild(Of PurchaseRequisitionApprovalInfo)(dr)
        End Function

        ''' <summary>
        ''' Column names must match what both approval procedures return; a missing column makes the
        ''' reader fail here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr

                _Id = .GetInteger("PurchaseRequisitionId")
                _PurchaseRequisitionNumber = .GetString("PurchaseRequisitionNumber")
                _TransactionDate = .GetDateTime("TransactionDate")
                _DeliveryDate = .GetDateTime("DeliveryDate")
                _CreatedBy = .GetString("CreatedBy")
                _LocationCode = .GetString("LocationCode")
                _LocationDescription = .GetString("LocationDescription")
                _ApprovalGroupCode = .GetString("ApprovalGroupCode")
                _ApprovalGroupDescription = .GetString("ApprovalGroupDescription")
                _SupplierId = .GetInteger("SupplierId")
                _SupplierCode = .GetString("SupplierCode")
                _SupplierName = .GetString("SupplierName")
                _Total = .GetDecimal("Total")
                _StatusId = .GetEnum(Of PurchaseRequisitionStatus)("StatusId")
                ' Worked from the enum, so it changes whenever _StatusId is reloaded and needs no
                ' column of its own.
                _Status = _StatusId.ToString().ToFriendlyName()
                _AssessedBy = .GetString("AssessedBy")
                _NextAssessor = .GetString("NextAssessor")
                _Notes = .GetString("Notes")

                _UserId = .GetInteger("UserId")
                _TabPosition = .GetInteger("TabPosition")
            End With
        End Sub

    End Class

End Namespace
