' Supplies a read-only list of tax boxes, each holding id, code, description and the account and
' tax-code flags. The list is cached in a shared field after its first load. GetList reaches the
' data portal only while that cache is empty. DataPortal_Fetch reads five columns from the tax box
' table and hands each row to TaxBoxLookupInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    ''' <summary>
    ''' provides a list of available tax boxes
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class TaxBoxLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxBoxLookupInfoList, TaxBoxLookupInfo)

#Region "Factory Methods"

        Private Sub New()
            'not intended to be called
        End Sub

        ''' <summary>
        ''' Shared by every caller in the process, so tax box changes made after the first fetch are
        ''' not seen while this instance is held; nothing here resets it.
        ''' </summary>
        Private Shared _instance As TaxBoxLookupInfoList = Nothing

        Public Shared Function GetList() As TaxBoxLookupInfoList

            ' Only the first call hits the database; every later call returns the same list
            ' object.
            If _instance Is Nothing Then

                _instance = DataPortal.Fetch(Of TaxBoxLookupInfoList)()

            End If
            Return _instance

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads the object's properties from the database
        ''' </summary>
        ''' <remarks></remarks>
        Private Shadows Sub DataPortal_Fetch()
            Me.IsReadOnly = False
            ' Adding is blocked while the list is read-only, so it is unlocked and notifications
            ' are paused for the load.
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' Column names match what TaxBoxLookupInfo.Child_Fetch reads; every tax box
                    ' row is returned, with no filter or ordering.
                    cmd.CommandText =
                        String.Format("SELECT {0}, {1}, {2}, {3}, {4} FROM {5} ",
                                      "TaxBoxId", "Code", "Description",
                                      "AccountActive", "TaxCodeActive", "[ba].[TaxBox]")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read

                            Me.Add(TaxBoxLookupInfo.GetObject(dr))

                        Loop

                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
