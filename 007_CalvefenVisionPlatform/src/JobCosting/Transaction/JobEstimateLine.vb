' Defines the abstract base for job estimate lines and the list that holds them, both built on
' CSLA child objects. The list creates concrete line objects of the IC, CR or LB kind, either from
' data reader rows during a fetch or on demand, and swaps a line for a new object of the matching
' kind when its AccountType changes. Each line loads its own fields from the shared reader row and
' saves itself through merge and delete stored procedures, given the parent estimate. It then
' saves its own child objects. Whether a line may be edited depends on the root parent's processed
' state, the estimate's status and the line's invoiced flag.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Abstract base for the concrete estimate line kinds. It adds the invoiced flag, extended
    ''' properties, edit locking and persistence on top of the fields inherited from JobLine.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class JobEstimateLine
        Inherits JobLine(Of JobEstimateLine)
        Implements IForeignExchange, IExtendedProperty

#Region " Initialisation "

#End Region

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' Has no setter; only loading sets it, to False on create and from the IsInvoiced column
        ''' on fetch. It feeds the edit lock in CanModifyLines and the deleted-line check in the
        ''' list.
        ''' </summary>
        Protected Shared ReadOnly _IsInvoicedProperty As PropertyInfo(Of Boolean) = _
         RegisterProperty(Of Boolean)(Function(c) c.IsInvoiced)
        Public ReadOnly Property IsInvoiced() As Boolean
            Get
                Return GetProperty(_IsInvoicedProperty)
            End Get
        End Property

        ''' <summary>
        ''' The owner key for extended properties is the line's own Id, the same value passed to
        ''' ExtendedPropertyList.GetList after a fetch.
        ''' </summary>
        Public ReadOnly Property ParentID() As Integer Implements IExtendedProperty.ParentID
            Get
                Return MyBase.Id
            End Get
        End Property

