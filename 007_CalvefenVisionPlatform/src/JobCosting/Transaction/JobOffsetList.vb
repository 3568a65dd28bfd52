' Holds the JobOffset children for a job. The list is filled by running the
' [jc].[getSalesLineOffsets] stored procedure and turning each returned row into a JobOffset
' through JobOffset.GetObject. One GetList overload passes only the job id; the other also passes
' a sales invoice id, a ratio and the sales invoice transaction type. NewList yields an empty list
' without reading the database.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class JobOffsetList
        Inherits CalvefenBusinessListBase(Of JobOffsetList, JobOffset)

#Region " Constructors "
        Private Sub New()
        End Sub

        Friend Shared Function NewList() As JobOffsetList
            ' CreateChild marks the list as a child, so it is saved through its parent rather than
            ' on its own.
            Return DataPortal.CreateChild(Of JobOffsetList)()
        End Function

        Friend Shared Function GetList(ByVal JobId As Int32) As JobOffsetList
            Return DataPortal.FetchChild(Of JobOffsetList)(New SingleCriteria(Of JobOffsetList, Int32)(JobId))
        End Function

        Friend Shared Function GetList(ByVal jobId As Integer, invoiceId As Integer, ratio As Decimal) As JobOffsetList
            Return DataPortal.FetchChild(Of JobOffsetList)(jobId, invoiceId, ratio)
        End Function

        ''' <summary>
        ''' Each row is consumed by JobOffset.Child_Fetch while the reader is positioned on it, and
        ''' offsets are added in the order the procedure returns them.
        ''' </summary>
        Private Sub Child_Fetch(ByVal jobId As Integer, invoiceId As Integer, ratio As Decimal)

            ' Change notifications are off while rows are added, so bound consumers do not get one
            ' event per row; they are switched back on after the connection is disposed.
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getSalesLineOffsets]"
                    cmd.Parameters.AddWithValue("@JobId", jobId)
                    cmd.Parameters.AddWithValue("@SalesInvoiceId", invoiceId)
                    cmd.Parameters.AddWithValue("@SalesInvoiceRatio", ratio)
                    ' The enum is converted to Int32 so the parameter carries its numeric value.
                    cmd.Parameters.AddWithValue("@SalesTransactionType", Convert.ToInt32(Core.Enumerations.TransactionType.SalesInvoice))

                    ' The nested Using blocks dispose the reader, then the command, then the
                    ' connection once all rows are read.
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            MyBase.Add(JobOffset.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

        Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of JobOffsetList, Int32))

            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getSalesLineOffsets]"
                    ' Only @JobId is sent here; the invoice, ratio and transaction type parameters
                    ' of the other overload are left out.
                    cmd.Parameters.AddWithValue("@JobId", criteria.Value)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            MyBase.Add(JobOffset.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

        Private Sub DataPortal_Fetch()
            Throw New NotImplementedException()
        End Sub

        Private Sub DataPortal_Update()
            Throw New NotImplementedException()
        End Sub

#End Region

    End Class

End Namespace
