' Read-only export snapshot of fixed asset depreciation books. The list's DataPortal_Fetch runs
' one text query against [fa].[FixedAssetDepreciationBookExport] and wraps the reader in an
' ExtendedSafeDataReader. For each row it asks FixedAssetDepreciationBookExportInfo.GetObject for
' a child, which the data portal fills in Child_Fetch by column name. Each item holds registered
' CSLA properties that are loaded once and exposed only through getters. The list is unlocked for
' adding at the start of the fetch and locked again at the end, with list-changed events restored,
' so callers get the rows ordered by asset code and then book code.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Security
Imports System.Data.SqlClient
Imports Csla
Namespace Export

    ''' <summary>
    ''' One row of the export. Every value is set in Child_Fetch, and none of its properties has a
    ''' setter.
    ''' </summary>
    <Serializable()> _
    Public Class FixedAssetDepreciationBookExportInfo
        Inherits CalvefenReadOnlyBase(Of FixedAssetDepreciationBookExportInfo)
#Region " Properties "


        ''' <summary>
        ''' The registration lambda names the public property this field backs, so renaming a
        ''' property means updating its registration as well.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) _
                  = RegisterProperty(Of Int32)(Function(c) c.Id)

        ''' <summary>
        ''' Overrides the base class Id and is filled from the FixedAssetDepreciationBookID column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _FixedAssetCodeProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.FixedAssetCode)

        Public ReadOnly Property FixedAssetCode() As String
            Get
                Return ReadProperty(_FixedAssetCodeProperty)
            End Get
        End Property


        Private Shared ReadOnly _FixedAssetDescriptionProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.FixedAssetDescription)

        Public ReadOnly Property FixedAssetDescription() As String
            Get
                Return ReadProperty(_FixedAssetDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field name ends in Code but it backs DepreciationBook, so that property returns the
        ''' DepreciationBookCode column value.
        ''' </summary>
        Private Shared ReadOnly _DepreciationBookCodeProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.DepreciationBook)

        Public ReadOnly Property DepreciationBook() As String
            Get
                Return ReadProperty(_DepreciationBookCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationBookDescriptionProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.DepreciationBookDescription)

        Public ReadOnly Property DepreciationBookDescription() As String
            Get
                Return ReadProperty(_DepreciationBookDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationMethodCodeProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.DepreciationMethod)

        Public ReadOnly Property DepreciationMethod() As String
            Get
                Return ReadProperty(_DepreciationMethodCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationMethodDescriptionProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.DepreciationMethodDescription)

        Public ReadOnly Property DepreciationMethodDescription() As String
            Get
                Return ReadProperty(_DepreciationMethodDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationFrequencyProperty As PropertyInfo(Of String) _
            = RegisterProperty(Of String)(Function(c) c.DepreciationFrequency)

        Public ReadOnly Property DepreciationFrequency() As String
            Get
                Return ReadProperty(_DepreciationFrequencyProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsCompanyBookProperty As PropertyInfo(Of Boolean) _
            = RegisterProperty(Of Boolean)(Function(c) c.IsCompanyBook)

        Public ReadOnly Property IsCompanyBook() As Boolean
            Get
                Return ReadProperty(_IsCompanyBookProperty)
            End Get
        End Property

        Private Shared ReadOnly _FinalRoundingAmountProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.FinalRoundingAmount)

        Public ReadOnly Property FinalRoundingAmount() As Decimal
            Get
                Return ReadProperty(_FinalRoundingAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalvageValueProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.SalvageValue)

        Public ReadOnly Property SalvageValue() As Decimal
            Get
                Return ReadProperty(_SalvageValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationYearsProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.DepreciationYears)

        Public ReadOnly Property DepreciationYears() As Decimal
            Get
                Return ReadProperty(_DepreciationYearsProperty)
            End Get

        End Property

        Private Shared ReadOnly _DepreciationMonthsProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.DepreciationMonths)

        Public ReadOnly Property DepreciationMonths() As Decimal
            Get
                Return ReadProperty(_DepreciationMonthsProperty)
            End Get

        End Property

        Private Shared ReadOnly _DepreciationDaysProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.DepreciationDays)

        Public ReadOnly Property DepreciationDays() As Decimal
            Get
                Return ReadProperty(_DepreciationDaysProperty)
            End Get

        End Property

        Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)

        Public ReadOnly Property DepreciationPercentage() As Decimal
            Get
                Return ReadProperty(_DepreciationPercentageProperty)
            End Get

        End Property

        Private Shared ReadOnly _AcquisitionDateProperty As PropertyInfo(Of Nullable(Of Date)) _
            = RegisterProperty(Of Nullable(Of Date))(Function(c) c.AcquisitionDate)

        ''' <summary>
        ''' Unlike the ReadProperty calls in the other getters, GetProperty goes through CSLA's
        ''' per-property read authorization, and so do the other date getters below.
        ''' </summary>
        Public ReadOnly Property AcquisitionDate() As Nullable(Of Date)
            Get
                Return GetProperty(_AcquisitionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _DisposalDateProperty As PropertyInfo(Of Nullable(Of Date)) _
            = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DisposalDate)

        Public ReadOnly Property DisposalDate() As Nullable(Of Date)
            Get
                Return GetProperty(_DisposalDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) _
            = RegisterProperty(Of Date)(Function(c) c.StartDate)

        ''' <summary>
        ''' Non-nullable, unlike the acquisition and disposal dates. It is loaded from the
        ''' DepreciationStartDate column, so the property name differs from the source column.
        ''' </summary>
        Public ReadOnly Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) _
            = RegisterProperty(Of Date)(Function(c) c.EndDate)

        Public ReadOnly Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalUnitsProperty As PropertyInfo(Of Int32) _
              = RegisterProperty(Of Int32)(Function(c) c.TotalUnits)

        Public ReadOnly Property TotalUnits() As Int32
            Get
                Return ReadProperty(_TotalUnitsProperty)
            End Get
        End Property

#End Region

#Region " System.Object overrides "
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Parameterless constructor, which the data portal needs to create the child before it
        ''' calls Child_Fetch.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the list fetch, can build items. The
        ''' reader must already be positioned on a row, because Child_Fetch reads the current record
        ''' without calling Read.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetDepreciationBookExportInfo

            ' FetchChild creates the instance and invokes the private Child_Fetch below with the
            ' same reader, without a round trip through a remote portal.
            Return DataPortal.FetchChild(Of FixedAssetDepreciationBookExportInfo)(dr)

        End Function
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Maps one record to properties by column name. LoadProperty stores values without
        ''' authorization checks or change notification, which is how properties that have no
        ''' setters get filled.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("FixedAssetDepreciationBookID"))
                LoadProperty(_FixedAssetCodeProperty, .GetString("FixedAssetCode"))
                LoadProperty(_FixedAssetDescriptionProperty, .GetString("FixedAssetDescription"))
                LoadProperty(_DepreciationBookCodeProperty, .GetString("DepreciationBookCode"))
                LoadProperty(_DepreciationBookDescriptionProperty, .GetString("DepreciationBookDescription"))
                LoadProperty(_DepreciationMethodCodeProperty, .GetString("DepreciationMethodCode"))
                LoadProperty(_DepreciationMethodDescriptionProperty, .GetString("DepreciationMethodDescription"))
                LoadProperty(_DepreciationFrequencyProperty, .GetString("DepreciationFrequency"))
                LoadProperty(_IsCompanyBookProperty, .GetBoolean("IsCompanyBook"))
                LoadProperty(_FinalRoundingAmountProperty, .GetDecimal("FinalRoundingAmount"))
                LoadProperty(_SalvageValueProperty, .GetDecimal("SalvageValue"))
                LoadProperty(_DepreciationYearsProperty, .GetDecimal("DepreciationYears"))
                LoadProperty(_DepreciationMonthsProperty, .GetDecimal("DepreciationMonths"))
                LoadProperty(_DepreciationDaysProperty, .GetDecimal("DepreciationDays"))
                LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
                LoadProperty(_StartDateProperty, .GetDateTime("DepreciationStartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("DepreciationEndDate"))
                ' The two nullable dates use GetNullableDateTime, while the start and end dates
                ' use GetDateTime, matching their Nullable(Of Date) and Date property types.
                LoadProperty(_AcquisitionDateProperty, .GetNullableDateTime("AcquisitionDate"))
                LoadProperty(_DisposalDateProperty, .GetNullableDateTime("DisposalDate"))
                LoadProperty(_TotalUnitsProperty, .GetInteger("TotalUnits"))

            End With

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Read-only collection of the export rows, filled in one pass by DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
Public Class FixedAssetDepreciationBookExportInfoList
        Inherits CalvefenReadOnlyListBase(Of FixedAssetDepreciationBookExportInfoList, FixedAssetDepreciationBookExportInfo)


#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come from the data portal rather than from direct construction.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads every row of the export source in one query. It takes no criteria, so no filtering
        ''' happens here.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' A read-only list rejects Add, so the lock is lifted for the load and restored at the
            ' end of the method.
            Me.IsReadOnly = False
            ' Suppresses a ListChanged event for each added row during the load. Events are
            ' switched back on after the reader and connection are disposed.
            Me.RaiseListChangedEvents = False

            ' The connection for the platform connection type is released when this Using block
            ' ends.
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = _
                   ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = System.Data.CommandType.Text
                    ' Uses the shared report timeout rather than the SqlCommand default of 30
                    ' seconds.
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                    ' Formats to SELECT * FROM [fa].[FixedAssetDepreciationBookExport] ORDER BY
                    ' FixedAssetCode , DepreciationBookCode ASC. Rows sort by asset first and then
                    ' by book within each asset, both ascending, the first by default.
                    cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1} , {2} ASC ", "[fa].[FixedAssetDepreciationBookExport]", "FixedAssetCode", "DepreciationBookCode")
                    ' Wrapping the raw SqlDataReader gives GetObject the ExtendedSafeDataReader
                    ' accessors that Child_Fetch relies on.
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While sdr.Read

                            ' Each Read advances to the next row before GetObject consumes it, so
                            ' one item is created per row, in query order.
                            Me.Add(FixedAssetDepreciationBookExportInfo.GetObject(sdr))

                        End While

                    End Using

                End Using

            End Using

            ' Relocks the list so callers receive it read-only.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub


#End Region


    End Class

End Namespace
