' Loads the sales quote headers of one customer within a date range as a read-only list.
' SalesQuoteHeaderInfoList.GetList packs the customer and dates into a criteria object and passes
' it to the CSLA data portal. The portal's DataPortal_Fetch runs a stored procedure and adds one
' SalesQuoteHeaderInfo for each returned row. Each item fills itself from the reader's current row
' in Child_Fetch, and the list accepts additions only while that loop runs.
Imports Csla
Imports Csla.Data

Namespace Debtors.Enquiry

#Region "Sales Quote Header"

    ''' <summary>
    ''' Read-only quote header whose properties come from the generic base class and are only filled
    ''' here, from one result row.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SalesQuoteHeaderInfo
        Inherits SalesTransactionHeaderInfo(Of SalesQuoteHeaderInfo)

#Region " Factory Members "

#Region " Constructors "

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the reader's current row into the inherited properties with LoadProperty, which
        ''' sets values without running rules or authorization checks, so callers never edit the
        ''' header.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                ' Unlike the order line class, the header reads its transaction type from the
                ' TransactionType column instead of taking it from a caller argument.
                LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of Core.Enumerations.TransactionType)("TransactionType"))
                LoadProperty(_IdProperty, .GetInteger("SalesQuoteId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesQuoteNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Total is read from ForeignTotal, so it goes with the currency fields loaded
                ' further down.
                LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                LoadProperty(_DiscountProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_NoteProperty, .GetString("Notes"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                ' Marks the quote as used or complete once any of its lines has been used: a
                ' SqLinesUsedCount of 3 gives True, and 0 gives False.
                LoadProperty(_TransactionUsedorCompleteProperty, IIf(.GetInteger("SqLinesUsedCount") > 0, True, False))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                LoadProperty(_QuoteStatusProperty, edr.GetString("QuoteStatus"))
            End With

        End Sub

#End Region

#End Region

    End Class

    <Serializable()> _
    Public Class SalesQuoteHeaderInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SalesQuoteHeaderInfoList, SalesQuoteHeaderInfo)

#Region " Factory Members "

#Region " Constructors "

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Shared Factory Members "

        ''' <summary>
        ''' The criteria constructor takes StartDate, EndDate, CustomerId, which is a different
        ''' order from this method's parameters. Friend keeps the method inside the assembly, where
        ''' SalesQuoteHistory.HeaderList calls it.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesQuoteHeaderInfoList
            Return DataPortal.Fetch(Of SalesQuoteHeaderInfoList)(New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)

            ' Unlocks the list so Add works and turns off change notifications so bound controls
            ' do not react to every row. Both settings are restored after the readers close.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' manager, even if reading throws.
            Using _CMgr As ConnectionManager(Of SqlClient.SqlConnection) = _
            Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using _Cmd As SqlClient.SqlCommand = _CMgr.Connection.CreateCommand
                    _Cmd.CommandType = CommandType.StoredProcedure
                    _Cmd.CommandText = "[dr].[getCustomerQuoteHistoryHeader]"
                    _Cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    _Cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    _Cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using _SDR As New Core.Data.ExtendedSafeDataReader(_Cmd.ExecuteReader)
                        Do While _SDR.Read
                            ' Adds one header per row, in the order the procedure returns them.
                            Me.Add(SalesQuoteHeaderInfo.GetObject(_SDR))
                        Loop
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
