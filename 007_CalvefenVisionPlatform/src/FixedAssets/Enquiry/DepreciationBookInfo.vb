Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Interfaces

Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' The Depreciation book info relating to the fixed asset. 
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DepreciationBookInfo
        Inherits CalvefenReadOnlyBase(Of DepreciationBookInfo)

        ''' <summary>
        ''' Holds the DepreciationBookId column of the row.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id for the depreciation Book.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationBook)
        ''' <summary>
        ''' Gets the depreciation book for the fixed asset.
        ''' </summary>
        ''' <returns>A value containing the code - description for the book</returns>
        Public ReadOnly Property DepreciationBook() As String
            Get
                Return GetProperty(_DepreciationBookProperty)
            End Get
        End Property

        Private Shared ReadOnly _AcquisitionCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AcquisitionCost)
        ''' <summary>
        ''' Gets the acquisition cost at the time of purchase.
        ''' </summary>
        ''' <returns>A value indicating the acquisition cost.</returns>
        Public ReadOnly Property AcquisitionCost() As Decimal
            Get
                Return GetProperty(_AcquisitionCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _AcquisitionDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.AcquisitionDate)
        ''' <summary>
        ''' Gets the acquisition date for the asset. 
        ''' </summary>
        ''' <returns>A nullable date value.</returns>
        Public ReadOnly Property AcquisitionDate() As Nullable(Of Date)
            Get
                Return GetProperty(_AcquisitionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _AppreciationAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AppreciationAmount)
        ''' <summary>
        ''' Gets the appreciation value on the asset in this book
        ''' </summary>
        ''' <returns>The appreciation amount of the asset.</returns>
        Public ReadOnly Property AppreciationAmount() As Decimal
            Get
                Return GetProperty(_AppreciationAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationAmount)
        ''' <summary>
        ''' Gets the depreciation amount on the asset within the book.
        ''' </summary>
        ''' <returns>A value depicting the depreciation value.</returns>
        Public ReadOnly Property DepreciationAmount() As Decimal
            Get
                Return GetProperty(_DepreciationAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastDepreciationDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.LastDepreciationDate)
        ''' <summary>
        ''' Gets the last depreciation date for the asset.
        ''' </summary>
        ''' <returns>A nullable date value.</returns>
        Public ReadOnly Property LastDepreciationDate() As Nullable(Of Date)
            Get
                Return GetProperty(_LastDepreciationDateProperty)
            End Get
        End Property


        Private Shared ReadOnly _DepreciationStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DepreciationStartDate)
        ''' <summary>
        ''' Gets the start date for depreciation of the asset.
        ''' </summary>
        ''' <returns>A value indicating the start date.</returns>
        Public ReadOnly Property DepreciationStartDate() As Date
            Get
                Return GetProperty(_DepreciationStartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
        ''' <summary>
        ''' Gets the percentage of depreciation fro the asset.
        ''' </summary>
        ''' <returns>A value for the percentage depreciation for the asset.</returns>
        Public ReadOnly Property DepreciationPercentage() As Decimal
            Get
                Return GetProperty(_DepreciationPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _WriteDownAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WriteDownAmount)
        ''' <summary>
        ''' Gets the write down amount for the asset.
        ''' </summary>
        ''' <returns>A value for the write down amount.</returns>
        Public ReadOnly Property WriteDownAmount() As Decimal
            Get
                Return GetProperty(_WriteDownAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalvageValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SalvageValue)
        ''' <summary>
        ''' Gets the salvage value for the asset.
        ''' </summary>
        ''' <returns>A value for the possible salvage property. </returns>
        Public ReadOnly Property SalvageValue() As Decimal
            Get
                Return GetProperty(_SalvageValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _DisposalValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DisposalValue)
        ''' <summary>
        ''' Get the value that the asset was disposed of.
        ''' </summary>
        ''' <returns>A value for the disposal amount.</returns>
        Public ReadOnly Property DisposalValue() As Decimal
            Get
                Return GetProperty(_DisposalValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _DisposalDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DisposalDate)
        ''' <summary>
        ''' Gets the date the asset was disposed of.
        ''' </summary>
        ''' <returns>The date the asset was disposed of.</returns>
        Public ReadOnly Property DisposalDate() As Nullable(Of Date)
            Get
                Return GetProperty(_DisposalDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _NetValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NetValue)
        ''' <summary>
        ''' Gets the value for the asset based on the acquision, disposal, appreciation, depreciation and write down amounts. 
        ''' </summary>
        ''' <returns>The net asset value after business steps.</returns>
        Public ReadOnly Property NetValue() As Decimal
            Get
                Return GetProperty(_NetValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProfitAndLossOnDisposalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ProfitAndLossOnDisposal)
        ''' <summary>
        ''' Profit and loss on disposal of asset.
        ''' </summary>
        ''' <returns>A value denoting the P&amp;l on disposal.</returns>
        Public ReadOnly Property ProfitAndLossOnDisposal() As Decimal
            Get
                Return GetProperty(_ProfitAndLossOnDisposalProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepreciationMethod)
        ''' <summary>
        ''' Gets the method of depreciation.
        ''' </summary>
        Public ReadOnly Property DepreciationMethod() As String
            Get
                Return GetProperty(_DepreciationMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _FrequencyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Frequency)
        ''' <summary>
        ''' Raw frequency text as returned by the stored procedure.
        ''' </summary>
        Public ReadOnly Property Frequency() As String
            Get
                Return GetProperty(_FrequencyProperty)
            End Get
        End Property

#Region " Calvefen Framework "

        ''' <summary>
        ''' Instances are made only through GetObject and the data portal, and always from a data
        ''' row.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' Reads only the row the reader is on and never advances it, so the caller must call Read
        ''' first and get True.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DepreciationBookInfo
            Return DataPortal.FetchChild(Of DepreciationBookInfo)(dr)
        End Function

        ''' <summary>
        ''' Each column name must match the result set of the stored procedure. A renamed or missing
        ''' column fails here, not at the query.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("DepreciationBookId"))
                ' Code and description are joined into one display string, and neither is kept on
                ' its own, so this object cannot be used to look up the book by code.
                LoadProperty(_DepreciationBookProperty, CommonCommands.FormatCodeAndDescription(.GetString("DepreciationBookCode"), .GetString("DepreciationBookDescription")))
                LoadProperty(_DepreciationMethodProperty, CommonCommands.FormatCodeAndDescription(.GetString("DepreciationMethodCode"), .GetString("DepreciationMethodDescription")))
                ' Frequency is kept as the raw text from the row, unlike book and method, which go
                ' through FormatCodeAndDescription.
                LoadProperty(_FrequencyProperty, .GetString("DepreciationFrequency"))
                LoadProperty(_AcquisitionCostProperty, .GetDecimal("AcquisitionCost"))
                ' Acquisition, last depreciation and disposal dates are read as nullable. The
                ' depreciation start date below is read as a plain Date.
                LoadProperty(_AcquisitionDateProperty, .GetNullableDateTime("AcquisitionDate"))
                LoadProperty(_AppreciationAmountProperty, .GetDecimal("AppreciationAmount"))
                LoadProperty(_WriteDownAmountProperty, .GetDecimal("WriteDownAmount"))
                LoadProperty(_DepreciationAmountProperty, .GetDecimal("DepreciationAmount"))
                LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
                LoadProperty(_DepreciationStartDateProperty, .GetDateTime("DepreciationStartDate"))
                LoadProperty(_LastDepreciationDateProperty, .GetNullableDateTime("LastDepreciationDate"))
                LoadProperty(_SalvageValueProperty, .GetDecimal("SalvageValue"))
                ' The property is DisposalValue but the column is DisposalAmount. Keep the two
                ' names in step when either changes.
                LoadProperty(_DisposalValueProperty, .GetDecimal("DisposalAmount"))
                LoadProperty(_DisposalDateProperty, .GetNullableDateTime("DisposalDate"))
                ' Profit or loss and net value are taken as the procedure supplies them. Nothing
                ' in this class works them out from the other amounts.
                LoadProperty(_ProfitAndLossOnDisposalProperty, .GetDecimal("ProfitLossAmount"))
                LoadProperty(_NetValueProperty, .GetDecimal("NetAmount"))
            End With
        End Sub

#End Region

    End Class


#Region " Collection Class "

    <Serializable()>
    Public NotInheritable Class DepreciationBookInfoList
        Inherits CalvefenReadOnlyListBase(Of DepreciationBookInfoList, DepreciationBookInfo)

#Region " Calvefen Framework "

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' Returns one item per row the procedure returns for the asset. The list is empty when the
        ''' asset has no books.
        ''' </summary>
        Friend Shared Function GetList(fixedAssetId As Integer) As DepreciationBookInfoList
            Return DataPortal.FetchChild(Of DepreciationBookInfoList)(fixedAssetId)
        End Function

        Private Sub Child_Fetch(fixedAssetId As Integer)

            ' The list must be writable for Add to work. It is made read-only again once loading
            ' is done.
            IsReadOnly = False
            ' Turns off change notifications while rows are added in bulk, so listeners are not
            ' told once per row.
            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[getFixedAssetDepreciationBooksInfoEnquiry]"
                    cmd.Parameters.AddWithValue("@FixedAssetId", fixedAssetId)
                    ' The procedure gets the user's system date rather than working from the
                    ' database server's clock.
                    cmd.Parameters.AddWithValue("@SystemDate", UserDefaultManager.GetManager.CM.SystemDate)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Items keep the order in which the procedure returns the rows. No sorting
                        ' is done here.
                        While dr.Read
                            Add(DepreciationBookInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using

            ' Once loaded, the list cannot be changed by callers, and change events resume.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


#End Region


End Namespace
