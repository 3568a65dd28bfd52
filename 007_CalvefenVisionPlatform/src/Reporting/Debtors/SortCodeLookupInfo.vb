Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Reporting.Debtors


    ''' <summary>
    ''' One sort code as a combo or checked-list item. No active flag is read for sort codes.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements IComboCheckedList


#Region " Business Properties "

        Private _Id As Integer
        Private _code As String
        Private _description As String

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                ' The query reads no IsActive column, so every sort code, including "(None)",
                ' reports itself as active.
                Return True
            End Get
        End Property

#End Region


#Region " Factory Methods "

        Private Sub New()
            ' forces use of factory methods.
        End Sub

        ''' <summary>
        ''' The placeholder is built directly rather than through the data portal, so its fields are
        ''' set here instead of in a Child_Create. It uses the same -1 and "(None)" values as the
        ''' other lookups.
        ''' </summary>
        Friend Shared Function NewObject() As SortCodeLookupInfo

            Return New SortCodeLookupInfo With {
                ._Id = -1,
                ._code = "(None)",
                ._description = "(None)"
            }
        End Function

        ''' <summary>
        ''' Used by the SortCodeLookupInfoList fetch, this method retrieves this
        ''' child object from the current data row.
        ''' </summary>
        ''' <param name="dr">The current data row from the list fetch</param>
        ''' <returns>A populated child object</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SortCodeLookupInfo

            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                _Id = .GetInteger("SortCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")

            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Class SortCodeLookupInfoList.
    ''' </summary>
    ''' <remarks>
    ''' The provided sort codes are those linked to active customers which is only needed as at 1.0.  This list will need to expand
    ''' to include all active table records in our sort code table when the company sort code option is introduced.
    ''' </remarks>
    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' There is no date overload, so every fetch reloads the full filtered list.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            Me.IsReadOnly = False

            ' The "(None)" entry is added before the query runs, so it is always at index 0.
            Me.Add(SortCodeLookupInfo.NewObject)

            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text


                    ' Only rows flagged CustomerActive = 1 are returned. The table comes from the
                    ' cm schema, not dr, and has no LastModifiedOn filter.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} FROM {3} WHERE {4} = 1", _
                        "SortCodeId", "Code", "Description", "[cm].[SortCode]", "CustomerActive")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read

                            Me.Add(SortCodeLookupInfo.GetObject(dr))

                        Loop
                    End Using

                End Using
            End Using
            Me.IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
