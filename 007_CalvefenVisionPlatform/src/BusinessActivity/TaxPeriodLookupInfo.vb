' Provides a read-only lookup of periods flagged for tax, payroll or withholding use, each with
' its description, start date and closed state. The list's parameterless fetch forwards a
' criterion holding Nothing to the criteria overload. That overload runs a single query, narrowed
' to rows changed since a given moment when the criterion has a date. Each result row becomes an
' item through GetObject and Child_Fetch, reading the same open reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    <Serializable()>
    Public NotInheritable Class TaxPeriodLookupInfo
        Inherits CalvefenReadOnlyBase(Of TaxPeriodLookupInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Private _startDate As Date
        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property

        Private _closed As Boolean
        Public ReadOnly Property Closed() As Boolean
            Get
                Return _closed
            End Get
        End Property

        ''' <summary>
        ''' These flag fields start as False, but Child_Fetch always sets all three from the row.
        ''' </summary>
        Private _taxPeriod As Boolean = False
        Public ReadOnly Property TaxPeriod() As Boolean
            Get
                Return _taxPeriod
            End Get
        End Property

        Private _payrollPeriod As Boolean = False
        Public ReadOnly Property PayrollPeriod() As Boolean
            Get
                Return _payrollPeriod
            End Get
        End Property

        Private _withholdingPeriod As Boolean = False
        Public ReadOnly Property WithholdingPeriod() As Boolean
            Get
                Return _withholdingPeriod
            End Get
        End Property

#End Region

#Region " Factory "

        ''' <summary>
        ''' Private so that items come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As TaxPeriodLookupInfo
            Return DataPortal.FetchChild(Of TaxPeriodLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Columns are read by name, so their order in the list's SELECT does not matter.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("TaxPeriodId")
                _description = .GetString("Description")
                _startDate = .GetDateTime("StartDate")
                _closed = .GetBoolean("IsClosed")
                _withholdingPeriod = .GetBoolean("WithHolding")
                _payrollPeriod = .GetBoolean("Payroll")
                _taxPeriod = .GetBoolean("Tax")
            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class TaxPeriodLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxPeriodLookupInfoList, TaxPeriodLookupInfo)

#Region " Factory "

        Public Sub New()

        End Sub

#End Region

#Region " Data Access	 "

        ''' <summary>
        ''' A criterion holding Nothing means no date filter, so every flagged period is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TaxPeriodLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of TaxPeriodLookupInfoList, Date?))
            ' Unlocked and muted while adding, because Add is refused on a read-only list.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The WHERE keeps a period when at least one of Tax, Payroll or WithHolding is
                    ' 1, so a period with all three off is never listed. The parentheses matter
                    ' because a date condition may be appended after them with AND, and it must
                    ' apply to all three cases.
                    cmd.CommandText = _
                        String.Format("SELECT {0},{1},{4},{3},{5},{6},{7} FROM {2} WHERE ({5}=1 OR {6}=1 OR {7}=1)", _
                                      "TaxPeriodId", _
                                      "Description", _
                                      "[ba].[TaxPeriod]", _
                                      "IsClosed", _
                                      "StartDate", _
                                      "Tax", _
                                      "Payroll", _
                                      "WithHolding")

                    ' With a date, only rows whose LastModifiedOn is on or after it are returned,
                    ' so a caller holding an earlier list can fetch just the changes. The date is
                    ' passed as a parameter rather than written into the SQL text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read()
                            Me.Add(TaxPeriodLookupInfo.GetObject(sdr))
                        End While
                    End Using
                End Using

            End Using

            ' Locked again only after the reader and connection are disposed.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
