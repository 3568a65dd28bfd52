Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    ''' <summary>
    ''' Read-only snapshot of one TaxBox row, loaded by its id. Check IsValid before using the other
    ''' properties.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TaxBoxDetailInfo
        Inherits CalvefenReadOnlyBase(Of TaxBoxDetailInfo)

#Region "Business Properties"

        ''' <summary>
        ''' The registered properties are set only through LoadProperty in DataPortal_Fetch. They
        ''' have no public setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The TaxBoxId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        ''' <summary>
        ''' The Tax Box Code
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Code() As String
            Get

                Return GetProperty(_CodeProperty)

            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' The Tax Box Description
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Description() As String
            Get

                Return GetProperty(_DescriptionProperty)

            End Get
        End Property

        Private Shared ReadOnly _ExpressionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Expression)

        ''' <summary>
        ''' The formula used to generate the amount for the TaxBox
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Expression() As String
            Get

                Return GetProperty(_ExpressionProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsEditableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsEditable)

        ''' <summary>
        ''' A flag used to determine if the properties of a tax box can be edited
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsEditable() As Boolean
            Get

                Return GetProperty(_IsEditableProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsCalculatableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCalculatable)

        ''' <summary>
        ''' A flag used to determine if the system calculates the amount for the TaxBox
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsCalculatable() As Boolean
            Get

                Return GetProperty(_IsCalculatableProperty)

            End Get
        End Property

        ''' <summary>
        ''' IsTax, IsPayroll and IsWithHolding are loaded independently. Any combination of the
        ''' three can be set for one box.
        ''' </summary>
        Private Shared ReadOnly _IsTaxProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsTax)

        ''' <summary>
        ''' A flag used to determine if the tax amount will be set if the calculate amounts function is run
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsTax() As Boolean
            Get

                Return GetProperty(_IsTaxProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsPayrollProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPayroll)

        ''' <summary>
        ''' A flag used to determine if the payroll amount will be set if the calculate amounts function is run
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsPayroll() As Boolean
            Get

                Return GetProperty(_IsPayrollProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsWithHoldingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsWithHolding)

        ''' <summary>
        ''' A flag used to determine if the withholding amount will be set if the calculate amounts function is run
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsWithHolding() As Boolean
            Get

                Return GetProperty(_IsWithHoldingProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsCalculationSheetProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCalculationSheet)

        ''' <summary>
        ''' A flag used to determine if the tax box is shown in a calculation worksheet
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsCalculationSheet() As Boolean
            Get

                Return GetProperty(_IsCalculationSheetProperty)

            End Get
        End Property

        ''' <summary>
        ''' This flag is exposed as AllowTaxCode in TaxBoxLookupInfo.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaxCodeActive)

        ''' <summary>
        ''' A flag used to determine if the tax box is shown in a transaction as tax code selectable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TaxCodeActive() As Boolean
            Get

                Return GetProperty(_TaxCodeActiveProperty)

            End Get
        End Property

        ''' <summary>
        ''' This flag is exposed as AllowAccount in TaxBoxLookupInfo.
        ''' </summary>
        Private Shared ReadOnly _AccountActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AccountActive)

        ''' <summary>
        ''' A flag used to determine if the tax box is shown in a transaction with accounts as allowable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountActive() As Boolean
            Get

                Return GetProperty(_AccountActiveProperty)

            End Get
        End Property

        Private Shared ReadOnly _IsComparableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsComparable)

        ''' <summary>
        ''' A flag used to determine if the tax box can be compared against other tax boxes
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsComparable() As Boolean
            Get

                Return GetProperty(_IsComparableProperty)

            End Get
        End Property

        Private Shared ReadOnly _ShowDecimalProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowDecimal)

        ''' <summary>
        ''' A flag used to determine if the tax box amount displayed will be to the cent
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ShowDecimal() As Boolean
            Get

                Return GetProperty(_ShowDecimalProperty)

            End Get
        End Property

        ''' <summary>
        ''' A plain field, not a registered property. It stays False when no row matches the
        ''' requested id.
        ''' </summary>
        Private _IsValid As Boolean = False

        ''' <summary>
        ''' IsValid flag
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _IsValid
            End Get
        End Property


#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private constructor used by the factory function
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'not intended to be called
        End Sub

        ''' <summary>
        '''   returns requested object
        ''' </summary>
        ''' <param name="Id">Id for object fetch</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetObject(ByVal Id As Integer) As TaxBoxDetailInfo

            ' An unknown id does not return Nothing. It returns an object whose IsValid is False.
            Return DataPortal.Fetch(Of TaxBoxDetailInfo)(New SingleCriteria(Of TaxBoxDetailInfo, Integer)(Id))

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads the object's properties from the database
        ''' </summary>
        ''' <param name="criteria">Fetch criteria</param>
        ''' <remarks></remarks>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxBoxDetailInfo, Integer))

            ' The connection and command are disposed when the fetch finishes, including when a
            ' read throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' Only the fixed table and column names are formatted into the text. The id
                    ' goes in as a parameter.
                    cmd.CommandText =
                        String.Format("SELECT * FROM {0} WHERE {1} = @TaxBoxId",
                                      "[ba].[TaxBox]", "TaxBoxId")

                    ' AddWithValue infers the SQL type from the Integer value of the criteria.
                    cmd.Parameters.AddWithValue("@TaxBoxId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        With dr

                            ' Only the first matching row is loaded. Any further rows are ignored.
                            If .Read Then

                                _IsValid = True
                                ' The query uses SELECT *, so renaming a column in the table
                                ' breaks these reads when the fetch runs, not at compile time.
                                LoadProperty(_IdProperty, .GetInteger("TaxBoxId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExpressionProperty, .GetString("Expression"))
                                LoadProperty(_IsEditableProperty, .GetBoolean("IsEditable"))
                                LoadProperty(_IsCalculatableProperty, .GetBoolean("IsCalculatable"))
                                LoadProperty(_IsTaxProperty, .GetBoolean("IsTax"))
                                LoadProperty(_IsPayrollProperty, .GetBoolean("IsPayroll"))
                                LoadProperty(_IsWithHoldingProperty, .GetBoolean("IsWithHolding"))
                                LoadProperty(_IsCalculationSheetProperty, .GetBoolean("IsCalculationSheet"))
                                LoadProperty(_TaxCodeActiveProperty, .GetBoolean("TaxCodeActive"))
                                LoadProperty(_AccountActiveProperty, .GetBoolean("AccountActive"))
                                LoadProperty(_IsComparableProperty, .GetBoolean("IsComparable"))
                                LoadProperty(_ShowDecimalProperty, .GetBoolean("ShowDecimal"))

                            End If

                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
