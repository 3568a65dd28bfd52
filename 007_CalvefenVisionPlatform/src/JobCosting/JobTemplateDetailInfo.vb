' Provides a read-only, serializable snapshot of one job-costing template row: its code,
' description, active flag, five cost mark-ups, quote validity period, posting and invoicing
' methods, retention policy and group. Callers get an instance only through GetObject, either by
' Id or by Code, and the code is first resolved to an Id with a scalar query. Both paths end in
' DataPortal_Fetch, which reads the matching row and loads the scalar properties and the IsValid
' flag. The cost centre and stage child lists are not read there; each is fetched the first time
' it is accessed, using the loaded Id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobTemplateDetailInfo
        Inherits CalvefenReadOnlyBase(Of JobTemplateDetailInfo)

#Region " Business Methods & Properties "

#Region " Properties "

        ''' <summary>
        ''' Each shared PropertyInfo registers its property with CSLA from the lambda. It is the key
        ''' that GetProperty and LoadProperty use to read and store the value in the field manager,
        ''' so the registration is shared by all instances while each object holds its own values.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id.
        ''' </summary>
        ''' <value></value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Overrides the base class Id and returns the JobTemplateId column loaded by
                ' DataPortal_Fetch.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Gets the Code.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets the Description.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        ''' <summary>
        ''' Gets the IsActive.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' The five mark-up properties hold Decimal values copied straight from the row, with no
        ''' range check or rounding applied in this class.
        ''' </summary>
        Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
        ''' <summary>
        ''' Gets the LabourMarkUp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property LabourMarkUp() As Decimal
            Get
                Return GetProperty(_LabourMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
        ''' <summary>
        ''' Gets the MaterialMarkUp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property MaterialMarkUp() As Decimal
            Get
                Return GetProperty(_MaterialMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Backed by the PurchaseMarkUp column, whose name lacks the s in the property name, so the
        ''' fetch maps the two explicitly.
        ''' </summary>
        Private Shared ReadOnly _PurchasesMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchasesMarkUp)
        ''' <summary>
        ''' Gets the PurchasesMarkUp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property PurchasesMarkUp() As Decimal
            Get
                Return GetProperty(_PurchasesMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
        ''' <summary>
        ''' Gets the SubContractMarkUp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property SubContractMarkUp() As Decimal
            Get
                Return GetProperty(_SubContractMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
        ''' <summary>
        ''' Gets the EquipmentMarkUp.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property EquipmentMarkUp() As Decimal
            Get
                Return GetProperty(_EquipmentMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Whole number of days read directly from the DaysQuoteAppliesFor column.
        ''' </summary>
        Private Shared ReadOnly _DaysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DaysQuoteAppliesFor)
        ''' <summary>
        ''' Gets the DaysQuoteAppliesFor.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property DaysQuoteAppliesFor() As Integer
            Get
                Return GetProperty(_DaysQuoteAppliesForProperty)
            End Get
        End Property

        Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)
        ''' <summary>
        ''' Gets the AdvancedJob.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property AdvancedJob() As Boolean
            Get
                Return GetProperty(_AdvancedJobProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled by converting the JobPostByMethodId column to the JobPostByMethod enumeration
        ''' through GetEnum.
        ''' </summary>
        Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of JobPostByMethod) = RegisterProperty(Of JobPostByMethod)(Function(c) c.JobPostByMethod)
        ''' <summary>
        ''' Gets the JobPostByMethod.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property JobPostByMethod() As JobPostByMethod
            Get
                Return GetProperty(_JobPostByMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of JobTemplateCostCentreDetailInfoList) = RegisterProperty(Of JobTemplateCostCentreDetailInfoList)(Function(c) c.CostCentres)
        ''' <summary>
        ''' Gets the CostCentres.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property CostCentres() As JobTemplateCostCentreDetailInfoList
            Get
                ' Lazy load: the list is fetched only when its field has never been loaded. For a
                ' template with Id 12, the first read calls
                ' JobTemplateCostCentreDetailInfoList.GetList(12) and stores the result, and later
                ' reads return that stored list without another fetch.
                If FieldManager.FieldExists(_CostCentresProperty) = False Then
                    ' Depends on Id having been loaded first. If the fetch found no row, Id keeps
                    ' its default and that value is passed to GetList.
                    LoadProperty(_CostCentresProperty, JobTemplateCostCentreDetailInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_CostCentresProperty)
            End Get
        End Property

        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of JobTemplateStageDetailInfoList) = RegisterProperty(Of JobTemplateStageDetailInfoList)(Function(c) c.Stages)
        ''' <summary>
        ''' Gets the Stages.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Stages() As JobTemplateStageDetailInfoList
            Get
                ' Follows the same load-once pattern as CostCentres, passing this template's Id to
                ' JobTemplateStageDetailInfoList.GetList on the first read.
                If FieldManager.FieldExists(_StagesProperty) = False Then
                    LoadProperty(_StagesProperty, JobTemplateStageDetailInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_StagesProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionPolicyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionPolicy)
        ''' <summary>
        ''' Gets the RetentionPolicy.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property RetentionPolicy() As Integer
            Get
                ' Returns the raw RetentionPolicyId integer from the row; it is not resolved into
                ' a policy object here.
                Return GetProperty(_RetentionPolicyProperty)
            End Get
        End Property

        Private Shared ReadOnly _InvoicingMethodProperty As PropertyInfo(Of JobInvoicingMethod) = RegisterProperty(Of JobInvoicingMethod)(Function(c) c.InvoicingMethod)
        ''' <summary>
        ''' Gets the InvoicingMethod.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property InvoicingMethod() As JobInvoicingMethod
            Get
                ' When a row is read, this always holds a value: NotApplicable stands in for a
                ' null JobInvoicingMethodId column.
                Return GetProperty(_InvoicingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupId)
        ''' <summary>
        ''' Gets the GroupId.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property GroupId() As Integer
            Get
                ' Loaded only when the JobGroupId column is not null; otherwise the property keeps
                ' its registered default.
                Return GetProperty(_GroupIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a managed property, left False until DataPortal_Fetch reads a
        ''' row. The fetch does not raise an error when no template matches, so this flag is how
        ''' callers tell a found template from an empty object.
        ''' </summary>
        Private _isValid As Boolean = False
        ''' <summary>
        ''' Gets the IsValid.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#End Region

#Region " Criteria "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="JobTemplateDetailInfo" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="Id">The Id parameter of the JobTemplateDetailInfo to fetch.</param>
        ''' <returns>A reference to the fetched <see cref="JobTemplateDetailInfo" /> object.</returns>
        Public Shared Function GetObject(ByVal Id As Integer) As JobTemplateDetailInfo

            ' DataPortal.Fetch builds the object through the private constructor and runs
            ' DataPortal_Fetch with the Id wrapped in a SingleCriteria.
            Return DataPortal.Fetch(Of JobTemplateDetailInfo)(New SingleCriteria(Of JobTemplateDetailInfo, Integer)(Id))

        End Function

        ''' <summary>
        ''' Factory method. Loads a <see cref="JobTemplateDetailInfo" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="code">The Code parameter of the Job to fetch.</param>
        ''' <returns>A reference to the fetched <see cref="JobTemplateDetailInfo" /> object.</returns>
        Public Shared Function GetObject(code As String) As JobTemplateDetailInfo

            ' Resolves the code to an Id, then reuses the Id overload. The formatted text becomes
            ' a SELECT of JobTemplateId from [jc].[JobTemplate] WHERE Code = @Code, with the code
            ' passed as a parameter. If no row matches, the nullable result is Nothing and
            ' GetValueOrDefault(0) turns it into 0, so GetObject(0) is fetched and IsValid shows
            ' whether a row exists for that value.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Code", "JobTemplateId", "[jc].[JobTemplate]", "Code"), "@Code", code).GetValueOrDefault(0))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="JobTemplateDetailInfo" /> object from the data source, based on given criteria.
        ''' </summary>
        ''' <param name="criteria">The fetch criteria.</param>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobTemplateDetailInfo, Integer))

            ' Opens the Platform connection through ConnectionManager. The nested Using blocks
            ' dispose the reader, the command and then the manager in reverse order, even when an
            ' exception is thrown.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' String.Format inserts only the fixed table and key column names; the Id
                    ' itself is supplied through the @JobTemplateId parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @JobTemplateId", "[jc].[JobTemplate]", "JobTemplateId")
                    cmd.Parameters.AddWithValue("@JobTemplateId", criteria.Value)

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read. When no row matches, nothing is loaded,
                        ' IsValid stays False and the properties keep their defaults.
                        If sdr.Read() Then

                            With sdr
                                ' Marks the object as found before its columns are copied into the
                                ' managed properties.
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("JobTemplateId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_AdvancedJobProperty, .GetBoolean("AdvancedJob"))
                                ' GetEnum converts the stored integer column into the
                                ' JobPostByMethod value.
                                LoadProperty(_JobPostByMethodProperty, .GetEnum(Of JobPostByMethod)("JobPostByMethodId"))
                                LoadProperty(_LabourMarkUpProperty, .GetDecimal("LabourMarkUp"))
                                LoadProperty(_MaterialMarkUpProperty, .GetDecimal("MaterialMarkUp"))
                                LoadProperty(_PurchasesMarkUpProperty, .GetDecimal("PurchaseMarkUp"))
                                LoadProperty(_SubContractMarkUpProperty, .GetDecimal("SubContractMarkUp"))
                                LoadProperty(_EquipmentMarkUpProperty, .GetDecimal("EquipmentMarkUp"))
                                LoadProperty(_DaysQuoteAppliesForProperty, .GetInteger("DaysQuoteAppliesFor"))
                                LoadProperty(_RetentionPolicyProperty, .GetInteger("RetentionPolicyId"))

                                ' The null check keeps GroupId unloaded for templates that have no
                                ' group, rather than reading a null column.
                                If Not .IsDBNull("JobGroupId") Then
                                    LoadProperty(_GroupIdProperty, .GetInteger("JobGroupId"))
                                End If
                                ' A null invoicing method is mapped to NotApplicable; any other
                                ' value is converted with GetEnum.
                                If .IsDBNull("JobInvoicingMethodId") Then
                                    LoadProperty(_InvoicingMethodProperty, JobInvoicingMethod.NotApplicable)
                                Else
                                    LoadProperty(_InvoicingMethodProperty, .GetEnum(Of JobInvoicingMethod)("JobInvoicingMethodId"))
                                End If

                                LoadProperty(_RetentionPolicyProperty, .GetInteger("RetentionPolicyId"))
                            End With

                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
