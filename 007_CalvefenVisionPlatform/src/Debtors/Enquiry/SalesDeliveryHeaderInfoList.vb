' Builds a read-only list of a customer's sales delivery and sales return headers for a date
' range. The list's GetList sends the criteria through the CSLA data portal, and DataPortal_Fetch
' runs two stored procedures in turn on one command, one for deliveries and then one for returns.
' Each row is turned into a SalesDeliveryHeaderInfo through its GetObject factory, which is told
' the transaction type. Child_Fetch maps columns onto the shared header properties for that type,
' so deliveries and returns appear side by side in a single list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry
<Serializable()> Public NotInheritable Class SalesDeliveryHeaderInfo
    Inherits SalesTransactionHeaderInfo(Of SalesDeliveryHeaderInfo)

#Region " Constructors "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Stores the transaction type before branching, so the type is loaded even when the throw
    ''' below fires. The reader must already be on the row to map, because the caller's Read loop
    ''' advances it.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal SalesTransactionType As Enumerations.TransactionType)

        ' Read the "static" data from the database
        LoadProperty(_TransactionTypeProperty, SalesTransactionType)

        With edr


            ' Deliveries take their id and number from the SalesDelivery columns. Every other
            ' property is read from the same column names as in the return branch.
            If SalesTransactionType = Enumerations.TransactionType.SalesDelivery Then

                LoadProperty(_IdProperty, .GetInteger("SalesDeliveryId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesDeliveryNumber"))

                'Data Row Tracking Properties

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))


                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Deliveries read total and discount as nullable decimals, while the return branch
                ' reads them with GetDecimal.
                LoadProperty(_TotalProperty, .GetNullableDecimal("ForeignTotal"))
                LoadProperty(_DiscountProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_NoteProperty, .GetString("Notes"))

                'Header Objects 

                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' With current locking strategy order can never inferentially be used.
                LoadProperty(_TransactionUsedorCompleteProperty, True)

                LoadProperty(_AuditNoProperty, .GetString("AuditNo")) ' Audit No     


                'Foreign
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

            ElseIf SalesTransactionType = Enumerations.TransactionType.SalesReturn Then

                ' Mirrors the delivery branch apart from the id and number columns and the total
                ' and discount reads. A property added to one branch usually has to be added to
                ' the other.
                LoadProperty(_IdProperty, .GetInteger("SalesReturnId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesReturnNumber"))

                'Data Row Tracking Properties

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))


                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Stores the return total negated, so a ForeignTotal of 250.00 is held as -250.00.
                ' Returns then offset deliveries in the same list. The discount percentage is not
                ' negated.
                LoadProperty(_TotalProperty, -1 * .GetDecimal("ForeignTotal"))
                LoadProperty(_DiscountProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_NoteProperty, .GetString("Notes"))

                '' Header Objects 

                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' With current locking strategy order can never inferentially be used.
                LoadProperty(_TransactionUsedorCompleteProperty, True)

                LoadProperty(_AuditNoProperty, .GetString("AuditNo")) ' Audit No     


                'Foreign
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

            Else

                ' Only SalesDelivery and SalesReturn are mapped. Any other type stops the fetch
                ' here.
                Throw New InvalidOperationException("SalesTransactionType must be a delivery or return")
            End If


        End With

    End Sub


#End Region

End Class

''' <summary>
''' Holds delivery headers first, followed by return headers, in the order the two procedures return
''' them. It is not re-sorted by date.
''' </summary>
<Serializable()> Public Class SalesDeliveryHeaderInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesDeliveryHeaderInfoList, SalesDeliveryHeaderInfo)
#Region " Factory Methods "

    Private Sub New()
        ' require use of factory method
    End Sub

    ''' <summary>
    ''' The criteria constructor takes the start date, end date and customer id, a different order
    ''' from this method's own parameters.
    ''' </summary>
    Friend Overloads Shared Function GetList(ByVal CustomerId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As SalesDeliveryHeaderInfoList
        Return DataPortal.Fetch(Of SalesDeliveryHeaderInfoList)(New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Unlocks the list so Add can run and stops list-changed notifications during the load. Both
    ''' are restored at the end, so bound consumers see the list only once it is complete.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)

        'Code for standard Info Objects List

        IsReadOnly = False
        RaiseListChangedEvents = False

        ' Opens the platform connection through the company connection manager. The Using block
        ' disposes the manager once both result sets have been read.
        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd

                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[dr].[getCustomerDeliveryHistoryHeader]"

                    .Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each delivery row becomes one item tagged as SalesDelivery, which selects
                    ' the delivery branch in Child_Fetch.
                    Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                        While edr.Read
                            Me.Add(SalesDeliveryHeaderInfo.GetObject(edr, Enumerations.TransactionType.SalesDelivery))
                        End While
                    End Using


                    ' Only the command text changes here. The three parameters already added stay
                    ' on the command, so the return procedure gets the same customer and dates.
                    ' The first reader is disposed before this point, which leaves the connection
                    ' free to run the second command.
                    .CommandText = "[dr].[getCustomerReturnHistoryHeader]"

                    Using edr As New ExtendedSafeDataReader(.ExecuteReader)

                        While edr.Read
                            ' Return rows go through the same factory but are tagged SalesReturn.
                            ' That tag selects the return column names and the negated total.
                            Me.Add(SalesDeliveryHeaderInfo.GetObject(edr, Enumerations.TransactionType.SalesReturn))
                        End While
                    End Using

                End With
            End Using

        End Using

        ' Relocks the list and turns notifications back on once both result sets have been added.
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub


#End Region


End Class
End Namespace