#Region " Extended Properties "

        ''' <summary>
        ''' Loaded with owner id 0 for a new line and with the line's Id after a fetch. The type key
        ''' is always the base class name, so every concrete line kind uses the same key.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) =
           RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Public Overloads ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Methods "

        ''' <summary>
        ''' Builds the ForeignExchange from this line, which reaches it through the IForeignExchange
        ''' members at the end of the class.
        ''' </summary>
        Protected Overloads Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
            Return ForeignExchange.GetObject(Me)
        End Function

#End Region

#End Region

#Region " Validation Rules "

#Region " CanWriteProperty "

        ''' <summary>
        ''' The whole-line lock is checked first. Six fields (transaction number, reference,
        ''' location, tax code, tax and group reference) are then never writable on an estimate
        ''' line. Every other name defers to the base rules. String.Equals here is an ordinal,
        ''' case-sensitive match.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Not CanModifyLines() Then Return False

            If propertyName.Equals(_TransactionNumberProperty.Name) OrElse _
                propertyName.Equals(_ReferenceProperty.Name) OrElse _
                propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_TaxCodeProperty.Name) OrElse _
                propertyName.Equals(_TaxProperty.Name) OrElse _
                propertyName.Equals(_GroupReferenceProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' A line is locked only when a root parent exists, is processed, and either the estimate
        ''' is Accepted or this line is invoiced. For example, a processed estimate in another
        ''' status with an uninvoiced line stays editable, and a line with no root parent is always
        ''' editable. The root parent must implement IProcessable, or the cast throws.
        ''' </summary>
        Protected Function CanModifyLines() As Boolean
            If Not RootParent Is Nothing AndAlso _
                CType(RootParent, IProcessable).IsProcessed Then

                If (RootParent.JobEstimateStatus = Enumerations.JobEstimateStatus.Accepted) OrElse _
                    Me.IsInvoiced Then
                    Return False
                End If

            End If

            Return True
        End Function

#End Region

#Region " Add Business Rules "

        ''' <summary>
        ''' No rules are added beyond those of the base class.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#End Region

#Region " Factory Methods "

#Region " Constructor "

        Protected Sub New()
            'require use of factory methods
        End Sub

#End Region

        ''' <summary>
        ''' New lines start with quantity 1, both exchange rates at 1 with the rate fixed, and not
        ''' invoiced. The Id from GetNextId is loaded before the base Child_Create is called.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityProperty, 1D)
            LoadProperty(_ExchangeRateProperty, 1D)
            LoadProperty(_SystemExchangeRateProperty, 1D)
            LoadProperty(_ExchangeRateIsFixedProperty, True)
            LoadProperty(_IsInvoicedProperty, False)

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateLine).Name, 0))

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Fills the line from the reader's current row; the list has already positioned the reader
        ''' and chosen the concrete class. AccountType decides which key columns are read, so
        ''' Account holds an account, staff, product or supplier id depending on the kind. Unit
        ''' cost, cost and CR tax come from the foreign-currency columns.
        ''' </summary>
        Protected Sub OnFetch( _
            ByVal edr As ExtendedSafeDataReader, _
            ByVal AccountType As Enumerations.JobLineType)

            LoadProperty(_IdProperty, edr.GetInteger("JobEstimateLineId"))
            LoadProperty(_AccountTypeProperty, AccountType)


            ' GL reads AccountId. LB stores StaffId in Account along with the labour rate and
            ' labour type. IC stores ProductId along with location, unit and assembly. CR stores
            ' SupplierId in Account and ProductId in Account2, and reads ForeignTax. Any other
            ' kind reads no key columns.
            Select Case AccountType
                Case Enumerations.JobLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                Case Enumerations.JobLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                Case Enumerations.JobLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
                    LoadProperty(_AssemblyProperty, edr.GetInteger("AssemblyId"))
                Case Enumerations.JobLineType.CR
                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
                    LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            End Select

            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_GroupReferenceProperty, edr.GetString("GroupReference"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("ForeignUnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("ForeignCost"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_CostCentreProperty, edr.GetInteger("CostCentreId"))
            LoadProperty(_StageProperty, edr.GetInteger("StageId"))
            LoadProperty(_ExchangeRateIsFixedProperty, edr.GetBoolean("ExchangeRateIsFixed"))
            LoadProperty(_ExchangeRateProperty, edr.GetDecimal("ExchangeRate"))
            LoadProperty(_SystemExchangeRateProperty, edr.GetDecimal("SystemExchangeRate"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_CostCategoryProperty, edr.GetInteger("CostCategoryId"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_IsInvoicedProperty, edr.GetBoolean("IsInvoiced"))
            ' Markup is not read from the row but derived from the Charge and Cost just loaded, as
            ' a percentage rounded to 2 places away from zero. For example, charge 100 and cost 80
            ' give (1.25 - 1) x 100 = 25.00. A cost of 0 gives 0 instead of dividing by zero.
            LoadProperty(_MarkupProperty, Math.Round(If(Cost = 0, 0D, (((Charge / Cost) - 1D) * 100D)), 2, MidpointRounding.AwayFromZero))
            ' Runs only after every field is loaded, so the refresh works from the fetched values,
            ' treated as a change of unit cost.
            RefreshOrMarkupUpdated(Me, New Csla.Validation.RuleArgs(_UnitCostProperty), True, False)

            ' Loaded last, once the Id from the row is in place, because that Id is the owner key.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateLine).Name, Me.Id))

        End Sub

#Region " Data Access "

        Protected Sub OnInsertUpdate(ByVal parent As JobEstimate)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobEstimateLine]"

                    ' InputOutput: the current Id goes in, and the procedure's value is read back
                    ' after execution.
                    Dim result As SqlParameter = cmd.Parameters.AddWithValue("@JobEstimateLineId", Me.Id)
                    result.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@JobEstimateId", parent.Id)
                    cmd.Parameters.AddWithValue("@JobLineTypeId", Me.AccountType)

                    ' Key parameters depend on the kind. CB shares GL's @AccountId. CR sends
                    ' DBNull for a supplier or product id of 0, so an unset id is stored as null.
                    ' Other kinds send no key parameters.
                    Select Case Me.AccountType
                        Case Enumerations.JobLineType.GL, Enumerations.JobLineType.CB
                            cmd.Parameters.AddWithValue("@AccountId", Me.Account)
                        Case Enumerations.JobLineType.LB
                            cmd.Parameters.AddWithValue("@StaffId", Me.Account)
                            cmd.Parameters.AddWithValue("@LabourRateId", Me.LabourRate)
                            cmd.Parameters.AddWithValue("@LabourTypeId", Me.LabourType)
                        Case Enumerations.JobLineType.IC
                            cmd.Parameters.AddWithValue("@ProductId", Me.Account)
                            cmd.Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                        Case Enumerations.JobLineType.CR
                            cmd.Parameters.AddWithValue("@SupplierId", IIf(Me.Account = 0, DBNull.Value, Me.Account))
                            cmd.Parameters.AddWithValue("@ProductId", IIf(Me.Account2 = 0, DBNull.Value, Me.Account2))
                    End Select

                    cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)
                    cmd.Parameters.AddWithValue("@TransactionNumber", Me.TransactionNumber)
                    cmd.Parameters.AddWithValue("@GroupReference", Me.GroupReference)
                    cmd.Parameters.AddWithValue("@Reference", Me.Reference)
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@LocationId", Me.Location)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                    cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
                    cmd.Parameters.AddWithValue("@UnitCharge", Me.UnitCharge)
                    cmd.Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                    cmd.Parameters.AddWithValue("@CurrencyId", Me.Currency)
                    cmd.Parameters.AddWithValue("@Charge", Me.Charge)
                    cmd.Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost)
                    cmd.Parameters.AddWithValue("@Cost", Me.BaseCost)
                    cmd.Parameters.AddWithValue("@Tax", Me.BaseTax)
                    cmd.Parameters.AddWithValue("@ForeignUnitCost", Me.UnitCost)
                    cmd.Parameters.AddWithValue("@ForeignCost", Me.Cost)
                    cmd.Parameters.AddWithValue("@ForeignTax", Me.Tax)
                    cmd.Parameters.AddWithValue("@ExchangeRate", Me.ExchangeRate)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@CostCentreId", Me.CostCentre)
                    cmd.Parameters.AddWithValue("@StageId", Me.Stage)
                    cmd.Parameters.AddWithValue("@CostCategoryId", Me.CostCategory)
                    cmd.Parameters.AddWithValue("@Notes", Me.Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION-KEY-PLACEHOLDER")

                    cmd.ExecuteNonQuery()

                    ' Only a new line adopts the id returned by the procedure; an existing line
                    ' keeps its Id.
                    If Me.IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(result.Value))
                    End If

                    ' Child objects are updated after the Id is final, so a new line's children
                    ' are saved with its database id.
                    Me.FieldManager.UpdateChildren(Me)

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes by line id alone; the parent argument is not used.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As JobEstimate)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobEstimateLine]"

                    cmd.Parameters.AddWithValue("@JobEstimateLineId", Me.Id)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#Region " Child Transaction Data Access "

#End Region

#End Region


#Region " IForeignExchange implementations "
        ''' <summary>
        ''' These explicit IForeignExchange members forward to the line's own properties, so writes
        ''' through the interface go through the same property setters as direct edits.
        ''' </summary>
        Private Property IForeignExchange_ExchangeRateIsFixed As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return ExchangeRateIsFixed
            End Get
            Set(ByVal value As Boolean)
                ExchangeRateIsFixed = value
            End Set
        End Property

        Private Property IForeignExchange_ExchangeRate As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return ExchangeRate
            End Get
            Set(ByVal value As Decimal)
                ExchangeRate = value
            End Set
        End Property

        Private ReadOnly Property IForeignExchange_CurrencyDetails() As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                Return MyBase.CurrencyDetails
            End Get
        End Property

        Private ReadOnly Property IForeignExchange_UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return UseForeignExchange
            End Get
        End Property

        ''' <summary>
        ''' Always False: an estimate line never reports inverted currency details.
        ''' </summary>
        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Ordered collection of estimate lines under a job estimate. It picks the concrete line class
    ''' for each row or requested kind, and keeps lines dirty when their position shifts.
    ''' </summary>
    <Serializable()>
    Public Class JobEstimateLineList
        Inherits CalvefenBusinessListBase(Of JobEstimateLineList, JobEstimateLine)
        Implements IJobTransactionLineList

#Region " Overrides "

        ''' <summary>
        ''' Removing an item shifts every later line down one place. Each shifted line that is not
        ''' already dirty is marked dirty so that it is included in the next save.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)

            For i As Integer = index To Me.Count - 1
                If Not Me.Items(i).IsDirty Then
                    CType(Me.Items(i), ITransactionLine).MarkAsDirty()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Marks shifted lines the same way as RemoveItem, but only while list events are raised.
        ''' During Child_Fetch and during the kind swap in OnListChanged, events are off and no
        ''' lines are marked.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, _
                                           ByVal item As JobEstimateLine)
            MyBase.InsertItem(index, item)

            If Me.RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Not Me.Items(i).IsDirty Then
                        CType(Me.Items(i), ITransactionLine).MarkAsDirty()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' The first line's kind follows the licence: IC with inventory maintenance, else CR with
        ''' creditor maintenance, else LB. Every later line copies the last line's AccountType.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Me.Count = 0 Then
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return AddNew(Enumerations.JobLineType.IC)
                ElseIf LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                    Return AddNew(Enumerations.JobLineType.CR)
                Else
                    Return AddNew(Enumerations.JobLineType.LB)
                End If
            Else
                Return AddNew(Me.Last.AccountType)
            End If
        End Function

        ''' <summary>
        ''' The factory receives the current last line, or Nothing for an empty list. Any kind other
        ''' than IC or CR yields an LB line, so a GL request also produces LB.
        ''' </summary>
        Public Function AddNew(ByVal type As Enumerations.JobLineType, Optional ByVal runLineValidationRules As Boolean = True) As IJobTransactionLine Implements IJobTransactionLineList.AddNew

            Dim child As JobEstimateLine = Nothing

            Select Case type
                Case Enumerations.JobLineType.IC
                    child = ICJobEstimateLine.GetObject(Me.LastOrDefault)
                Case Enumerations.JobLineType.CR
                    child = CRJobEstimateLine.GetObject(Me.LastOrDefault)
                Case Enumerations.JobLineType.LB
                    child = LBJobEstimateLine.GetObject(Me.LastOrDefault)
                Case Else
                    child = LBJobEstimateLine.GetObject(Me.LastOrDefault)
            End Select

            Me.Add(child)
            If Not Me.RaiseListChangedEvents Then OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))
            ' Runs after Add, so the line is already in the list when its refresh rules run.
            If runLineValidationRules Then child.RunLineValidationRefreshRules()

            Return child
        End Function

        ''' <summary>
        ''' When a line's AccountType changes, the line is replaced at the same index by a new
        ''' object of the matching concrete class, built from the old line. Events are suspended
        ''' during the swap so that RemoveAt and InsertItem raise nothing. The Finally block
        ''' restores the flag even if a factory throws. Other kinds keep the same object but still
        ''' run its refresh rules.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)

            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso _
                e.PropertyDescriptor IsNot Nothing AndAlso _
                e.PropertyDescriptor.Name = "AccountType" Then

                Dim oldRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents
                Try
                    Me.RaiseListChangedEvents = False

                    ' The old line is captured before RemoveAt so the factory can build from it.
                    ' RemoveAt goes through RemoveItem, which marks the following lines dirty.
                    Dim replacedLine As IJobTransactionLine = Me.Item(e.NewIndex)
                    Dim newType As Enumerations.JobLineType = Me.Item(e.NewIndex).AccountType
                    Select Case newType
                        Case Enumerations.JobLineType.LB
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, LBJobEstimateLine.GetObject(replacedLine))
                        Case Enumerations.JobLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, ICJobEstimateLine.GetObject(replacedLine))
                        Case Enumerations.JobLineType.CR
                            Me.RemoveAt(e.NewIndex)
                            InsertItem(e.NewIndex, CRJobEstimateLine.GetObject(replacedLine))
                    End Select

                    Me.Item(e.NewIndex).RunLineValidationRefreshRules()

                Finally
                    Me.RaiseListChangedEvents = oldRaiseListChangedEvents
                End Try

            End If

        End Sub

