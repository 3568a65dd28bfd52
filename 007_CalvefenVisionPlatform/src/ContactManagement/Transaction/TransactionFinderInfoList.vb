' Runs a transaction search and holds the results as TransactionFinderInfo items. GetList packs
' seven filter values into a FilterCriteria and sends it through the data portal. The portal calls
' DataPortal_Fetch, which runs [crm].[getTransactionFinder] and adds one item per returned row.
' NewList instead creates an empty list as a child, which is how TransactionFinder seeds its
' Transactions property before any search. Both factories are Friend, so only code in this
' assembly builds these lists.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

    <Serializable()>
    Public Class TransactionFinderInfoList
        Inherits CalvefenBusinessListBase(Of TransactionFinderInfoList, TransactionFinderInfo)

#Region " Factory Methods "

        Private Sub New()
            ' As per CSLA documentation factory methods must be provided and the constructor must be private
            ' require the use of the factory methods.
        End Sub

        Friend Shared Function NewList() As TransactionFinderInfoList
            Return DataPortal.CreateChild(Of TransactionFinderInfoList)()
        End Function


        Friend Shared Function GetList(CustomerId As Integer, SupplierId As Integer, TransactionDate As Date?, _
                                TransactionType As String, TransactionStatus As String, Users As String, SearchTerm As String) As TransactionFinderInfoList
            Return DataPortal.Fetch(Of TransactionFinderInfoList)(New FilterCriteria(CustomerId, SupplierId, TransactionDate, TransactionType, TransactionStatus, Users, SearchTerm))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Serializable so it can be carried by the data portal; its values are fixed in the
        ''' constructor.
        ''' </summary>
        <Serializable()>
        Private Class FilterCriteria
            Inherits CriteriaBase

            Public ReadOnly Property CustomerId As Integer

            Public ReadOnly Property SupplierId As Integer

            Public ReadOnly Property TransactionDate As Date?

            Public ReadOnly Property TransactionType As String

            Public ReadOnly Property TransactionStatus As String

            Public ReadOnly Property Users As String

            Public ReadOnly Property SearchTerm As String

            Public Sub New(CustomerId As Integer, SupplierId As Integer, TransactionDate As Date?, _
                                TransactionType As String, TransactionStatus As String, Users As String, SearchTerm As String)
                Me._CustomerId = CustomerId
                Me._SupplierId = SupplierId
                Me._TransactionDate = TransactionDate
                Me._TransactionType = TransactionType
                Me._TransactionStatus = TransactionStatus
                Me._Users = Users
                Me._SearchTerm = SearchTerm
            End Sub

        End Class

        Private Sub DataPortal_Fetch(criteria As FilterCriteria)

            ' Per-row list-changed events are suppressed while loading and re-enabled at the end.
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getTransactionFinder]"
                    ' Customer and supplier ids are always sent, including 0 when no id was set.
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    ' A missing date is sent as DBNull rather than left out, so the parameter is
                    ' always present.
                    cmd.Parameters.AddWithValue("@TransactionDate", IIf(criteria.TransactionDate.HasValue, criteria.TransactionDate, DBNull.Value))
                    ' Empty or whitespace-only search text is sent as DBNull; otherwise "*"
                    ' becomes the SQL wildcard "%", so "inv*" is sent as "inv%".
                    cmd.Parameters.AddWithValue("@SearchCriteria", IIf(String.IsNullOrWhiteSpace(criteria.SearchTerm), DBNull.Value, criteria.SearchTerm.Replace("*", "%")))
                    ' Type, status and users are sent as table parameters, built by the
                    ' AddTableParameter extension from their string values.
                    cmd.Parameters.AddTableParameter("@TransactionType", criteria.TransactionType)
                    cmd.Parameters.AddTableParameter("@TransactionStatus", criteria.TransactionStatus)
                    cmd.Parameters.AddTableParameter("@Users", criteria.Users)

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While sdr.Read()
                            Me.Add(TransactionFinderInfo.GetObject(sdr))
                        Loop
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
