' Loads a read-only transaction history for one fixed asset over a date range. GetList packs its
' arguments into a private criteria object and hands it to the CSLA data portal, which calls
' DataPortal_Fetch. The fetch runs a stored procedure and keeps a running debit-minus-credit
' balance, passing it to each line as the line is built.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class TransactionLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)

#Region " Factory Methods "

        Private Sub New()

            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' IsCompanyBook defaults to False here and is always passed on explicitly, so the criteria
        ''' constructor's own default of True is never used from this path.
        ''' </summary>
        Friend Overloads Shared Function GetList(ByVal FixedAssetId As Integer, ByVal StartDate As DateTime, _
           ByVal EndDate As DateTime, Optional ByVal IsCompanyBook As Boolean = False) As TransactionLineInfoList

            Return DataPortal.Fetch(Of TransactionLineInfoList)(New FixedAssetTransactionViewCriteria(StartDate, EndDate, FixedAssetId, IsCompanyBook))

        End Function

        ''' <summary>
        ''' Serializable so the data portal can carry the criteria across a process boundary; its
        ''' values are set once in the constructor and only read after that.
        ''' </summary>
        <Serializable()> _
        Private Class FixedAssetTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _fixedAssetId As Integer
            Private _IsCompanyBook As Boolean


            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return Me._startDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return Me._endDate
                End Get
            End Property

            Public ReadOnly Property FixedAssetId() As Integer
                Get
                    Return Me._fixedAssetId
                End Get
            End Property

            Public ReadOnly Property IsCompanyBook() As Boolean
                Get
                    Return Me._IsCompanyBook
                End Get
            End Property

            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal fixedAssetId As Integer, Optional ByVal isCompanyBook As Boolean = True)
                Me._startDate = startDate
                Me._endDate = endDate
                Me._fixedAssetId = fixedAssetId
                Me._IsCompanyBook = isCompanyBook
            End Sub

        End Class

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetTransactionViewCriteria)

            ' The list is opened for writing so Add can run, and change events are silenced so no
            ' notification is raised for each row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[getTransactionHistory]"
                    cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@IsCompanyBook", criteria.IsCompanyBook)

                    ' Running balance fed to each line. Example: a debit of 100 gives 100, then a
                    ' credit of 30 gives 70, and a following Closing Balance row is added carrying
                    ' 70.
                    Dim BalanceBf As Decimal = 0

                    Using sdr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read

                            ' Closing Balance rows do not move the balance; they only report the
                            ' total built up so far. The match is made after trimming and is
                            ' case-sensitive.
                            If sdr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                BalanceBf += (sdr.GetDecimal("Debit") - sdr.GetDecimal("Credit"))
                            End If

                            Me.Add(TransactionLineInfo.GetObject(sdr, BalanceBf))

                            ' Resetting after the closing row makes the next run of rows start
                            ' again from zero instead of carrying the earlier total forward.
                            If sdr.GetString("TransactionType").Trim = "Closing Balance" Then
                                BalanceBf = 0

                            End If

                        End While

                    End Using
                End Using
            End Using

            ' The list is locked again and events are restored once all rows have been added.
            IsReadOnly = True
            RaiseListChangedEvents = True


        End Sub

#End Region

    End Class

End Namespace