#End Region

#Region " Business Properties and Methods "

#Region " Public Methods "

        ''' <summary>
        ''' True when any deleted line that already existed in the database is invoiced. Lines added
        ''' and removed before saving are ignored.
        ''' </summary>
        Public Function IsAnyDeletedLineUsed() As Boolean
            Return Me.DeletedList().Any(Function(o) Not o.IsNew AndAlso o.IsInvoiced)
        End Function

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Creates an empty child list through the CSLA child data portal.
        ''' </summary>
        Friend Shared Function NewList() As JobEstimateLineList
            Return Csla.DataPortal.CreateChild(Of JobEstimateLineList)()
        End Function

        ''' <summary>
        ''' The child data portal calls Child_Fetch with this reader, so the reader must be
        ''' positioned before the first line row.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobEstimateLineList
            Return Csla.DataPortal.FetchChild(Of JobEstimateLineList)(edr)
        End Function

        ''' <summary>
        ''' Reads every remaining row, and each row's JobLineTypeId picks the concrete class; only
        ''' IC, CR and LB rows become lines. Events stay off while loading, so InsertItem marks
        ''' nothing dirty. They are switched back on afterwards.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Me.RaiseListChangedEvents = False

            Do While edr.Read()
                Select Case edr.GetEnum(Of Enumerations.JobLineType)("JobLineTypeId")
                    Case Enumerations.JobLineType.IC
                        Me.Add(ICJobEstimateLine.GetObject(edr))
                    Case Enumerations.JobLineType.CR
                        Me.Add(CRJobEstimateLine.GetObject(edr))
                    Case Enumerations.JobLineType.LB
                        Me.Add(LBJobEstimateLine.GetObject(edr))
                End Select
            Loop

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Reference Properties "

        ''' <summary>
        ''' The list's parent cast to IJobTransaction; it is Nothing when the list has no parent.
        ''' </summary>
        Public ReadOnly Property RootParent() As IJobTransaction Implements IJobTransactionLineList.RootParent
            Get
                Return CType(Me.Parent, IJobTransaction)
            End Get
        End Property

#End Region

    End Class

End Namespace
