' Represents one report within a report set: its name, module, report type name, active flag and a
' parameter object stored as XML with the row. Child_Fetch rebuilds the parameters from the stored
' XML through ConvertXMLToReportingBusinessBase. Child_Create from report info makes fresh
' parameters, and Child_Create from another detail deep-clones them. Insert and update share
' DoInsertUpdate, which serializes the parameters back to XML and stores the list position as the
' sort order. The validation rules turn a failed XML load, flagged through InvalidXML, and invalid
' parameters into warnings or errors whose severity depends on Active.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.ReportSets

    <Serializable()> _
    Partial Public Class ReportSetDetail
        Inherits CalvefenGeneralBusinessBase(Of ReportSetDetail)

#Region "Business Methods"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

        <Required(), StringLength(50)>
        Public Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ModuleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Module)

        Public ReadOnly Property [Module]() As String
            Get
                Return GetProperty(_ModuleProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReportFullNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportFullName)

        Public ReadOnly Property ReportFullName() As String
            Get
                Return GetProperty(_ReportFullNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered as a child relationship, so the parameter object is handled as part of this
        ''' detail rather than as a plain value.
        ''' </summary>
        Private Shared ReadOnly _ParametersProperty As PropertyInfo(Of IReportingBusinessBase) = _
        RegisterProperty(Of IReportingBusinessBase)(Function(c) c.Parameters, RelationshipTypes.Child)

        Public Property Parameters() As IReportingBusinessBase
            Get
                Return GetProperty(_ParametersProperty)
            End Get
            Set(value As IReportingBusinessBase)
                SetProperty(_ParametersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set only by ConvertXMLToReportingBusinessBase when stored parameters cannot be fully
        ''' restored, and reset to False by both Child_Create overloads.
        ''' </summary>
        Private Shared ReadOnly _InvalidXMLProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.InvalidXML)

        Public ReadOnly Property InvalidXML() As Boolean
            Get
                Return GetProperty(_InvalidXMLProperty)
            End Get
        End Property

        Public ReadOnly Property SortOrder() As Integer
            Get
                ' we will return the item index in the collection so that it will be in
                ' the order they were added
                If Parent Is Nothing Then
                    Return Integer.MaxValue
                Else
                    ' Gives the 1-based position among the parent's items, so the third item
                    ' yields 2 + 1 = 3. DoInsertUpdate stores this value, so reordering the parent
                    ' list changes the stored order on the next save.
                    Return CType(Parent, IList).IndexOf(Me) + 1
                End If
            End Get
        End Property

        Public ReadOnly Property CanAccessReport() As Boolean
            Get
                ' False when no parameters could be loaded, which also blocks writes to Active
                ' through CanWriteProperty.
                Return (Parameters IsNot Nothing AndAlso Parameters.CanAccessReport)
            End Get
        End Property

        ''' <summary>
        ''' Lets code in the same assembly flag the detail as changed without changing any property.
        ''' </summary>
        Friend Sub MarkAsDirty()
            MarkDirty()
        End Sub
#End Region

#Region " Properties & Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Only Active is gated on report access; every other property follows the base rules.
            If propertyName.Equals(_ActiveProperty.Name) Then
                Return CanAccessReport()
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ReportSetDetail)(AddressOf ValidParameters, _ParametersProperty)

            ' InvalidXML shouldn't stop setting report to active
            ' just make sure the parameters are valid
            ValidationRules.AddRule(Of ReportSetDetail)(AddressOf ValidateXML, _InvalidXMLProperty)

            ' Changing Active reruns the Parameters rule, because that rule's severity depends on
            ' Active.
            ValidationRules.AddDependentProperty(_ActiveProperty, _ParametersProperty)

        End Sub

        Private Shared Function ValidParameters(target As ReportSetDetail, e As RuleArgs) As Boolean

            ' Cleared first so a passing result carries no text left over from an earlier run.
            e.Description = String.Empty

            ' While RuleState is OnFetch the rule always passes.
            If target.RuleState = ValidationRuleState.OnFetch Then
                Return True
            Else
                If target.Parameters IsNot Nothing AndAlso Not target.Parameters.IsValid Then

                    ' An active report with invalid parameters is an error; an inactive one is
                    ' only a warning.
                    If target.Active Then
                        e.Severity = RuleSeverity.Error
                    Else
                        e.Severity = RuleSeverity.Warning
                    End If

                    e.Description = "Report parameters are invalid"

                    Dim broken = CType(target.Parameters, IGetAllBrokenRules).GetAllBrokenRules
                    Dim messages = From r As BrokenRule In broken
                                   Select r.Description()

                    If messages IsNot Nothing AndAlso messages.Count > 0 Then
                        ' With broken rules present, the text becomes the heading, a colon, a
                        ' blank line, then the messages passed to ToDelimeterSeparatedString with
                        ' a newline separator.
                        e.Description = String.Format("{0}:{1}{1}{2}", _
                                                   e.Description, Environment.NewLine, messages.ToDelimeterSeparatedString(Environment.NewLine))
                    End If

                    Return False

                Else
                    Return True
                End If
            End If

        End Function

        Private Shared Function ValidateXML(target As ReportSetDetail, e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.OnFetch Then
                Return True
            Else
                ' parameters are invalid due to changes in report
                e.Description = String.Format("Unable to load paramaters due to recent changes, {0}", _
                                              If(target.Parameters IsNot Nothing, "please verify all parameters before running report", _
                                                "please delete and reconfigure this report."))
                ' A Warning applies when parameters still exist (the defaults were recovered) and
                ' an Error when none could be built. Either way, the rule fails only when
                ' InvalidXML is True.
                e.Severity = If(target.Parameters IsNot Nothing, RuleSeverity.Warning, RuleSeverity.Error)
                Return Not target.InvalidXML

            End If

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            MyBase.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' There are three creation paths: from a reader row, fresh from report info, or as a copy
        ''' of another detail.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ReportSetDetail
            Return DataPortal.FetchChild(Of ReportSetDetail)(edr)
        End Function

        Friend Shared Function GetObject(ByVal reportInfo As IReportInfo) As ReportSetDetail
            Return DataPortal.CreateChild(Of ReportSetDetail)(reportInfo)
        End Function

        Friend Shared Function GetObject(sourceDetail As ReportSetDetail) As ReportSetDetail
            Return DataPortal.CreateChild(Of ReportSetDetail)(sourceDetail)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr

                LoadProperty(_IdProperty, .GetInteger("ReportSetDetailId"))
                LoadProperty(_NameProperty, .GetString("Name"))
                LoadProperty(_ModuleProperty, .GetString("Module"))
                LoadProperty(_ReportFullNameProperty, .GetString("ReportFullName"))
                ' Active is loaded before the parameters because a failed conversion reloads it as
                ' False. Reversing these lines would let the stored flag overwrite that.
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_ParametersProperty, ConvertXMLToReportingBusinessBase(.GetString("Parameters"), .GetString("ReportFullName")))

                ' Rules are checked explicitly here because LoadProperty does not run them.
                CheckRules(_ParametersProperty)
                CheckRules(_InvalidXMLProperty)

            End With
        End Sub

        Private Sub Child_Create(ByVal reportInfo As IReportInfo)
            With reportInfo

                ' ReportPlatformType needs a public parameterless constructor and must implement
                ' IReportingBusinessBase.
                Dim reportingBusinessBase As IReportingBusinessBase = Activator.CreateInstance(.ReportPlatformType)

                'To ensure a new object is created, mark it old before marking as new.  
                reportingBusinessBase.MarkOld()
                reportingBusinessBase.MarkNew()

                LoadProperty(_IdProperty, GetNextId())
                LoadProperty(_NameProperty, .ReportName)
                LoadProperty(_ModuleProperty, .GroupName)
                ' This full name is what ConvertXMLToReportingBusinessBase later passes to
                ' GetReportInfoByFullName to find the report again.
                LoadProperty(_ReportFullNameProperty, .ReportObjectType.FullName)
                LoadProperty(_ActiveProperty, True)
                LoadProperty(_InvalidXMLProperty, False)
                LoadProperty(_ParametersProperty, reportingBusinessBase)

                MyBase.Child_Create()

            End With
        End Sub

        Private Sub Child_Create(ByVal sourceDetail As ReportSetDetail)
            With sourceDetail

                ' The Id is not copied, so the copy never carries the source's Id. InvalidXML is
                ' reset even if the source had it set.
                LoadProperty(_NameProperty, .Name)
                LoadProperty(_ModuleProperty, .Module)
                LoadProperty(_ReportFullNameProperty, .ReportFullName)
                LoadProperty(_ActiveProperty, .Active)
                LoadProperty(_InvalidXMLProperty, False)
                ' A deep clone, so edits to the copy's parameters leave the source's untouched.
                LoadProperty(_ParametersProperty, Csla.Core.ObjectCloner.Clone(.Parameters))

                MyBase.Child_Create()

            End With
        End Sub

        Protected Sub Child_Insert(ByVal parentSet As ReportSet)
            ' Insert and update both go through DoInsertUpdate, with the parent set supplying the
            ' set Id.
            DoInsertUpdate(parentSet)
        End Sub

        Protected Sub Child_Update(ByVal parentSet As ReportSet)
            DoInsertUpdate(parentSet)
        End Sub

        Protected Overrides Sub Child_DeleteSelf()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[rpt].[deleteReportSetDetail]"

                    cmd.Parameters.AddWithValue("@ReportSetDetailId", Id)
                    cmd.ExecuteNonQuery()

                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(ByVal parentSet As ReportSet)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[rpt].[mergeReportSetDetail]"

                    ' InputOutput lets the procedure hand back the row's Id, which is read into
                    ' the Id property after execution.
                    Dim idParameter = cmd.Parameters.AddWithValue("@ReportSetDetailId", Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters

                        .AddWithValue("@Name", Name)
                        .AddWithValue("@Module", [Module])
                        .AddWithValue("@ReportFullName", ReportFullName)
                        .AddWithValue("@ReportSetId", parentSet.Id)
                        .AddWithValue("@IsActive", Active)
                        ' This is the position in the parent list at save time, not a stored
                        ' field.
                        .AddWithValue("@SortOrder", SortOrder)
                        ' An empty string is sent when serialization throws.
                        .AddWithValue("@Parameters", ConvertReportingBusinessBaseToXML(Parameters))
                        .AddWithValue("@ApplicationKey", "Vision453609U")

                    End With

                    cmd.ExecuteNonQuery()

                    ' push the object ids back in
                    LoadProperty(_IdProperty, DirectCast(idParameter.Value, Integer))

                End Using
            End Using
        End Sub

        Private Function ConvertReportingBusinessBaseToXML(businessBase As IReportingBusinessBase) As String

            Try

                ' Templates are emptied and the object is marked valid before serializing. Both
                ' steps act on the live Parameters object.
                If businessBase.Templates IsNot Nothing Then
                    businessBase.Templates.Clear()
                End If

                businessBase.MarkValid()

                Using writer = New StringWriter()
                    ' The serializer is built for the runtime type, so by default the root element
                    ' carries that type's name, which the load side compares with
                    ' ReportPlatformType.Name.
                    Dim Serializer = New XmlSerializer(businessBase.GetType())
                    Serializer.Serialize(writer, businessBase)
                    Return writer.ToString
                End Using

            Catch ex As System.Exception
                ' will probably be a system exception if the object can't be converted
            End Try

            ' Reached only when serialization throws, since every exception type is caught.
            Return String.Empty

        End Function

        ''' <summary>
        ''' Success returns the report's default parameters with the stored values merged in, marked
        ''' old. If deserialization throws InvalidOperationException, those defaults are still
        ''' returned but InvalidXML is set. Any other failure, such as an unknown report, a root
        ''' element mismatch, or empty or malformed XML, sets Active False and InvalidXML True and
        ''' returns Nothing.
        ''' </summary>
        Private Function ConvertXMLToReportingBusinessBase(xml As String, fullName As String) As IReportingBusinessBase

            Try

                Const CONST_PlatformKey = "Calvefen.Vision.Module.CM"

                ' The report catalogue is found by reflection: the first exported type named
                ' ReportList in the named assembly, whose public static GetReportInfoByFullName
                ' takes the full name.
                Dim availableControlTypes() As Type = Global.System.Reflection.Assembly.Load(CONST_PlatformKey).GetExportedTypes()

                Dim reportList = availableControlTypes.FirstOrDefault(Function(t As Type) t.Name.Equals("ReportList"))

                Dim reportInfo = CType(reportList.GetMethod("GetReportInfoByFullName", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {fullName}), IReportInfo)

                ' Exit Try skips the Catch blocks and lands on the failure lines after End Try.
                If reportInfo Is Nothing Then
                    ' couldn't get report information
                    Exit Try
                End If

                Dim defaultParameterLayout = Activator.CreateInstance(reportInfo.ReportObjectType)
                ' The default layout text comes from GetLayout on a fresh report object and is
                ' passed to GetReport below.
                Dim defaultTemplateLayouts = Csla.Utilities.CallByName(defaultParameterLayout, "GetLayout", Csla.CallType.Get, Nothing).ToString

                Dim xmlDoc As New Xml.XmlDocument
                xmlDoc.LoadXml(xml)

                ' The root element must match the platform type's name, as written on save;
                ' otherwise the XML belongs to another report type.
                If Not reportInfo.ReportPlatformType.Name.Equals(xmlDoc.DocumentElement.Name) Then
                    ' report information was not converted properly from XML
                    Exit Try
                End If

                Dim businessBase As IReportingBusinessBase = Activator.CreateInstance(reportInfo.ReportPlatformType)
                ' defaultBusinessBase is the object that gets returned; the deserialized object
                ' only supplies values.
                Dim defaultBusinessBase As IReportingBusinessBase = CType(Csla.Utilities.CallByName(businessBase, "GetReport", Csla.CallType.Get, defaultTemplateLayouts), IReportingBusinessBase)

                Try
                    Using reader = New StringReader(xmlDoc.InnerXml)
                        Dim Serializer = New XmlSerializer(reportInfo.ReportPlatformType)

                        ' we now have what should be a valid object of this report
                        businessBase = CType(Serializer.Deserialize(reader), IReportingBusinessBase)

                        ' there is a chance the report object has been modified since this object was created, we must check the 
                        ' UserDefaultAttributes for the parameters and use the latest values in the report object if the values differ from the defaults
                        Dim defaultCanWrite As Reflection.MethodInfo = defaultBusinessBase.GetType.GetMethod("CanWriteProperty", New Type() {GetType(String)})
                        ' Only properties that are both readable and writable, and that the
                        ' default object's CanWriteProperty allows, are merged.
                        For Each businessProp As System.Reflection.PropertyInfo In defaultBusinessBase.GetType.GetProperties.
                            Where(Function(p) p.CanWrite AndAlso p.CanRead)

                            Dim paramProp = businessBase.GetType.GetProperty(businessProp.Name)

                            ' see if the user can write to the property before we check it's value
                            Dim canProceed As Boolean = Convert.ToBoolean(defaultCanWrite.Invoke(defaultBusinessBase, New Object() {businessProp.Name}))

                            If canProceed Then
                                ' Equal values need no action. For example, with a default
                                ' BatchNoFrom of 1 and a stored 5, the transaction batch listing
                                ' report takes GetDefaultValue's last batch number used, and any
                                ' other report gets 5 copied.
                                If Not Object.Equals(businessProp.GetValue(defaultBusinessBase, Nothing), paramProp.GetValue(businessBase, Nothing)) Then
                                    ' then the parameters in business base does not equal the value on the object, we MUST check for default user mappings defined
                                    ' otherwise replace it with the value on the object
                                    Dim val = GetDefaultValue(defaultBusinessBase, businessProp)
                                    If val IsNot Nothing Then
                                        businessProp.SetValue(defaultBusinessBase, val, Nothing)
                                    Else

                                        ' replace it with the value on the object
                                        businessProp.SetValue(defaultBusinessBase, paramProp.GetValue(businessBase, Nothing), Nothing)

                                    End If

                                    ' check default user attribute for session date after we attempt to save the parameters defaults
                                    For Each att As ReportSetSessionDateAttribute In businessProp.GetCustomAttributes(GetType(ReportSetSessionDateAttribute), False)
                                        ' Session-date properties get the current system date, but
                                        ' only when the stored value differed from the default.
                                        businessProp.SetValue(defaultBusinessBase, UserDefaultManager.GetManager.CM.SystemDate, Nothing)
                                    Next
                                End If
                            End If
                        Next

                    End Using

                Catch ex As InvalidOperationException
                    ' object could not be created, InvalidXML = True
                    LoadProperty(_InvalidXMLProperty, True)
                End Try

                ' Marked old whether or not deserialization succeeded, so the returned object is
                ' not treated as new.
                defaultBusinessBase.MarkOld()

                Return defaultBusinessBase

            Catch generalException As System.Exception
                ' XML conversion general exception - may or maynot have invalid XML
            End Try

            ' need some way of telling system the report IS invalid
            LoadProperty(_ActiveProperty, False)
            LoadProperty(_InvalidXMLProperty, True)
            Return Nothing

        End Function

        Private Function GetDefaultValue(businessBase As IReportingBusinessBase, pi As System.Reflection.PropertyInfo) As Object

            ' Matches by type name only, not by type identity. Nothing means no override, so the
            ' caller copies the stored value instead.
            If businessBase.GetType.Name.Equals(GetType(GeneralLedger.TransactionBatchListingReportPlatform).Name) Then

                ' Both ends of the batch range take the same last batch number.
                If pi.Name.Equals("BatchNoFrom") OrElse pi.Name.Equals("BatchNoTo") Then

                    ' batch numbers

                    ' assign default value of batch numbers based on client settings
                    Return UserDefaultManager.GetManager.CM.LastBatchNumberUsed

                End If

            End If

            Return Nothing
        End Function

#End Region

    End Class

End Namespace
