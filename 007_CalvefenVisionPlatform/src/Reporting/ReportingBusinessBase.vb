Imports Csla
Imports System.Reflection
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting

    ''' <summary>
    ''' Base object for reporting
    ''' </summary>
    <Serializable()> _
    Public Class ReportingBusinessBase(Of T As ReportingBusinessBase(Of T))
        Inherits Core.CalvefenGeneralBusinessBase(Of T)
        Implements IReportingBusinessBase

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registers Id as a managed property so its value is stored by the field manager; the
        ''' getter below reads it back through the same registration.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements IReportingBusinessBase.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name is loaded from the fetch criteria in DataPortal_Fetch and has no setter, so it only
        ''' changes through a fetch.
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Name)
        Public ReadOnly Property Name() As String Implements IReportingBusinessBase.Name
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

#End Region


        ''' <summary>
        ''' Filled once in DataPortal_Fetch from ReportTemplateList.GetList, keyed on the report
        ''' name, the requested layout and the runtime type's full name, so each subclass gets its
        ''' own template list.
        ''' </summary>
        Private Shared ReadOnly _TemplatesProperty As PropertyInfo(Of ReportTemplateList) = RegisterProperty(Of ReportTemplateList)(Function(p) p.Templates)
        ''' <summary>
        ''' List of report templates available for this report
        ''' </summary>
        Public ReadOnly Property Templates() As ReportTemplateList Implements IReportingBusinessBase.Templates
            Get
                Return GetProperty(_TemplatesProperty)
            End Get
        End Property

        ''' <summary>
        ''' DataPortal_Fetch resets this to 0; callers change it through the public setter
        ''' afterwards.
        ''' </summary>
        Private Shared ReadOnly _SelectedTemplateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SelectedTemplate)
        ''' <summary>
        ''' Id of the template currently selected
        ''' </summary>
        Public Property SelectedTemplate() As Integer Implements IReportingBusinessBase.SelectedTemplate
            Get
                Return GetProperty(_SelectedTemplateProperty)
            End Get
            Set(ByVal value As Integer)
                ' SetProperty goes through the managed field, so the change is tracked by the base
                ' class and can trigger rules for this property.
                SetProperty(_SelectedTemplateProperty, value)
            End Set
        End Property

        Public ReadOnly Property CanAccessReport() As Boolean Implements IReportingBusinessBase.CanAccessReport
            Get
                ' Each of these four flags passes straight through to the matching base permission
                ' check, so the reporting interface reports the same answers as the base object.
                Return CanAccess()
            End Get
        End Property

        Public ReadOnly Property CanEditReport() As Boolean Implements IReportingBusinessBase.CanEditReport
            Get
                Return CanEdit()
            End Get
        End Property

        Public ReadOnly Property CanAddReport() As Boolean Implements IReportingBusinessBase.CanAddReport
            Get
                Return CanAdd()
            End Get
        End Property

        Public ReadOnly Property CanDeleteReport() As Boolean Implements IReportingBusinessBase.CanDeleteReport
            Get
                Return CanDelete()
            End Get
        End Property


        ''' <summary>
        ''' Reports are considered back office objects. Bypassing do not worry about security checks
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                ' Returning True makes the base class skip its security checks for every reporting
                ' subclass.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Name of the list for saving setting back
        ''' </summary>
        Public Overridable WriteOnly Property SourceList() As String Implements IReportingBusinessBase.SourceList
            Set(ByVal value As String)
                ' Subclasses must override this setter; assigning it on the base class always
                ' throws.
                Throw New NotImplementedException("This property should be overridden by the programmer")
            End Set
        End Property

        ''' <summary>
        ''' Set to False on fetch and in MarkOld; nothing in this class sets it to True.
        ''' </summary>
        Private Shared ReadOnly _IsSerializedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsSerialized)
        Public ReadOnly Property IsSerialized() As Boolean Implements IReportingBusinessBase.IsSerialized
            Get
                Return GetProperty(_IsSerializedProperty)
            End Get
        End Property

        Public Sub MarkValid() Implements IReportingBusinessBase.MarkValid
            ' Runs the rules in the OnUpdate state. In that state
            ' PreventValidationRulesWhenProcessed stops the remaining rules of each property, so
            ' the object can be treated as valid without running the subclass's own checks.
            CheckRules(Platform.Validation.ValidationRuleState.OnUpdate)
        End Sub

        ''' <summary>
        ''' Get Report specific data for this report
        ''' </summary>
        ''' <returns>Report Data Set</returns>
        Public Overridable Function GetReportData() As DataSet Implements IReportingBusinessBase.GetReportData
            ' Subclasses must supply the data; calling it on the base class always throws.
            Throw New NotImplementedException("This method should be overridden by the programmer")
        End Function

        ''' <summary>
        ''' Loads a dataset from a SQL command
        ''' </summary>
        ''' <param name="cmd">Connected Sql Command Object</param>
        ''' <param name="TableNames">List of comma separated string table names in the hope one day we do multiple tables</param>
        ''' <returns>Populated Dataset</returns>
        Protected Function LoadDataSet(ByVal cmd As SqlClient.SqlCommand, ByVal ParamArray TableNames() As String) As DataSet
            Dim ds As New DataSet()
            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmd)
                ' Passthrough keeps the source column names as they come from the command, so no
                ' column mappings need to be set up.
                da.MissingMappingAction = MissingMappingAction.Passthrough
                da.Fill(ds)
                ' Tables are renamed only when the number of names exactly matches the number of
                ' result sets. For example, two result sets with names "A", "B" become tables A
                ' and B. A single name for two result sets renames nothing, and the default Fill
                ' names stay.
                If Not TableNames Is Nothing AndAlso TableNames.Count = ds.Tables.Count Then
                    For i As Integer = 0 To TableNames.Count - 1
                        ds.Tables(i).TableName = TableNames(i)
                    Next
                End If
            End Using
            Return ds
        End Function

        ''' <summary>
        ''' Run to return all the parameter attributes
        ''' </summary>
        Public Overridable Function GetParameters() As Dictionary(Of String, Object) Implements IReportingBusinessBase.GetParameters
            ' parameters holds the values handed to the report, keyed by each property's friendly
            ' name via ToFieldName. viewParameters holds the printable lines, keyed
            ' "category.order". For example, a parameter whose category converts to 2 with Order 7
            ' gets the key "2.007". A repeated key in either dictionary makes Add throw.
            Dim parameters As New Dictionary(Of String, Object)
            Dim viewParameters As New SortedDictionary(Of String, String)
            Dim parameterText As New Text.StringBuilder

            ' Properties are visited in report-attribute order, and each ReportParameterAttribute
            ' on a property adds its own entries.
            For Each prop As PropertyInfo In Me.GetType().GetPropertiesInReportAttributeOrder()

                For Each param As ReportParameterAttribute In prop.GetCustomAttributes(GetType(ReportParameterAttribute), True)
                    ' First throws if a decorated property was not registered with the field
                    ' manager, so every report parameter must also be a registered property.
                    Dim p As Csla.Core.IPropertyInfo = Me.FieldManager.GetRegisteredProperties.First(Function(obj) obj.Name = prop.Name)
                    Select Case param.ParameterControlCategory
                        Case ParameterControlCategory.Sorting
                            Dim objValue As Object = prop.GetValue(Me, Nothing)
                            ' In the sorting case, a non-blank query result replaces the property
                            ' value. Otherwise enums are passed as their numeric value, anything
                            ' that parses as an integer is passed as that integer, and everything
                            ' else is passed unchanged.
                            Dim strQuery As String = GetQueryValue(param, prop)
                            If Not String.IsNullOrWhiteSpace(strQuery) Then
                                objValue = strQuery
                                parameters.Add(p.FriendlyName.ToFieldName, objValue)
                            Else
                                Dim intValue As Integer = 0
                                If prop.PropertyType.IsEnum AndAlso Int32.TryParse(CType(objValue, [Enum]).ToString("d"), intValue) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, intValue)
                                ElseIf Int32.TryParse(Convert.ToString(objValue), intValue) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, intValue)
                                Else
                                    parameters.Add(p.FriendlyName.ToFieldName, objValue)
                                End If
                            End If
                            ' Sorting parameters get a printable line only when the property is an
                            ' enum or an Int32; other types are sent to the report without a line.
                            If prop.PropertyType.IsEnum Then
                                viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, System.Enum.GetName(prop.PropertyType, objValue).ToFriendlyName))
                            ElseIf prop.PropertyType Is GetType(Int32) Then
                                viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, objValue).ToFriendlyName)
                            End If
                        ' A filter with a query is printed by looking the value up. Without a
                        ' query, the printed line depends on the property type.
                        Case ParameterControlCategory.Filtering
                            If Not String.IsNullOrWhiteSpace(param.Query) Then
                                Dim s As String = Convert.ToString(prop.GetValue(Me, Nothing))
                                Dim text As String = "(None)"
                                ' In the value, blank or "-2" prints nothing, "-1" prints
                                ' "(None)", and more than ten comma-separated entries print
                                ' "Various Selected". Any other value is looked up through the
                                ' query, with "(None)," put in front when the value contains "-1".
                                If String.IsNullOrWhiteSpace(s) OrElse s = "-2" Then
                                    text = String.Empty
                                ElseIf s = "-1" Then
                                    text = "(None)"
                                Else
                                    Try
                                        If s.Split(Char.Parse(",")).Count > 10 Then
                                            text = "Various Selected"
                                        Else
                                            text = If(s.Contains("-1"), "(None),", String.Empty)
                                            text &= GetQueryValue(param, prop)
                                        End If
                                    Catch ex As DataPortalException
                                        text = s
                                    Catch ex As InvalidCastException
                                        text = s
                                    End Try
                                End If
                                ' The text is cut to 150 characters before one trailing comma is
                                ' removed. For example, "-1" inside a list whose lookup returns
                                ' empty gives "(None)," and then "(None)".
                                If text.Length > 150 Then text = text.Substring(0, 150)
                                If text.EndsWith(",") Then text = text.Remove(text.Length - 1, 1)
                                parameters.Add(p.FriendlyName.ToFieldName, text)
                                ' The text is always passed to the report, even when blank, but a
                                ' printed line is added only for non-blank text.
                                If Not String.IsNullOrWhiteSpace(text) Then viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, text))
                            Else
                                ' A Nothing value skips the property entirely, so neither
                                ' dictionary gets an entry for it.
                                If prop.GetValue(Me, Nothing) Is Nothing Then
                                    Continue For
                                ElseIf prop.PropertyType Is GetType(Boolean) Then
                                    ' Booleans are always passed, but are printed, as the bare
                                    ' friendly name, only when True.
                                    parameters.Add(p.FriendlyName.ToFieldName, prop.GetValue(Me, Nothing))
                                    If Convert.ToBoolean(prop.GetValue(Me, Nothing)) Then viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}", p.FriendlyName.ToFriendlyName))
                                ElseIf prop.PropertyType.IsEnum Then
                                    parameters.Add(p.FriendlyName.ToFieldName, Convert.ToInt32(prop.GetValue(Me, Nothing)))
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, System.Enum.GetName(prop.PropertyType, prop.GetValue(Me, Nothing)).ToFriendlyName))
                                ElseIf prop.PropertyType Is GetType(DateTime) OrElse prop.PropertyType Is GetType(Date?) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, prop.GetValue(Me, Nothing))
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1:d}", p.FriendlyName.ToFriendlyName, prop.GetValue(Me, Nothing)))
                                ElseIf prop.PropertyType Is GetType(Int32) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, Convert.ToInt32(prop.GetValue(Me, Nothing)))
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, prop.GetValue(Me, Nothing)))
                                ElseIf prop.PropertyType IsNot GetType(String) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, prop.GetValue(Me, Nothing))
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, prop.GetValue(Me, Nothing)))
                                ElseIf prop.PropertyType Is GetType(String) Then
                                    Dim s2 As String = Convert.ToString(prop.GetValue(Me, Nothing))

                                    Dim s3 As String = ""
                                    ' A string of "-1" is sent and printed as "(None)"; blank
                                    ' strings are sent but not printed.
                                    If s2 = "-1" Then
                                        s3 = "(None)"
                                    Else
                                        s3 = s2
                                    End If

                                    parameters.Add(p.FriendlyName.ToFieldName, s3)
                                    If Not String.IsNullOrWhiteSpace(s3) Then
                                        viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, s3))
                                    End If
                                End If
                            End If

                        Case ParameterControlCategory.Options
                            ' An options parameter with a query is passed and printed only when
                            ' the lookup returns non-blank text; otherwise it is left out of both
                            ' dictionaries.
                            If Not String.IsNullOrWhiteSpace(param.Query) Then
                                Dim outValue As String = GetQueryValue(param, prop)
                                If Not String.IsNullOrWhiteSpace(outValue) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, outValue)
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, outValue))
                                End If
                            Else
                                If prop.PropertyType Is GetType(Boolean) Then
                                    parameters.Add(p.FriendlyName.ToFieldName, prop.GetValue(Me, Nothing))
                                    If Convert.ToBoolean(prop.GetValue(Me, Nothing)) Then viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}", p.FriendlyName.ToFriendlyName))
                                Else
                                    parameters.Add(p.FriendlyName.ToFieldName, prop.GetValue(Me, Nothing))
                                    viewParameters.Add(String.Format("{0}.{1:000}", Convert.ToInt32(param.ParameterControlCategory), param.Order), String.Format("{0}: {1}", p.FriendlyName.ToFriendlyName, Convert.ToString(prop.GetValue(Me, Nothing))))
                                End If
                            End If
                        ' Any other category adds nothing.
                        Case Else

                    End Select

                Next
            Next

            ' Starting at Sorting means no blank line comes before the first group when that
            ' group's key starts with Sorting's numeric value.
            Dim currentSort As ParameterControlCategory = ParameterControlCategory.Sorting

            For Each item As KeyValuePair(Of String, String) In viewParameters.OrderBy(Function(obj) obj.Key).ThenBy(Function(s) Convert.ToInt32(Convert.ToDecimal(s.Key) - Decimal.Truncate(Convert.ToDecimal(s.Key))))
                ' The integer part of the key is the category. A blank line is written each time
                ' it changes, so "1.001", "1.002", "2.001" print as two lines, a blank line, then
                ' the third.
                If currentSort <> Convert.ToInt32(Math.Truncate(Convert.ToDecimal(item.Key))) Then
                    currentSort = Convert.ToInt32(Math.Truncate(Convert.ToDecimal(item.Key)))
                    parameterText.AppendLine()
                End If
                parameterText.AppendLine(item.Value)
            Next

            ' These fixed entries are added after the loop, so a report property whose field name
            ' matches one of these keys makes Add throw.
            parameters.Add("NewLine", Environment.NewLine)
            parameters.Add("SystemDate", Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
            parameters.Add("FooterLogo", "Created by Calvefen Vision")
            parameters.Add("ParameterText", parameterText.ToString)
            ' The footer uses the current principal's user name and the local time in the full
            ' date/time pattern "f".
            parameters.Add("FooterText", String.Format("Printed by {0} on {1:f}", Security.Principal.CurrentPrincipal().UserName, DateTime.Now))
            parameters.Add("UserName", Security.Principal.CurrentPrincipal().UserName)
            Return parameters
        End Function

        Private Sub MarkOld() Implements IReportingBusinessBase.MarkOld
            ' Besides the base state change, this clears IsSerialized.
            MyBase.MarkOld()
            LoadProperty(_IsSerializedProperty, False)
        End Sub

        Private Sub MarkNew() Implements IReportingBusinessBase.MarkNew
            MyBase.MarkNew()
        End Sub

        Private Sub RunFetchRules() Implements IReportingBusinessBase.RunFetchRules
            ' Runs the same OnFetch rule pass that DataPortal_Fetch runs at its end.
            CheckRules(Platform.Validation.ValidationRuleState.OnFetch)
        End Sub


        Public Function GetPropertyFriendlyName(ByVal [property] As PropertyInfo) As String Implements IReportingBusinessBase.GetPropertyFriendlyName
            ' Prefers the registered property's friendly name, falling back to the reflected
            ' property name; both go through ToFriendlyName.
            Dim prop As Csla.Core.IPropertyInfo = FieldManager.GetRegisteredProperties.FirstOrDefault(Function(p) p.Name.Equals([property].Name))
            If prop IsNot Nothing Then
                Return prop.FriendlyName.ToFriendlyName
            Else
                Return [property].Name.ToFriendlyName
            End If
        End Function


#End Region ' Business Methods 

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Adds the guard rule to every registered property at priority -5, so it runs before
            ' rules with the default priority.
            For Each prop As Csla.Core.IPropertyInfo In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(Of T)(AddressOf PreventValidationRulesWhenProcessed, prop, -5)
            Next
        End Sub

        Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' It always returns True, so it never breaks a rule itself. In the OnUpdate state it
            ' only stops the property's later rules.
            If target.RuleState = Platform.Validation.ValidationRuleState.OnUpdate Then e.StopProcessing = True
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Disabling Ieditable because we want it to save when modifyproperty is called
        ''' </summary>
        Protected Sub New()
            ' With IEditableObject turned off, edits go straight to the object and are not held in
            ' an edit level.
            MyBase.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Factory method for getting existing from the database
        ''' </summary>
        ''' <param name="reportName">Original Report Name</param>
        ''' <returns>A populated Report</returns>
        Protected Shared Function GetObject(ByVal reportName As String, ByVal reportLayout As String) As T
            ' The data portal creates a T and routes the criteria to DataPortal_Fetch below.
            Return DataPortal.Fetch(Of T)(New CriteriaDefaultReport(reportName, reportLayout))
        End Function

        ''' <summary>
        ''' Overridable Fetch
        ''' </summary>
        ''' <param name="criteria">Property selection Criteria</param>
        Protected Overridable Overloads Sub DataPortal_Fetch(ByVal criteria As CriteriaDefaultReport)
            ' Templates are loaded first. Name, SelectedTemplate and IsSerialized are then set
            ' with LoadProperty, which does not run rules, and a single OnFetch rule pass runs at
            ' the end.
            LoadProperty(_TemplatesProperty, ReportTemplateList.GetList(criteria.Name, criteria.Template, Me.GetType.FullName))
            LoadProperty(_NameProperty, criteria.Name)
            LoadProperty(_SelectedTemplateProperty, 0)
            LoadProperty(_IsSerializedProperty, False)
            CheckRules(Platform.Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Insert and update share one body, and each runs inside a transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Insert of this object
        ''' </summary>
        Private Sub DoInsertUpdate()
            ' Keeps a Platform connection manager open while the child objects save and disposes
            ' it afterwards; this object writes no data of its own here.
            Using Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                FieldManager.UpdateChildren()
            End Using
        End Sub

#End Region

#Region " Helper Routines "

        Private Function GetQueryValue(ByVal attribute As ReportParameterAttribute, ByVal prop As PropertyInfo) As String
            If Not String.IsNullOrWhiteSpace(attribute.Query) Then
                ' The attribute's Query is a format string whose {0} is replaced by the property
                ' value, or by the literal NULL when that value is Nothing or empty. For example,
                ' a value of "3,5" is inserted as 3,5. The single scalar result is returned as a
                ' String.
                Return Core.Data.ScalarCommand.Execute(Of String)(String.Format(attribute.Query, If(String.IsNullOrEmpty(Convert.ToString(prop.GetValue(Me, Nothing))), "NULL", prop.GetValue(Me, Nothing))))
            Else
                Return String.Empty
            End If

        End Function

#End Region

    End Class

End Namespace
