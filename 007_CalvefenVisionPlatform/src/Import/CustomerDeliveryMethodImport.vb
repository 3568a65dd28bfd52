' Imports customer-to-delivery-method links from a file. The list's fetch reads the file rows in
' parallel and resolves each row's customer and delivery method codes through lookup lists. For
' each resolved pair it fetches the existing link, or creates a new one, and copies the mapped
' columns onto it, recording failures in InvalidValues. Each item checks its customer and delivery
' method against cached detail info. The import base then turns every valid item into its own
' transactional T-SQL batch and appends a final cache refresh.
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Import

    ''' <summary>
    ''' One customer/delivery-method link from the import, loaded from the existing export view by
    ''' its pair of ids or created new when no row matches, then validated before it is scripted.
    ''' </summary>
    <Serializable()>
    <ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerDeliveryMethodImport)))>
    Public Class CustomerDeliveryMethodImport
        Inherits ImportBusinessBase(Of CustomerDeliveryMethodImport)

#Region " Properties "


        ''' <summary>
        ''' Id comes from CustomerDeliveryMethodId for existing rows or from GetNextId for new ones;
        ''' there is no setter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Customer)
        <RequiredForNew()>
        <IgnoreForUpdate()>
        <ImportProperty("@CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")>
        Public Property Customer As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = _
                    RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)
        <RequiredForNew()>
        <RequiredForUpdate()>
        <ImportProperty("@DeliveryMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemDeliveryMethodLookupEdit")>
        Public Property DeliveryMethod As Integer
            Get
                Return GetProperty(_DeliveryMethodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DeliveryMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = _
                    RegisterProperty(Of String)(Function(c) c.AccountNumber)
        ''' <summary>
        ''' AccountNumber is optional and capped at 25 characters by the StringLength attribute.
        ''' </summary>
        <StringLength(25)>
        <ImportProperty("@AccountNumber")>
        Public Property AccountNumber As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = _
                    RegisterProperty(Of Integer)(Function(c) c.Priority)
        ''' <summary>
        ''' Priority is only required when the row is new.
        ''' </summary>
        <RequiredForNew()>
        <ImportProperty("@Priority")>
        Public Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read from the shared DetailInfoCache on every access, so the details always follow the
        ''' current DeliveryMethod id and nothing is stored on the object.
        ''' </summary>
        Public ReadOnly Property DeliveryMethodDetails As DeliveryMethodDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of DeliveryMethodDetailInfo)(DeliveryMethod)
            End Get
        End Property

        Public ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(Customer)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Locks Customer once the object is not new: an item loaded from an existing row returns
        ''' False for "Customer", while new items defer to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Not IsNew AndAlso propertyName.Equals(_CustomerProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The base rules are added first, then one rule for each key property, so changing either
        ''' id re-runs its check.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf ValidDeliveryMethod, _DeliveryMethodProperty)
            ValidationRules.AddRule(AddressOf ValidCustomer, _CustomerProperty)
        End Sub

        ''' <summary>
        ''' An unknown delivery method is an error; an inactive one is broken with Warning severity,
        ''' which in CSLA leaves IsValid true, so the row can still be scripted.
        ''' </summary>
        Private Shared Function ValidDeliveryMethod(ByVal target As CustomerDeliveryMethodImport,
                                                    ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Activity is judged by the detail's CustomerActive flag, not a general active flag.
            If Not target.DeliveryMethodDetails.IsValid Then
                e.Description = "Delivery method is invalid."
                Return False
            ElseIf Not target.DeliveryMethodDetails.CustomerActive Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Delivery method is inactive."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Same pattern as ValidDeliveryMethod: an unknown customer is an error, while an inactive
        ''' customer only produces a warning.
        ''' </summary>
        Private Shared Function ValidCustomer(ByVal target As CustomerDeliveryMethodImport,
                                              ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not target.CustomerDetails.IsValid Then
                e.Description = "Customer is invalid."
                Return False
            ElseIf Not target.CustomerDetails.Active Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Customer is inactive."
                Return False
            End If

            Return True
        End Function

#Region " Factory Methods "

        ''' <summary>
        ''' Called once per file row by the list fetch, which passes AllowNew as the inverse of
        ''' UpdateOnly; DataPortal routes the criteria to DataPortal_Fetch.
        ''' </summary>
        Friend Shared Function GetCustomerDeliveryMethod(CustomerId As Integer, DeliveryMethodId As Integer, AllowNew As Boolean) As CustomerDeliveryMethodImport
            Return DataPortal.Fetch(Of CustomerDeliveryMethodImport)(New CustomerDeliveryMethodImportCriteria(CustomerId, DeliveryMethodId, AllowNew))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As CustomerDeliveryMethodImportCriteria)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Looks up the existing link in the export view by both ids; the values travel
                    ' as parameters, and only fixed table and column names are formatted in.
                    cmd.CommandText = String.Format("SELECT * FROM {0} 
                                       WHERE {1} = @CustomerId
                                       AND {2} = @DeliveryMethodId", "[dr].[CustomerDeliveryMethodExport]", "CustomerId", "DeliveryMethodId")

                    cmd.Parameters.AddWithValue("@CustomerId", criteria.Customer)
                    cmd.Parameters.AddWithValue("@DeliveryMethodId", criteria.DeliveryMethod)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' When no row exists the object is filled as new instead, so the caller
                        ' always gets an item and must test IsNew itself.
                        If Not dr.Read Then
                            DataPortal_Create(criteria)
                            Exit Sub
                        End If
                        With dr
                            ' LoadProperty sets the values without running the rules or the write
                            ' check on Customer.
                            LoadProperty(_IdProperty, .GetInteger("CustomerDeliveryMethodId"))
                            LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
                            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
                            LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                            LoadProperty(_PriorityProperty, .GetInteger("Priority"))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Assigns a fresh id from GetNextId and takes both keys from the criteria. MarkNew keeps
        ''' IsNew true, which the list fetch tests in update-only mode and which keeps Customer
        ''' writable.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(ByVal criteria As CustomerDeliveryMethodImportCriteria)

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_CustomerProperty, criteria.Customer)
            LoadProperty(_DeliveryMethodProperty, criteria.DeliveryMethod)

            MyBase.DataPortal_Create()
            MarkNew()
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so the criteria can cross the data portal.
        ''' </summary>
        <Serializable()>
        Private Class CustomerDeliveryMethodImportCriteria
            Public ReadOnly Property Customer As Integer
            Public ReadOnly Property DeliveryMethod As Integer
            Public ReadOnly Property AllowNew As Boolean

            Public Sub New(ByVal Customer As Integer, ByVal DeliveryMethod As Integer, ByVal AllowNew As Boolean)
                Me.Customer = Customer
                Me.DeliveryMethod = DeliveryMethod
                Me.AllowNew = AllowNew
            End Sub

        End Class

#End Region

    End Class

    ''' <summary>
    ''' This object handles the import of CustomerDeliveryMethod 
    ''' </summary>
    Public Class CustomerDeliveryMethodImportBase
        Inherits CalvefenImportBase(Of CustomerDeliveryMethodImportList, CustomerDeliveryMethodImport)

        ''' <summary>
        ''' Access is granted on the customer import's type name, so this import needs the same
        ''' permission as the customer import.
        ''' </summary>
        Public Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType() As String
            Get
                Return "Customer"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateNew As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Re-checks every preview item with the OnUpdate rule state, invoking the UI callback
        ''' before each item so progress can be reported.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()
            For Each detail In GetPreviewData()
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
                detail.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub

        ''' <summary>
        ''' Gets the tsql scripts needed to persist the data
        ''' </summary>
        ''' <returns>List of scripts</returns>
        Public Overrides Function GetScripts() As Generic.List(Of String)

            Dim scripts As New Generic.List(Of String)
            ' The |COLUMNS| placeholder is replaced per item with the parameter list built by
            ' BuildInsertString.
            Dim SQL As String = String.Format("EXEC {0} |COLUMNS| ", "[dr].[importCustomerDeliveryMethod]")
            ' Uses the @CustomerId variable that each batch declares before this call is appended.
            Dim customerSQL As String = String.Format("EXEC {0} 'dr', 'Customer', @CustomerId, @CustomerId, 'U'", "[admin].[changeLogMassUpdate]")
            Dim updateCacheSQL As String = String.Format("EXEC {0} 'Customer'", "[core].[updateCache]")
            ' Tracks customers already written to the change log across all batches; for example,
            ' three valid rows for customer 42 put the changeLogMassUpdate call only in the first
            ' batch.
            Dim loggedCustomers As New Dictionary(Of Integer, String)

            For Each detail In _previewData
                ' Invalid items produce no script, but the UI callback still runs for them below.
                If detail.IsValid Then
                    Dim script As String
                    Dim sb As New StringBuilder

                    sb.AppendLine("BEGIN")
                    sb.AppendLine("BEGIN TRAN")
                    sb.AppendLine("DECLARE @Id AS INTEGER")
                    sb.AppendLine("DECLARE @CustomerId AS INTEGER")
                    ' The customer id is an Integer, so it is written straight into the batch
                    ' text.
                    sb.AppendLine(String.Format("SELECT @CustomerId = {0}", detail.Customer))

                    If Not loggedCustomers.ContainsKey(detail.Customer) Then
                        loggedCustomers.Add(detail.Customer, detail.Customer.ToString)
                        sb.AppendLine(customerSQL)
                    End If

                    ' The two variable names are passed for BuildInsertString to use alongside the
                    ' mapped columns of this item.
                    script = SQL.Replace("|COLUMNS|", BuildInsertString(Mappings, detail, "@LastModifiedBy", "@ApplicationKey"))
                    sb.AppendLine(script)

                    sb.AppendLine("COMMIT TRAN")
                    sb.AppendLine("END")
                    ' Each item becomes a separate batch with its own BEGIN TRAN/COMMIT TRAN.
                    scripts.Add(sb.ToString)
                End If
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
            Next
            ' The cache refresh is always added last, even when no item was valid, so it runs
            ' after every batch.
            scripts.Add(updateCacheSQL)
            Return scripts
        End Function

    End Class

    ''' <summary>
    ''' Holds the import items; the private constructor means instances come only through the data
    ''' portal.
    ''' </summary>
    Public Class CustomerDeliveryMethodImportList
        Inherits CalvefenBusinessListBase(Of CustomerDeliveryMethodImportList, CustomerDeliveryMethodImport)

#Region " Business Methods "

        Private Sub New()
        End Sub

#End Region 'Business Methods

#Region " Factory Methods "


#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

            ' First throws when no mapping targets Customer, so both the Customer and
            ' DeliveryMethod columns must be mapped before fetching.
            Dim CodeCol As String = (From o In criteria.Mappings
                                    Where o.ImportClassProperty.Equals("Customer")
                                    Select o.FileColumn).First
            Dim DMCodeCol As String = (From o In criteria.Mappings
                                     Where o.ImportClassProperty.Equals("DeliveryMethod")
                                     Select o.FileColumn).First

            ' Both lookup lists are loaded once and shared by all the parallel workers below.
            Dim CustomerList As CustomerLookupInfoList = CustomerLookupInfoList.GetList
            Dim DMList As DeliveryMethodLookupInfoList = DeliveryMethodLookupInfoList.GetList

            ' List change events stay off during the bulk add and are turned back on after the
            ' loop.
            RaiseListChangedEvents = False

            ' The degree of parallelism comes from the manager's MaxParallelDup setting.
            Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions With {
                             .MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup}, _
                             Sub(item)

                                 Dim code As String
                                 Dim type As String
                                 code = Convert.ToString(item(CodeCol))
                                 type = Convert.ToString(item(DMCodeCol))

                                 ' A row goes on when either code is non-blank, but it is only
                                 ' imported if both codes resolve at the check below; otherwise it
                                 ' is dropped without an entry.
                                 If Not String.IsNullOrWhiteSpace(code) OrElse Not String.IsNullOrWhiteSpace(type) Then

                                     ' Codes are matched by exact string equality against the
                                     ' lookup lists.
                                     Dim Customer As CustomerLookupInfo = CustomerList.FirstOrDefault(Function(o) o.Code = code)
                                     Dim DM As DeliveryMethodLookupInfo = DMList.FirstOrDefault(Function(o) o.Code = type)

                                     If Customer IsNot Nothing AndAlso DM IsNot Nothing Then
                                         Dim itm As CustomerDeliveryMethodImport = CustomerDeliveryMethodImport.GetCustomerDeliveryMethod(Customer.Id, DM.Id, Not criteria.UpdateOnly)
                                         ' In update-only mode, rows without an existing record
                                         ' are skipped; Exit Sub leaves only this row's lambda,
                                         ' not the whole loop.
                                         If criteria.UpdateOnly And itm.Id <= 0 Then Exit Sub
                                         If criteria.UpdateOnly And itm.IsNew Then Exit Sub

                                         ' Wraps InvalidValues.Add so MapValue and SetValue can
                                         ' record failures against this item.
                                         Dim AddInvalidValue As New Action(Of String, String)(AddressOf itm.InvalidValues.Add)

                                         ' The item is added to the list before its columns are
                                         ' applied.
                                         AddAsync(itm)
                                         For Each CM As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                             If Not String.IsNullOrWhiteSpace(CM.FileColumn) AndAlso _
                                                 item(CM.FileColumn) IsNot Nothing Then
                                                 Dim Val As String
                                                 Val = Convert.ToString(item(CM.FileColumn))
                                                 Dim ClassVal As String = Val

                                                 Try
                                                     ' Customer and DeliveryMethod columns hold codes
                                                     ' that MapValue turns into ids; a blank result means
                                                     ' the code did not resolve, and the column is
                                                     ' skipped. ClassVal keeps the raw text.
                                                     Select Case CM.ImportClassProperty.ToFieldName
                                                         Case "Customer"
                                                             Val = ImportBase.MapValue(CustomerList, Val, AddInvalidValue, CM.ImportClassProperty)
                                                             If String.IsNullOrWhiteSpace(Val) Then Continue For
                                                         Case "DeliveryMethod"
                                                             Val = ImportBase.MapValue(DMList, Val, AddInvalidValue, CM.ImportClassProperty)
                                                             If String.IsNullOrWhiteSpace(Val) Then Continue For
                                                     End Select

                                                     CM.SetValue(Of CustomerDeliveryMethodImport)(itm, Val, ClassVal, AddInvalidValue, CM.ImportClassProperty)
                                                 Catch ex As System.Exception
                                                     ' Any exception while setting a value is recorded
                                                     ' against that property, so one bad cell does not
                                                     ' stop the other columns or rows.
                                                     itm.InvalidValues.Add(CM.ImportClassProperty, ex.Message)
                                                 End Try
                                             End If
                                         Next
                                     End If
                                 End If

                             End Sub)
            RaiseListChangedEvents = True

        End Sub

#End Region 'Data Access

    End Class

End Namespace
