Namespace Debtors.Enquiry
''' <summary>
''' Serializable so the data portal can move the list across its boundary.
''' </summary>
<Serializable()> _
Public Class PeriodicBillsHeaderInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of PeriodicBillsHeaderInfoList, PeriodicBillsHeaderInfo)

#Region " Factory Methods "

    ''' <summary>
    ''' Private so lists are only built through GetList and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

    Friend Shared Function GetList(CustomerId As Integer) As PeriodicBillsHeaderInfoList
        Return DirectCast(CSLA.DataPortal.Fetch(Of PeriodicBillsHeaderInfoList)(New CSLA.SingleCriteria(Of PeriodicBillsHeaderInfoList, Integer)(CustomerId)), PeriodicBillsHeaderInfoList)
    End Function

    ''' <summary>
    ''' The data portal finds this method by its criteria type, so it must stay SingleCriteria of
    ''' this list and Integer to match GetList.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As CSLA.SingleCriteria(Of PeriodicBillsHeaderInfoList, Int32))

        ' Sets behaviour flag to allow editing though the collection is usually read only.

        Me.IsReadOnly = False

        ' Suppress list changed events, so bulk insertion does not call expensive DataBind routines
        Me.RaiseListChangedEvents = False

        Using Manager = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using DBCommand = Manager.Connection.CreateCommand
                DBCommand.CommandType = CommandType.StoredProcedure
                DBCommand.CommandText = "[dr].[getCustomerPeriodicBillHeader]"


                ' Send Parameters
                DBCommand.Parameters.AddWithValue("@CustomerId", criteria.Value)

                ' Fetch and Databind
                Using DataReader As New Core.Data.ExtendedSafeDataReader(DBCommand.ExecuteReader)
                    ' A customer with no bill headers gives an empty list.
                    Do While DataReader.Read()
                        Me.Add(Debtors.Enquiry.PeriodicBillsHeaderInfo.GetObject(DataReader))
                    Loop
                End Using
            End Using
        End Using

        ' Set back to read only
        Me.IsReadOnly = True

        'Turn on events
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
