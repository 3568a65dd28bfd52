' Builds a read-only list of sales quote lines for one customer within a date range, for the
' debtors enquiry screens. GetList wraps the customer and dates in a
' CustomerTransactionViewCriteria and passes it to the CSLA data portal, which runs
' DataPortal_Fetch. That method calls a stored procedure and hands each returned row to
' SalesQuoteLineInfo.GetObject. Child_Fetch maps one reader row onto a line's properties. The list
' is unlocked and its change events are muted only while rows are added, then both are restored.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports System.Data.SqlClient
Imports System.Linq

Namespace Debtors.Enquiry

    ''' <summary>
    ''' One read-only sales quote line; which account columns it reads depends on the line type
    ''' found in the row.
    ''' </summary>
    <Serializable()>
    Public Class SalesQuoteLineInfo
        Inherits SalesTransactionLineInfo(Of SalesQuoteLineInfo)

#Region " Business Properties and Methods "

        '' <summary>
        '' Gets the LineAccountType property.
        '' </summary>
        Private Shared ReadOnly _LineAccountTypeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LineAccountType)
        ''' <summary><para>The AccountType of the line in text representative of the underlying enum value.</para></summary> 
        Public ReadOnly Property LineAccountType() As String
            Get
                Return GetProperty(_LineAccountTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Exposes the line type text as the account type name, so a general ledger line reports
        ''' the enum member name, such as "GL".
        ''' </summary>
        Public Overrides ReadOnly Property AccountTypeName As String
            Get
                Return LineAccountType
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so instances come only through the factory and data portal path.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SalesQuoteLineInfo"/> object from a SafeDataReader containing
        ''' sales quote line details.
        ''' </summary>
        ''' <param name="edr"></param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' The transaction type is read from the row's own TransactionType column.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                LoadProperty(_IdProperty, .GetInteger("SalesQuoteLineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' A row carries either a sales line type or a service line type; when
                ' SalesLineTypeId is null the type comes from ServiceLineTypeId instead. Either
                ' way only the enum member's name is stored, not its number.
                If Not edr.IsDBNull("SalesLineTypeId") Then
                    LoadProperty(_LineAccountTypeProperty, .GetEnum(Of SalesLineType)("SalesLineTypeId").ToString)
                Else
                    LoadProperty(_LineAccountTypeProperty, .GetEnum(Of ServiceLineType)("ServiceLineTypeId").ToString)
                End If

                ' The "{0:g}" format gives the enum member name, the same text ToString stored
                ' above, so a SalesLineType.JC row matches the first case.
                Select Case Me.LineAccountType
                    Case String.Format("{0:g}", SalesLineType.JC)
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Job)
                    Case String.Format("{0:g}", SalesLineType.GL)
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
                    Case String.Format("{0:g}", SalesLineType.SV)
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.ServiceRequest)
                    ' Any line type not matched above is treated as a product line. Only this
                    ' branch loads unit of measure, so job, ledger and service lines leave those
                    ' properties at their defaults.
                    Case Else
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                        LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Product)
                End Select

                ' The fields from here down are read the same way whatever the line type.
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' Quantity and the monetary amounts are nullable, so a null column stays Nothing
                ' rather than becoming zero. The amounts come from the Foreign* columns.
                LoadProperty(_QuantityProperty, .GetNullableDecimal("Quantity"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetNullableDecimal("ForeignUnitCharge"))
                LoadProperty(_ChargeProperty, .GetNullableDecimal("ForeignCharge"))
                LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetNullableDecimal("ForeignUnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("ForeignDiscount"))

                ' Tax code id, code and description come from separate columns and are stored side
                ' by side, along with the foreign tax amount.
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetNullableDecimal("ForeignTax"))

                LoadProperty(_DeliveryDateProperty,
                             .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' Links back to the document and line this quote line was created from, when there
                ' is one.
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

                ' The quote header id is stored as the line's header id.
                LoadProperty(_HeaderIdProperty, .GetInteger("SalesQuoteId"))
                ' Quote lines have no source order, so both order links are set to zero.
                LoadProperty(_SourceOrderIdProperty, 0)
                LoadProperty(_SourceOrderLineIdProperty, 0)

                ' The line counts as used or complete when any later line references it; for
                ' example, a count of 2 gives True and 0 gives False.
                LoadProperty(_LineUsedorCompleteProperty, CBool( .GetInteger("SqLinesUsedCount") > 0))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))

                ' Header fields such as number, reference, audit stamps and transaction date are
                ' repeated on each line.
                LoadProperty(_TransactionNumberProperty, .GetString("SalesQuoteNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of quote lines for one customer's quote history.
    ''' </summary>
    <Serializable()>
    Public Class SalesQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesQuoteLineInfoList, SalesQuoteLineInfo)


#Region " Criteria "

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private so the list is built only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
            ' require factory method
        End Sub

        ''' <summary>
        ''' Friend, so only code in the same assembly can request the list. The criteria are built
        ''' with the dates first and the customer id last, and the data portal routes them to the
        ''' DataPortal_Fetch overload that takes this criteria type.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesQuoteLineInfoList
            Return DataPortal.Fetch(Of SalesQuoteLineInfoList)(
                New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Retrieves list of sales quote lines from database.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As CustomerTransactionViewCriteria)

            ' The list must be writable for Add to work, and list-changed events are muted so
            ' bound controls are not notified once per row.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            ' Opens the platform connection; the nested Using blocks dispose the reader, command
            ' and connection in reverse order.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    ' The stored procedure selects the customer's quote lines between the start
                    ' and end dates.
                    command.CommandText = "[dr].[getCustomerQuoteHistoryLines]"

                    command.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each row becomes one item, created with the SalesQuote transaction type.
                    Using edr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While edr.Read
                            Me.Add(SalesQuoteLineInfo.GetObject(edr, TransactionType.SalesQuote))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again and turns events back on once every row has been added.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
