' Loads the periodic bills due for one customer on a processing date through the data portal,
' making one child bill per row of a stored procedure result. GetList packs its arguments into
' FilterCriteria, which the fetch routine reads to set the procedure parameters and to decide how
' each bill numbers its invoices. While rows are read, a run count and a weighted money total are
' accumulated. These are set only during the fetch and are read-only afterwards.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()>
    Partial Public Class PeriodicBillList
        Inherits CalvefenBusinessListBase(Of PeriodicBillList, PeriodicBill)

#Region " Properties "

        ''' <summary>
        ''' Sum of the ProcessCount column over every fetched row; stays zero when the procedure
        ''' returns no rows.
        ''' </summary>
        Public ReadOnly Property ProcessingCount As Integer
            Get
                Return _ProcessingCount
            End Get
        End Property
        Private _ProcessingCount As Integer

        ''' <summary>
        ''' Sum of each row's Total multiplied by its ProcessCount. For example, rows (2, 50.00) and
        ''' (1, 30.00) give ProcessingCount 3 and Total 130.00.
        ''' </summary>
        Public ReadOnly Property Total As Decimal
            Get
                Return _total
            End Get
        End Property
        Private _total As Decimal

        ''' <summary>
        ''' The numbering of the invoices the periodic bills create
        ''' </summary>
        Public Enum TransactionNumbering
            AutomaticPeriodicBillNumbering
            AutomaticDocumentNumbering
        End Enum

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from GetList through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function GetList(ByVal CustomerId As Integer, ByVal ProcessingDate As Date, ByVal Schedules As String, ByVal TransactionNumberingSystem As TransactionNumbering) As PeriodicBillList
            Return DataPortal.Fetch(Of PeriodicBillList)(New FilterCriteria(CustomerId, ProcessingDate, Schedules, TransactionNumberingSystem))
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Notifications are suppressed while bills are added so bound views are not refreshed
            ' once per row; they are restored after the reader is done.
            Me.RaiseListChangedEvents = False

            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getPeriodicProcessing]"

                    With cmd.Parameters
                        .AddWithValue("@CustomerId", criteria.CustomerId)
                        .AddWithValue("@ProcessingDate", criteria.ProcessingDate)
                        ' Schedules is sent as a table parameter through an extension method
                        ' rather than as a plain string value.
                        .AddTableParameter("@Schedules", criteria.Schedules)
                    End With

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            _ProcessingCount += dr.GetInteger("ProcessCount")
                            ' ProcessCount is read a second time here so the row's Total is
                            ' weighted by it before being added.
                            _total += dr.GetInteger("ProcessCount") * dr.GetDecimal("Total")

                            ' The flag is True only for AutomaticPeriodicBillNumbering;
                            ' AutomaticDocumentNumbering passes False to each bill.
                            Me.Add(PeriodicBill.GetObject(dr, criteria.TransactionNumberingSystem = TransactionNumbering.AutomaticPeriodicBillNumbering))
                        End While

                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Child Classes "

        ''' <summary>
        ''' Serializable so the criteria can be carried across the data portal to DataPortal_Fetch.
        ''' </summary>
        <Serializable()>
        Private Class FilterCriteria
            Inherits CriteriaBase

#Region " Properties "

            Public ReadOnly Property CustomerId As Integer
                Get
                    Return _customerId
                End Get
            End Property
            Private _customerId As Integer

            Public ReadOnly Property ProcessingDate As Date
                Get
                    Return _processingDate
                End Get
            End Property
            Private _processingDate As Date

            Public ReadOnly Property Schedules As String
                Get
                    Return _schedules
                End Get
            End Property
            Private _schedules As String

            Public ReadOnly Property TransactionNumberingSystem As TransactionNumbering
                Get
                    Return _transactionNumberingSystem
                End Get
            End Property
            Private _transactionNumberingSystem As TransactionNumbering

#End Region

#Region " Constructor "

            Public Sub New(ByVal CustomerId As Integer,
                           ByVal ProcessingDate As Date,
                           ByVal Schedules As String,
                           ByVal TransactionNumberingSystem As TransactionNumbering)

                _customerId = CustomerId
                _processingDate = ProcessingDate
                _schedules = Schedules
                _transactionNumberingSystem = TransactionNumberingSystem

            End Sub

#End Region

        End Class

#End Region

    End Class

End Namespace
