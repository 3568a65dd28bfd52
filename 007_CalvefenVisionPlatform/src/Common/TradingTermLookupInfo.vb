' Loads trading terms as lookup items. TradingTermLookupInfoList queries [cm].[TradingTerm],
' optionally only rows changed since a date, and creates one TradingTermLookupInfo per reader row.
' Each item gives its Description as both the code and the description of the ILookupInfo
' interface, plus the day count and the customer and supplier flags.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' <summary>
    ''' Pick-list item that keeps only the id, description, day count and the two active flags, and
    ''' leaves out the term type and the system flag.
    ''' </summary>
    <Serializable()> _
    Public Class TradingTermLookupInfo
        Inherits CalvefenReadOnlyBase(Of TradingTermLookupInfo)
        Implements ILookupInfo

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Private interface member: the lookup code is the description text, reachable only
        ''' through ILookupInfo.
        ''' </summary>
        Private ReadOnly Property Code As String Implements ILookupInfo.Code
            Get
                Return Me.Description
            End Get
        End Property

        ''' <summary>
        ''' Named apart so it doesn't clash with the public Description property; both return the
        ''' same value.
        ''' </summary>
        Private ReadOnly Property Description1 As String Implements ILookupInfo.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private _days As Integer
        Public ReadOnly Property Days() As Integer
            Get
                Return _days
            End Get
        End Property

        Private _customersActive As Boolean
        Public ReadOnly Property CustomersActive() As Boolean
            Get
                Return _customersActive
            End Get
        End Property

        Private _suppliersActive As Boolean
        Public ReadOnly Property SuppliersActive() As Boolean
            Get
                Return _suppliersActive
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()

            ' require use of factory methods

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the list once per row; the list keeps ownership of the reader and does the
        ''' advancing.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TradingTermLookupInfo
            Return DataPortal.FetchChild(Of TradingTermLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads only the current row and leaves the other columns of the SELECT * result
        ''' untouched.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("TradingTermId")
                _Description = .GetString("Description")
                _days = .GetInteger("NumberOfDays")
                _customersActive = .GetBoolean("CustomersActive")
                _suppliersActive = .GetBoolean("SuppliersActive")

            End With

        End Sub
#End Region

    End Class

    <Serializable()> _
    Public Class TradingTermLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TradingTermLookupInfoList, TradingTermLookupInfo)

#Region " Constructor "

        Private Sub New()
            'Enforce Factory Use
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A null date means no WHERE clause, so every trading term is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of PriorityLookupInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PriorityLookupInfoList, Nullable(Of Date)))
            ' Add is only allowed while the list is open, and change events are paused during the
            ' bulk load and turned back on at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT * FROM {0} ", "[cm].[TradingTerm]")

                        ' With a date, only rows with LastModifiedOn on or after it are returned.
                        If criteria.Value.HasValue Then
                            .CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                            .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                        End If

                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                Me.Add(TradingTermLookupInfo.GetObject(dr))
                            End While

                        End Using

                    End With

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
