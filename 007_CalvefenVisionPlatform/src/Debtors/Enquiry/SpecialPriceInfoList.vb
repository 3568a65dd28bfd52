' Builds a read-only list of a customer's special prices by running a stored procedure and turning
' each result row into a SpecialPriceInfo.
Imports Csla

Namespace Debtors.Enquiry
<Serializable()>
Public Class SpecialPriceInfoList
    Inherits Calvefen.Vision.Platform.Core.CalvefenReadOnlyListBase(Of SpecialPriceInfoList, SpecialPriceInfo)

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory method
    End Sub

    Friend Shared Function GetList(ByVal customerId As Integer) As Debtors.Enquiry.SpecialPriceInfoList

        Return DataPortal.FetchChild(Of SpecialPriceInfoList)(customerId)

    End Function

#End Region

#Region " Data Access "

#Region " Fetch "

    ''' <summary>
    ''' Unlocks the list so Add can be used, and turns off change notifications so that binding does
    ''' not react to each added row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal customerId As Integer)

        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using CN = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cm As SqlClient.SqlCommand = CN.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[dr].[getCustomerPriceEnquiry]"
                ' The procedure receives the customer, the user's system date as the processing
                ' date and whether the structured stock module is licensed.
                cm.Parameters.AddWithValue("@CustomerId", customerId)
                cm.Parameters.AddWithValue("@ProcessingDate", Common.UserDefaultManager.GetManager.CM.SystemDate)
                cm.Parameters.AddWithValue("@UseStructuredStock", Licensing.LicenseRights.ModuleRights.HasStructuredStock)

                Using edr As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                    Do While edr.Read
                        ' Each row is passed to SpecialPriceInfo.GetObject while the reader is
                        ' still on that row.
                        Me.Add(SpecialPriceInfo.GetObject(edr))
                    Loop


                End Using

            End Using

        End Using

        ' The list is locked and notifications are turned back on only after the reader, command
        ' and connection have been disposed.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region


#End Region

End Class

End Namespace
