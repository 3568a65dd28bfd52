' Provides a customer's saved sales transactions for a date range, with a history object that
' fetches each list lazily on first access. The header list is fetched through the data portal
' with a CustomerTransactionViewCriteria. That runs a stored procedure with the customer id and
' the start and end dates, and Child_Fetch maps each returned row. SalesSavedTransactionHistory
' sets its date range to last year on creation. It holds the header and line lists as cached
' properties, and InvalidateData clears them, so the next access fetches again with the current Id
' and dates.
Imports System.Transactions
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry

    <Serializable()> _
    Public NotInheritable Class SalesSavedTransactionHeaderInfo
        Inherits SalesTransactionHeaderInfo(Of SalesSavedTransactionHeaderInfo)

        Private Sub New()
            ' Direct Creation Not Permitted ...
        End Sub

        ''' <summary>
        ''' Maps one header row. Each lookup (analysis code, sales representative, project,
        ''' currency) is loaded as an id plus its code and description columns, so showing the
        ''' header needs no further queries.
        ''' </summary>
        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)

            With edr
                ' The TransactionType column is read as the TransactionType enumeration rather
                ' than as text.
                Me.LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                Me.LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Total and discount are read as nullable decimals, so a null column stays null
                ' instead of becoming zero.
                Me.LoadProperty(_TotalProperty, .GetNullableDecimal("Total"))
                ' The Discount property is filled from the DiscountPercentage column.
                Me.LoadProperty(_DiscountProperty, .GetNullableDecimal("DiscountPercentage"))
                Me.LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                Me.LoadProperty(_NoteProperty, .GetString("Notes"))

                Me.LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

                Me.LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                Me.LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                Me.LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                Me.LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                Me.LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                Me.LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))

                Me.LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

    End Class

    <Serializable()> _
    Public Class SalesSavedTransactionHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesSavedTransactionHeaderInfoList, SalesSavedTransactionHeaderInfo)

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The criteria constructor takes the dates first and the customer id last, unlike this
        ''' method's parameter order.
        ''' </summary>
        Friend Shared Function GetList(CustomerId As Integer, startDate As Date, endDate As Date) As SalesSavedTransactionHeaderInfoList

            Return DataPortal.Fetch(Of SalesSavedTransactionHeaderInfoList)(New CustomerTransactionViewCriteria(startDate, endDate, CustomerId))

        End Function

        ''' <summary>
        ''' Uses the same load pattern as the other lists: lift the read-only flag and silence
        ''' events, add one child per row, then restore both.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As CustomerTransactionViewCriteria)

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[dr].[getCustomerSavedTransactionHeader]"

                        .Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                        Using dr = New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While dr.Read
                                Me.Add(SalesSavedTransactionHeaderInfo.GetObject(dr))
                            End While
                        End Using
                    End With

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

    End Class

    <Serializable()>
    Public Class SalesSavedTransactionHistory
        Inherits SalesTransactionHistory(Of SalesSavedTransactionHistory)

        ''' <summary>
        ''' Caches the header list; it stays unloaded until HeaderList is first read.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of SalesSavedTransactionHeaderInfoList) = RegisterProperty(Of SalesSavedTransactionHeaderInfoList)(GetType(SalesSavedTransactionHistory), New PropertyInfo(Of SalesSavedTransactionHeaderInfoList)("HeaderList"))
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesSavedTransactionLineInfoList) = RegisterProperty(Of SalesSavedTransactionLineInfoList)(GetType(SalesSavedTransactionHistory), New PropertyInfo(Of SalesSavedTransactionLineInfoList)("LineList"))

        Public ReadOnly Property HeaderList As SalesSavedTransactionHeaderInfoList
            Get
                ' The field exists only after its first LoadProperty, and a stored Nothing also
                ' counts as unloaded. After InvalidateData, for example, the next read calls
                ' GetList again with the current Id, StartDate and EndDate.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, SalesSavedTransactionHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                ' The value is returned through GetProperty, while the load check above uses
                ' ReadProperty.
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Public ReadOnly Property LineList As SalesSavedTransactionLineInfoList
            Get
                ' The line list is cached and checked on its own, so reading HeaderList never
                ' fetches lines and reading LineList never fetches headers.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SalesSavedTransactionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Protected Overrides Sub DataPortal_Create()

            ' A new history defaults to the last year, and that range is loaded before the base
            ' creation logic runs.
            LoadProperty(_DateRangeProperty, DateChoice.LastYear)
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Nothing is fetched here; setting both lists to Nothing only makes the next HeaderList or
        ''' LineList read query again, so a changed Id or date range takes effect.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

    End Class

End Namespace
