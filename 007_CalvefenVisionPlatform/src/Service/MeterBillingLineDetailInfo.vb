' Holds a read-only snapshot of one meter billing line: its reading, prior billing reading,
' per-quantity cost and charge, charges, due date, warning details and posting and invoicing
' status. A caller gets an instance through GetObject, which sends an id-based criteria through
' the CSLA data portal to DataPortal_Fetch. DataPortal_Fetch runs a stored procedure and copies
' one row into the registered properties. The related service item, customer and account are not
' loaded with the row. Only their integer ids are kept, and each is resolved from DetailInfoCache
' whenever its property is read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Service

    ''' <summary>
    ''' The CSLA data portal may serialize the object to move it between the client and the data
    ''' access side. The plain private id fields below are serialized along with the registered
    ''' properties.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterBillingLineDetailInfo
        Inherits CalvefenReadOnlyBase(Of MeterBillingLineDetailInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Overrides the base class's Id so the base can identify the line. Its value comes from
        ''' the MeterBillingLineId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lambda gives CSLA the property name. The returned PropertyInfo is the key that both
        ''' GetProperty and LoadProperty use for the stored value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property MeterBillingNumber As String
            Get
                Return GetProperty(_MeterBillingNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _MeterBillingNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MeterBillingNumber)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Plain fields rather than registered properties. They hold only the foreign key ids,
        ''' which are filled by DataPortal_Fetch and read by the related-object properties.
        ''' </summary>
        Private _ServiceItemId As Integer
        Public ReadOnly Property ServiceItem As ServiceItemDetailInfo
            Get
                ' The cache is queried on every read, so this returns whatever the cache currently
                ' holds for the id. If no row was fetched, the id is still 0 and that value is
                ' what gets looked up.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(_ServiceItemId)
            End Get
        End Property

        Private _CustomerId As Integer
        Public ReadOnly Property Customer As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(_CustomerId)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the BillingSalesControlId column, so Account is the general ledger account
        ''' under that id.
        ''' </summary>
        Private _AccountId As Integer
        Public ReadOnly Property Account As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AccountDetailInfo)(_AccountId)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, because the fetch reads it with GetNullableDateTime. Nothing (no value) means
        ''' the row had no reading date.
        ''' </summary>
        Public ReadOnly Property ReadingDate As DateTime?
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.ReadingDate)

        Public ReadOnly Property Reading As Decimal?
            Get
                Return GetProperty(_ReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Reading)

        Public ReadOnly Property CostPerQuantity As Decimal
            Get
                Return GetProperty(_CostPerQuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostPerQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostPerQuantity)

        Public ReadOnly Property ChargePerQuantity As Decimal
            Get
                Return GetProperty(_ChargePerQuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargePerQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargePerQuantity)

        Public ReadOnly Property EstimatedReading As Boolean
            Get
                Return GetProperty(_EstimatedReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimatedReadingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EstimatedReading)

        Public ReadOnly Property MinimumCharge As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)

        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)

        Public ReadOnly Property Invoice As Boolean
            Get
                Return GetProperty(_InvoiceProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Invoice)

        ''' <summary>
        ''' Filled from the LastBillingReadingDate column and paired with LastBillingReading, which
        ''' gives the earlier reading this line can be compared with.
        ''' </summary>
        Public ReadOnly Property LastBillingDate As DateTime?
            Get
                Return GetProperty(_LastBillingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastBillingDateProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.LastBillingDate)

        Public ReadOnly Property LastBillingReading As Decimal?
            Get
                Return GetProperty(_LastBillingReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastBillingReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.LastBillingReading)

        Public ReadOnly Property ActualCharge As Decimal
            Get
                Return GetProperty(_ActualChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActualChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ActualCharge)

        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' Not a stored column. DataPortal_Fetch derives it as True when SalesInvoiceLineId is not
        ''' null.
        ''' </summary>
        Public ReadOnly Property Invoiced As Boolean
            Get
                Return GetProperty(_InvoicedProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvoicedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Invoiced)

        ''' <summary>
        ''' Set to True only when the stored procedure returned a row. For a missing id it stays
        ''' False, and every other property keeps its type default.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return GetProperty(_IsValidProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsValid)

        ''' <summary>
        ''' Filled from the IsPosted column.
        ''' </summary>
        Public ReadOnly Property IsProcessed As Boolean
            Get
                Return GetProperty(_IsProcessedProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsProcessedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProcessed)

        Public ReadOnly Property WarningMessage As String
            Get
                Return GetProperty(_WarningMessageProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WarningMessage)

        Public ReadOnly Property WarningLevel As Decimal
            Get
                Return GetProperty(_WarningLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarningLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WarningLevel)

        ''' <summary>
        ''' Filled from the IsWarningFromLevel column. It is loaded beside WarningLevel and
        ''' WarningMessage.
        ''' </summary>
        Public ReadOnly Property WarningFromLevel As Boolean
            Get
                Return GetProperty(_WarningFromLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarningFromLevelProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarningFromLevel)

        ''' <summary>
        ''' Unlike the reading dates, this is not nullable. It is read with GetDateTime.
        ''' </summary>
        Public ReadOnly Property DueDate As DateTime
            Get
                Return GetProperty(_DueDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.DueDate)

        Public ReadOnly Property DueCharge As Decimal
            Get
                Return GetProperty(_DueChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _DueChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueCharge)

        Public ReadOnly Property LineDescription As String
            Get
                Return GetProperty(_LineDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LineDescription)

#End Region

#Region " Methods "

#End Region

#End Region

#Region " 	Factory Methods "

        ''' <summary>
        ''' Kept private so callers must go through GetObject. The data portal creates the instance
        ''' itself before calling DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        Public Shared Function GetObject(Id As Integer) As MeterBillingLineDetailInfo

            Return DataPortal.Fetch(Of MeterBillingLineDetailInfo)(New SingleCriteria(Of MeterBillingLineDetailInfo, Integer)(Id))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs on the data access side of the portal. It opens the Platform connection, executes
        ''' the detail procedure, and loads at most one row into this instance. Because properties
        ''' are filled through LoadProperty, they are set directly even though every public property
        ''' is read-only.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of MeterBillingLineDetailInfo, Integer))

            ' The Using blocks dispose the manager, command and reader when the fetch ends,
            ' including when an exception is thrown while reading.
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getMeterBillingLineDetail]"
                    ' The procedure receives the criteria's integer as its only parameter.
                    cmd.Parameters.AddWithValue("@MeterBillingLineId", criteria.Value)

                    Using r As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With r
                            ' Only the first row is read, and any further rows are ignored. When
                            ' there is no row, none of the loads run, so IsValid remains False.
                            If .Read Then

                                ' Set before the column reads. A row being present is what makes
                                ' the object valid, whatever the column values are.
                                LoadProperty(_IsValidProperty, True)
                                LoadProperty(_IsProcessedProperty, .GetBoolean("IsPosted"))
                                LoadProperty(_IdProperty, .GetInteger("MeterBillingLineId"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' Reading and LastBillingReading use the nullable getters, so a
                                ' missing reading stays distinct from a reading of zero.
                                LoadProperty(_ReadingProperty, .GetNullableDecimal("Reading"))
                                LoadProperty(_ReadingDateProperty, .GetNullableDateTime("ReadingDate"))
                                LoadProperty(_CostPerQuantityProperty, .GetDecimal("CostPerQuantity"))
                                LoadProperty(_ChargePerQuantityProperty, .GetDecimal("ChargePerQuantity"))
                                LoadProperty(_MinimumChargeProperty, .GetDecimal("MinimumCharge"))
                                LoadProperty(_LastBillingReadingProperty, .GetNullableDecimal("LastBillingReading"))
                                ' The column is named LastBillingReadingDate, but it fills
                                ' LastBillingDate.
                                LoadProperty(_LastBillingDateProperty, .GetNullableDateTime("LastBillingReadingDate"))
                                LoadProperty(_ActualChargeProperty, .GetDecimal("ActualCharge"))
                                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                                LoadProperty(_DueChargeProperty, .GetDecimal("DueCharge"))
                                LoadProperty(_DueDateProperty, .GetDateTime("DueDate"))
                                LoadProperty(_WarningFromLevelProperty, .GetBoolean("IsWarningFromLevel"))
                                LoadProperty(_WarningLevelProperty, .GetDecimal("WarningLevel"))
                                LoadProperty(_WarningMessageProperty, .GetString("WarningMessage"))
                                LoadProperty(_NotesProperty, .GetString("Notes"))
                                ' Derived from whether an invoice line is linked. Example:
                                ' SalesInvoiceLineId = 17 gives Invoiced = True, while a NULL
                                ' gives False.
                                LoadProperty(_InvoicedProperty, Not .IsDBNull("SalesInvoiceLineId"))
                                LoadProperty(_LineDescriptionProperty, .GetString("LineDescription"))

                                ' Only the ids are stored here. The related detail objects are
                                ' fetched later from DetailInfoCache when their properties are
                                ' first read.
                                _ServiceItemId = .GetInteger("ServiceItemId")
                                _CustomerId = .GetInteger("CustomerId")
                                _AccountId = .GetInteger("BillingSalesControlId")

                            End If
                        End With
                    End Using

                End Using
            End Using

        End Sub

#End Region
    End Class

End Namespace
