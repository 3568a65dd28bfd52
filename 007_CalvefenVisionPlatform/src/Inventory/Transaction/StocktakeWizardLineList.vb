' Builds the candidate product list for a stocktake wizard by calling the [ic].[StocktakeWizard]
' stored procedure with four table-valued filters and four scalar options. Each result row becomes
' an editable StocktakeWizardLine holding display labels and an Include flag. Include starts true
' only when the row has no stocktake number. For rows that do have one, a warning rule forces
' Include to false and CanWriteProperty refuses edits to it. GetList is the entry point; the data
' portal calls the list's Child_Fetch, which calls StocktakeWizardLine.GetObject for each row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Transaction
    <Serializable>
    Public Class StocktakeWizardLineList
        Inherits CalvefenBusinessListBase(Of StocktakeWizardLineList, StocktakeWizardLine)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Uses FetchChild, so the list is created as a child object; the data portal picks the
        ''' Child_Fetch overload that matches these arguments in this order.
        ''' </summary>
        Public Shared Function GetList(products As String, groups As String, sortcodes As String, costingMethods As String, includeInactive As Boolean, includeLot As Boolean, includeSerial As Boolean, locationId As Int32) As StocktakeWizardLineList

            Return DataPortal.FetchChild(Of StocktakeWizardLineList)(products, groups, sortcodes, costingMethods, includeInactive, includeLot, includeSerial, locationId)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Change events are muted while rows are added and turned back on at the end.
        ''' </summary>
        Private Sub Child_Fetch(products As String, groups As String, sortcodes As String, costingMethods As String, includeInactive As Boolean, includeLot As Boolean, includeSerial As Boolean, locationId As Int32)
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[StocktakeWizard]"

                    ' The four filter strings are sent as table-valued parameters through the
                    ' AddTableParameter extension, one for each filter dimension.
                    cmd.Parameters.AddTableParameter("@ProductId", products)
                    cmd.Parameters.AddTableParameter("@GroupId", groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", sortcodes)
                    cmd.Parameters.AddTableParameter("@CostingMethodId", costingMethods)

                    ' AddWithValue infers the SQL types from the .NET values: bit for the Booleans
                    ' and int for the location id.
                    cmd.Parameters.AddWithValue("@IncludeInactive", includeInactive)
                    cmd.Parameters.AddWithValue("@IncludeLot", includeLot)
                    cmd.Parameters.AddWithValue("@IncludeSerial", includeSerial)
                    cmd.Parameters.AddWithValue("@LocationId", locationId)


                    ' Rows are added in the order the procedure returns them, one
                    ' StocktakeWizardLine each.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(StocktakeWizardLine.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' One product row in the wizard; Include is its only writable property.
    ''' </summary>
    <Serializable>
    Public Class StocktakeWizardLine
        Inherits CalvefenGeneralBusinessBase(Of StocktakeWizardLine)

#Region " Business Properties and Methods "

        '_____________________________________________________________________ Id
        Public Overrides ReadOnly Property Id As Integer
            Get
                ' Holds the ProductId of the row, not a stocktake line id.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property ProductCodeAndDescription As String
            Get
                Return GetProperty(_ProductCodeAndDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCodeAndDescription)

        '_____________________________________________________________________ Include
        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

        '_____________________________________________________________________ ProductSortCodeAndDescription
        Public ReadOnly Property ProductSortCodeAndDescription As String
            Get
                Return GetProperty(_ProductSortCodeAndDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductSortCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodeAndDescription)

        Public ReadOnly Property ProductGroupCodeAndDescription As String
            Get
                Return GetProperty(_ProductGroupCodeAndDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductGroupCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroupCodeAndDescription)


        Public ReadOnly Property ProductLocationCodeAndDescription As String
            Get
                Return GetProperty(_ProductLocationCodeAndDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductLocationCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductLocationCodeAndDescription)

        Public ReadOnly Property StocktakeNumber As String
            Get
                Return GetProperty(_StocktakeNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _StocktakeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StocktakeNumber)

        Public ReadOnly Property BinNo As String
            Get
                Return GetProperty(_BinNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _BinNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BinNo)

        ''' <summary>
        ''' Locks only Include, and only when StocktakeNumber is non-empty; VB's string "&lt;&gt;"
        ''' treats Nothing as equal to "", so a Nothing number leaves Include editable.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _IncludeProperty.Name AndAlso StocktakeNumber <> "" Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The rule is tied to StocktakeNumber rather than Include, so it runs when that property's
        ''' rules are checked, as Child_Fetch does after loading.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of StocktakeWizardLine)(AddressOf IncludeWarning, _StocktakeNumberProperty)
        End Sub
        ''' <summary>
        ''' A rule that fails with Warning severity is reported as a warning and not as an error.
        ''' LoadProperty sets Include to false and skips the write check that would otherwise block
        ''' it.
        ''' </summary>
        Public Shared Function IncludeWarning(target As StocktakeWizardLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.StocktakeNumber <> "" Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "This item is already in an existing stocktake."
                target.LoadProperty(_IncludeProperty, False)
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub
        ''' <summary>
        ''' Called once per reader row by StocktakeWizardLineList.Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StocktakeWizardLine
            Return DataPortal.FetchChild(Of StocktakeWizardLine)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row only. Include depends on StocktakeNumber, so StocktakeNumber must
        ''' be loaded first.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_ProductCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("Code"), .GetString("Description")))


                ' A sort code is optional: a null SortCodeCode gives an empty label, while group
                ' and location labels are always formatted.
                LoadProperty(_ProductSortCodeAndDescriptionProperty, If(.IsDBNull("SortCodeCode"), String.Empty, String.Format("{0} ({1})", .GetString("SortCodeCode"), .GetString("SortCodeDescription"))))
                LoadProperty(_ProductGroupCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("GroupCode"), .GetString("GroupDescription")))
                LoadProperty(_ProductLocationCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("LocationCode"), .GetString("LocationDescription")))

                LoadProperty(_BinNoProperty, .GetString("BinNo"))

                LoadProperty(_StocktakeNumberProperty, .GetString("StocktakeNumber"))
                ' Include defaults to true exactly when StocktakeNumber, loaded on the line above,
                ' is an empty string.
                LoadProperty(_IncludeProperty, StocktakeNumber.Equals(""))

                ' Runs IncludeWarning once loading is done, so a product already in a stocktake
                ' shows the warning and keeps Include false.
                ValidationRules.CheckRules(_StocktakeNumberProperty.Name)
            End With
        End Sub

#End Region

    End Class
End Namespace
