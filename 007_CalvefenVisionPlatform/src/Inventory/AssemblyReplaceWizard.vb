' Holds the settings for a bulk replace of one product with another inside assemblies, and applies
' that replace to the component lines the user picks. Create loads default filters and quantity
' settings but no line list, so PopulateProductList must run before the line counts, ObjectIsValid
' or a save read ProductLines. The user fills the Product, ProductGroup, SortCode and ProductFrom
' filters, populates and ticks lines, and sets ProductTo, Quantity and QuantityUpdateUsing. The
' validation rules below tie Quantity to the update method and, without the multi-level
' manufacturing licence, keep assemblies out of the replace. Saving sends the Ids of the ticked
' lines to a stored procedure in one transaction.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports System.Data.SqlClient

Namespace Inventory

    <Serializable()>
    Public Class AssemblyReplaceWizard
        Inherits CalvefenBusinessBase(Of AssemblyReplaceWizard)
        Implements ILockableObject

#Region " Attributes & Properties "

        ''' <summary>
        ''' Loaded only in DataPortal_Create from GetNextId. This Id is the one the application log
        ''' entry uses after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Product)
        <ReportRequired()> _
        Public Property Product() As String
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ProductGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroup)
        <ReportRequired()> _
        Public Property ProductGroup() As String
            Get
                Return GetProperty(_ProductGroupProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductGroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        <ReportRequired()> _
        Public Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductFromProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductFrom)
        <Required()> _
        Public Property ProductFrom() As Integer
            Get
                Return GetProperty(_ProductFromProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductFromProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductToProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductTo)
        <Required()> _
        Public Property ProductTo() As Integer
            Get
                Return GetProperty(_ProductToProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductToProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityUpdateUsingProperty As PropertyInfo(Of AssemblyReplaceQuantityMethod) = RegisterProperty(Of AssemblyReplaceQuantityMethod)(Function(c) c.QuantityUpdateUsing)
        <Required()> _
        Public Property QuantityUpdateUsing() As AssemblyReplaceQuantityMethod
            Get
                Return GetProperty(_QuantityUpdateUsingProperty)
            End Get
            Set(ByVal value As AssemblyReplaceQuantityMethod)
                SetProperty(_QuantityUpdateUsingProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        <Required()> _
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The list is loaded only through SetProperty in PopulateProductList, and nothing outside
        ''' this class can replace it.
        ''' </summary>
        Protected Shared ReadOnly _ProductLinesProperty As PropertyInfo(Of AssemblyReplaceWizardLineList) = RegisterProperty(Of AssemblyReplaceWizardLineList)(Function(c) c.ProductLines)
        Public ReadOnly Property ProductLines() As AssemblyReplaceWizardLineList
            Get
                Return ReadProperty(_ProductLinesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProductLinesTickedProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ProductLinesTicked)
        Public Overloads ReadOnly Property ProductLinesTicked() As Int32
            Get
                ' Counts the lines the user has ticked. ObjectIsValid and DataPortal_Insert apply
                ' the same Include filter.
                Return Me.ProductLines.Where(Function(obj) obj.Include = True).Count()
            End Get
        End Property

        Public ReadOnly Property ProductLinesTotalCount() As Int32
            Get
                Return Me.ProductLines.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating if we have any security rights to access this object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return CanAccess()
            End Get
        End Property

        ''' <summary>
        ''' Replaces the whole line list with a new list from the current filters, so ticks made on
        ''' the old list are lost. ProductTo plays no part in this query; only ProductFrom is
        ''' passed.
        ''' </summary>
        Public Sub PopulateProductList()
            SetProperty(_ProductLinesProperty, AssemblyReplaceWizardLineList.GetList(Me.Product, Me.ProductGroup, Me.SortCode, Me.ProductFrom))
        End Sub

        ''' <summary>
        ''' Requires at least one ticked line. This check is separate from the CSLA validation
        ''' rules, so callers must test it themselves before saving.
        ''' </summary>
        Public Function ObjectIsValid() As Boolean
            If Me.ProductLines.Where(Function(obj) obj.Include = True).Count() < 1 Then
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Csla Rules Management "

        ''' <summary>
        ''' Quantity is read-only while the method is ExistingQuantity, because that method takes no
        ''' quantity from the user. If the method changes, Quantity becomes writable again with its
        ''' last value.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _QuantityProperty.Name AndAlso Me.QuantityUpdateUsing = AssemblyReplaceQuantityMethod.ExistingQuantity Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' QuantityRequired is attached to Quantity, but QuantityUpdateUsing has no dependency
            ' on Quantity. Changing only the method therefore does not recheck Quantity until
            ' Quantity itself is set or CheckRules runs.
            Me.ValidationRules.AddRule(Of AssemblyReplaceWizard)(AddressOf AssemblyReplaceWizard.QuantityRequired, _QuantityProperty)
            Me.ValidationRules.AddRule(Of AssemblyReplaceWizard)(AddressOf AssemblyReplaceWizard.QuantityAndProductCheck, _QuantityUpdateUsingProperty)
            ' The dependencies run both ways, so changing ProductFrom or ProductTo reruns
            ' QuantityAndProductCheck, and changing the method reruns the product rules. For
            ' example, setting ProductTo equal to ProductFrom flags the error straight away.
            Me.ValidationRules.AddDependentProperty(_QuantityUpdateUsingProperty, _ProductFromProperty)
            Me.ValidationRules.AddDependentProperty(_QuantityUpdateUsingProperty, _ProductToProperty)
            Me.ValidationRules.AddDependentProperty(_ProductFromProperty, _QuantityUpdateUsingProperty)
            Me.ValidationRules.AddDependentProperty(_ProductToProperty, _QuantityUpdateUsingProperty)

            ' The assembly checks are added only without the multi-level manufacturing licence.
            ' With it, an assembly may replace, or be replaced by, another product.
            If Not Licensing.LicenseRights.FeatureRights.HasMultiLevelManufacturing Then
                Me.ValidationRules.AddRule(Of AssemblyReplaceWizard)(AddressOf AssemblyReplaceWizard.ProductChangeFromCheck, _ProductFromProperty)
                Me.ValidationRules.AddRule(Of AssemblyReplaceWizard)(AddressOf AssemblyReplaceWizard.ProductChangeToCheck, _ProductToProperty)
            End If

        End Sub

        ''' <summary>
        ''' Fails when ProductFrom exists as an AssemblyId in the assembly table, meaning the
        ''' product is itself an assembly. Each check runs a database query.
        ''' </summary>
        Private Shared Function ProductChangeFromCheck(ByVal target As AssemblyReplaceWizard, ByVal e As RuleArgs) As Boolean
            Dim args As New Dictionary(Of String, Object)
            args.Add("@AssemblyId", target.ProductFrom)
            If ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1) FROM {0} WHERE {1} = @AssemblyId", "[ic].[Assembly]", "AssemblyId"), args) > 0 Then
                e.Description = "You can only replace assembly components with other assembly components, not assemblies."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors ProductChangeFromCheck for ProductTo. It counts the AssemblyId column instead of
        ''' 1, which returns the same count here.
        ''' </summary>
        Private Shared Function ProductChangeToCheck(ByVal target As AssemblyReplaceWizard, ByVal e As RuleArgs) As Boolean
            Dim args As New Dictionary(Of String, Object)
            args.Add("@AssemblyId", target.ProductTo)
            If ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @AssemblyId", "AssemblyId", "[ic].[Assembly]", "AssemblyId"), args) > 0 Then
                e.Description = "You can only replace assembly components with other assembly components, not assemblies."
                Return False
            End If
            Return True
        End Function

        Private Shared Function QuantityAndProductCheck(ByVal target As AssemblyReplaceWizard, ByVal e As RuleArgs) As Boolean
            ' The ProductFrom <> 0 test skips the rule while no source product is chosen. For
            ' example, with From = 42, To = 42 and ExistingQuantity the rule fails, but with From
            ' = 0 and To = 0 it passes.
            If target.ProductFrom <> 0 AndAlso target.ProductFrom = target.ProductTo AndAlso target.QuantityUpdateUsing = AssemblyReplaceQuantityMethod.ExistingQuantity Then
                e.Description = "Products 'from' and 'to' need to be different if updating using existing quantities."
                Return False
            End If
            Return True
        End Function

        Private Shared Function QuantityRequired(ByVal target As AssemblyReplaceWizard, ByVal e As RuleArgs) As Boolean
            ' With any method other than ExistingQuantity, Quantity must be positive: 0 or -1
            ' fails, 0.5 passes. With ExistingQuantity, the value is ignored.
            If target.QuantityUpdateUsing <> AssemblyReplaceQuantityMethod.ExistingQuantity AndAlso target.Quantity <= 0 Then
                e.Description = "A valid quantity/ratio is required that is greater than 0."
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only through NewObject and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function NewObject() As AssemblyReplaceWizard
            ' Uses the same CanAccess check that BypassSecurityChecks returns, and refuses
            ' creation before any data portal call.
            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(AssemblyReplaceWizard).Name))
            End If
            Return DataPortal.Create(Of AssemblyReplaceWizard)()
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' The filter values are loaded as the fixed string "-2" and are later passed as they
            ' stand to GetList. LoadProperty bypasses the write checks and rules, and CheckRules
            ' then evaluates every rule once against these defaults.
            Me.LoadProperty(_IdProperty, GetNextId())
            Me.LoadProperty(_ProductProperty, "-2")
            Me.LoadProperty(_ProductGroupProperty, "-2")
            Me.LoadProperty(_SortCodeProperty, "-2")
            Me.LoadProperty(_QuantityUpdateUsingProperty, AssemblyReplaceQuantityMethod.ExistingQuantity)
            ' Quantity starts at 1, so switching away from ExistingQuantity passes
            ' QuantityRequired without the user entering a value.
            Me.LoadProperty(_QuantityProperty, 1)
            Me.CheckRules()
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            Dim idList As New List(Of Int32)
            idList.AddRange(From obj In Me.ProductLines Where obj.Include = True Select obj.Id)

            ' Builds a one-column table of ticked line Ids, which is passed as the @Components
            ' table parameter. Each ticked line adds one row.
            Dim dt As New DataTable
            dt.Columns.Add("ComponentId", GetType(Int32))

            For Each obj In Me.ProductLines.Where(Function(c) c.Include = True)
                dt.Rows.Add(obj.Id)
            Next

            ' With no ticked line, nothing is sent to the database and no log entry is written, so
            ' the save does nothing without reporting an error.
            If dt.Rows.Count > 0 Then
                ' The command runs inside a transaction scope. If ExecuteNonQuery throws, Complete
                ' is skipped and disposing the scope rolls the work back.
                Using scope = ConnectionManager.GetTransactionScope(Transactions.TransactionScopeOption.Required, 300)
                    Using mng = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                        Using cmd = mng.Connection.CreateCommand
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[ic].[AssemblyReplaceWizard]"
                            cmd.Parameters.AddWithValue("@Components", dt)
                            cmd.Parameters.AddWithValue("@ProductTo", Me.ProductTo)
                            cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
                            ' The enum is passed as its value, so the stored procedure must use
                            ' the same numbering as AssemblyReplaceQuantityMethod.
                            cmd.Parameters.AddWithValue("@QuantityUpdateUsing", Me.QuantityUpdateUsing)
                            cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    scope.Complete()
                End Using
                ' Written only after the scope has committed and been disposed, so a failed
                ' replace leaves no log entry.
                ApplicationLog.WriteEntry(Me.Id, MyBase.GetType(), If(MyBase.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Edit))
            End If
        End Sub

#End Region

#Region "ILockableObject"
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return "Assembly Mass Update Wizard"
            End Get
        End Property
        ''' <summary>
        ''' Returns the constant 1 for every instance, regardless of Id, so all wizards present the
        ''' same identity to ILockableObject.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property
#End Region

    End Class

End Namespace
