Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Abstract job cost line that fetches, saves and deletes itself through stored procedures,
    ''' works out its work-in-progress and purchases accounts from the job's posting method, and
    ''' adds a balancing pair of general ledger auto-postings for its base cost. Subclasses supply
    ''' the data portal entry points and call OnFetch, OnInsertUpdate and OnDeleteSelf from them.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class JobCostLine
        Inherits JobLine(Of JobCostLine)
        Implements IForeignExchange

#Region " Override Properties "

        ''' <summary>
        ''' Exchange is only applied when the currency resolves to a valid record that is not the
        ''' base currency, so an unset or invalid currency is treated as base with no conversion.
        ''' </summary>
        Public Overrides ReadOnly Property UseForeignExchange As Boolean
            Get
                Return CurrencyDetails.IsValid AndAlso Not CurrencyDetails.IsBaseCurrency
            End Get
        End Property

#End Region

#Region " Get WIP or Closing GLs"

        ''' <summary>
        ''' The job's posting method decides where the GL account comes from: the job group, the
        ''' line's cost centre, or the line's stage for any other method. The next two properties
        ''' follow the same three-way choice for their own accounts.
        ''' </summary>
        Public ReadOnly Property ClosingWorkInProgressControl As GeneralLedger.AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.ClosingWorkInProgressControl
                    Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.ClosingWorkInProgressControl
                    Case Else
                        Return Me.StageDetails.ClosingWorkInProgressControl
                End Select
            End Get
        End Property
        Public ReadOnly Property WorkInProgressControl As GeneralLedger.AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.WorkInProgressControl
                    Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.WorkInProgressControl
                    Case Else
                        Return Me.StageDetails.WorkInProgressControl
                End Select
            End Get
        End Property

        Public ReadOnly Property PurchasesControl As GeneralLedger.AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.PurchasesControl
                    Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.PurchasesControl
                    Case Else
                        Return Me.StageDetails.PurchasesControl
                End Select
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Builds the foreign exchange helper from this line, which it can read through the
        ''' IForeignExchange members at the end of the class.
        ''' </summary>
        Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
            Return ForeignExchange.GetObject(Me)
        End Function

#Region "AddPostings"

        ''' <summary>
        ''' Adds two auto-postings for the same BaseCost with the amount arguments swapped, so the
        ''' closing work-in-progress account and the work-in-progress account move by equal and
        ''' opposite amounts and the pair balances. The line's own transaction number and reference
        ''' are used when present; otherwise the root transaction's values are used.
        ''' </summary>
        Friend Overridable Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList,
                                                        ByVal Postings As List(Of IPostGLTransactionLine))

            AutoPostings.Add(GLPosting.NewObject(ClosingWorkInProgressControl.Id, 0, BaseCost, "AUTOPOSTING",
                               If(String.IsNullOrWhiteSpace(TransactionNumber), RootParent.TransactionNumber, TransactionNumber),
                               If(String.IsNullOrWhiteSpace(Reference), RootParent.Reference, Reference),
                                RootParent.TransactionDate, RootParent.TransactionType, Project))
            AutoPostings.Add(GLPosting.NewObject(WorkInProgressControl.Id, BaseCost, 0, "AUTOPOSTING",
                               If(String.IsNullOrWhiteSpace(TransactionNumber), RootParent.TransactionNumber, TransactionNumber),
                               If(String.IsNullOrWhiteSpace(Reference), RootParent.Reference, Reference),
                               RootParent.TransactionDate, RootParent.TransactionType, Project))

        End Sub

        ''' <summary>
        ''' Empty in this class; subclasses override it to add job ledger entries, as the labour
        ''' line does.
        ''' </summary>
        Protected Friend Overridable Sub AddJobLedgerPostings(ByVal Postings As List(Of IPostJCTransactionLine))
        End Sub

        ''' <summary>
        ''' Empty in this class; subclasses that post to bank override it.
        ''' </summary>
        Protected Friend Overridable Sub AddBankPostings(ByVal Postings As List(Of IPostBKTransactionLine))
        End Sub

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority -1 places the transaction number default ahead of the priority 0 rules,
            ' including the tax code check.
            ValidationRules.AddRule(AddressOf SetDefaultTransactionNumberText, _TransactionNumberProperty, -1)
            ValidationRules.AddRule(AddressOf TaxCodeRequired, _TaxCodeProperty, 0)
        End Sub

        ''' <summary>
        ''' Only cash book lines (CBJobCostLine) need a tax code, and the check is skipped once the
        ''' owning transaction is processed. A tax code of 0 means none has been chosen; any other
        ''' value is passed to the shared tax code validation.
        ''' </summary>
        Private Shared Function TaxCodeRequired(ByVal target As JobCostLine,
                                             ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not TypeOf target Is CBJobCostLine Then Return True

            ' Parent is the line list, whose RootParent is the transaction; the cast to
            ' IProcessable reads its processed flag.
            If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, JobCostLineList).RootParent, IProcessable).IsProcessed Then Return True

            If target.TaxCode = 0 Then
                e.Description = "A tax code is required"
                Return False
            End If

            Return Validation.CommonRules.ValidTaxCode(target, e)

        End Function

        ''' <summary>
        ''' Runs only while the line is being fetched. For a creditor (CR) line with a blank
        ''' transaction number, it fills in the default auto-number text when auto-numbering is
        ''' enabled. Quantity &gt;= 0 uses the purchase invoice setting and a negative quantity uses
        ''' the purchase credit setting. The rule always returns True, so it never breaks
        ''' validation.
        ''' </summary>
        Private Shared Function SetDefaultTransactionNumberText(ByVal target As JobCostLine,
                                             ByVal e As Csla.Validation.RuleArgs) As Boolean


            If Not target.RuleState = Validation.ValidationRuleState.OnFetch Then Return True

            If String.IsNullOrWhiteSpace(target.TransactionNumber) AndAlso target.AccountType = JobLineType.CR Then
                If target.Quantity >= 0 Then
                    If Common.TransactionAutoNumber.UseAutoGenerator(GetType(Creditors.Transaction.PurchaseInvoice)) Then target.LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetDefaultText)
                End If
                If target.Quantity < 0 Then
                    If Common.TransactionAutoNumber.UseAutoGenerator(GetType(Creditors.Transaction.PurchaseCredit)) Then target.LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetDefaultText)
                End If
            End If
            Return True

        End Function

#End Region

#Region "Constructor"

        Protected Sub New()
            'required by subclasses
        End Sub

#End Region

#Region " Child Methods "

        ''' <summary>
        ''' New lines default to quantity 1, exchange and system rates of 1 and a fixed rate. The Id
        ''' comes from GetNextId and is replaced by the database Id on first save. These defaults
        ''' are set before the base create runs.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityProperty, 1)
            LoadProperty(_ExchangeRateProperty, 1D)
            LoadProperty(_SystemExchangeRateProperty, 1D)
            LoadProperty(_ExchangeRateIsFixedProperty, True)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The line type decides which reader column fills Account (account, staff, product or
        ''' supplier) and which type-specific fields are loaded. The fields after the Select are
        ''' loaded for every type.
        ''' </summary>
        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As JobLineType)

            LoadProperty(_IdProperty, edr.GetInteger("JobCostLineId"))

            LoadProperty(_AccountTypeProperty, AccountType)
            Select Case AccountType
                Case JobLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                Case JobLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                Case JobLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
                    LoadProperty(_AssemblyProperty, edr.GetInteger("AssemblyId"))
                Case JobLineType.CR
                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
                    ' Tax, UnitCost and Cost hold the foreign-currency amounts; the base amounts
                    ' are derived and are written separately on save.
                    LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
                Case JobLineType.CB
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))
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
            ' LocationId is loaded for every type here, so the value read for IC lines above is
            ' loaded again from the same column.
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_CostCategoryProperty, edr.GetInteger("CostCategoryId"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            ' Markup is the percentage of Charge over Cost, rounded to 2 places away from zero.
            ' For example, Charge 150 and Cost 100 give (1.5 - 1) * 100 = 50.00. A Cost of 0 gives
            ' 0 instead of dividing by zero.
            LoadProperty(_MarkupProperty, Math.Round(If(Cost = 0, 0, ((Charge / Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))

            ' Runs the shared unit cost and markup refresh once all fields are loaded, with unit
            ' cost as the triggering property.
            RefreshOrMarkupUpdated(Me, New Csla.Validation.RuleArgs(_UnitCostProperty), True, False)

        End Sub

        ''' <summary>
        ''' Saves through a single merge procedure for both insert and update. A line with Account 0
        ''' is skipped without being written. OnBeforeInsertUpdate runs inside the connection scope,
        ''' before the command is built.
        ''' </summary>
        Protected Sub OnInsertUpdate(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            If Account = 0 Then Exit Sub
            Using Ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                OnBeforeInsertUpdate(IsPosted)

                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobCostLine]"

                    ' @JobCostLineId is input-output so that a new line can read back the Id
                    ' assigned by the database.
                    Dim p1 = cmd.Parameters.AddWithValue("@JobCostLineId", Id)
                    p1.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@JobCostId", DirectCast(parent, JobTransaction(Of JobCost, JobCostLineList, JobCostLine)).Id)
                    cmd.Parameters.AddWithValue("@JobLineTypeId", AccountType)

                    ' Account is sent under the parameter name that matches the line type. A CR
                    ' line sends product and unit of measure only when Account2 is set.
                    Select Case AccountType
                        Case JobLineType.GL, JobLineType.CB
                            cmd.Parameters.AddWithValue("@AccountId", Account)
                        Case JobLineType.LB
                            cmd.Parameters.AddWithValue("@StaffId", Account)
                            cmd.Parameters.AddWithValue("@LabourRateId", LabourRate)
                            cmd.Parameters.AddWithValue("@LabourTypeId", LabourType)
                        Case JobLineType.IC
                            cmd.Parameters.AddWithValue("@ProductId", Account)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            cmd.Parameters.AddWithValue("@AssemblyId", Assembly)
                        Case JobLineType.CR
                            cmd.Parameters.AddWithValue("@SupplierId", Account)
                            If Not Account2 = 0 Then
                                cmd.Parameters.AddWithValue("@ProductId", Account2)
                                cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                                cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            End If
                    End Select
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@TransactionNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@GroupReference", GroupReference)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@UnitCharge", UnitCharge)
                    cmd.Parameters.AddWithValue("@TaxCodeId", TaxCode)
                    cmd.Parameters.AddWithValue("@CurrencyId", Currency)
                    cmd.Parameters.AddWithValue("@Charge", Charge)
                    ' Base amounts go to the @UnitCost, @Cost and @Tax parameters, while the
                    ' line's own UnitCost, Cost and Tax properties, which are foreign amounts, go
                    ' to the @Foreign parameters.
                    cmd.Parameters.AddWithValue("@UnitCost", BaseUnitCost)
                    cmd.Parameters.AddWithValue("@Cost", BaseCost)
                    cmd.Parameters.AddWithValue("@Tax", BaseTax)
                    cmd.Parameters.AddWithValue("@ForeignUnitCost", UnitCost)
                    cmd.Parameters.AddWithValue("@ForeignCost", Cost)
                    cmd.Parameters.AddWithValue("@ForeignTax", Tax)
                    cmd.Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@CostCentreId", CostCentre)
                    cmd.Parameters.AddWithValue("@StageId", Stage)
                    cmd.Parameters.AddWithValue("@CostCategoryId", CostCategory)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                    cmd.ExecuteNonQuery()

                    ' For a new line, the materials are re-pointed from the temporary Id to the
                    ' returned Id first, because that call still needs the old Id before it is
                    ' overwritten.
                    If IsNew Then
                        parent.Materials.UpdateLineId(Id, Convert.ToInt32(p1.Value))
                        LoadProperty(_IdProperty, Convert.ToInt32(p1.Value))
                    End If

                    ' Children are updated after the Id is final, so they are saved against the
                    ' database Id.
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Removes the stored row by Id; the parent argument is not used.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As JobCost)

            Using Ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobCostLine]"
                    cmd.Parameters.AddWithValue("@JobCostLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Hook for subclasses to adjust the line just before it is written.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(ByVal isPosted As Boolean)
            'no-op
        End Sub

        ' Delete any existing tracking details.
        Protected Sub DeleteOldTrackingDetails(ByVal transactionType As Core.Enumerations.TransactionType, ByVal transactionLineId As Integer)

            ' Runs only for lines that implement tracking, and only when the account or location
            ' has changed since load, because only then can existing tracking details be stale.
            If Not TypeOf Me Is Core.Transaction.ITrackingTransactionLine Then
                Exit Sub
            End If

            If Not FieldManager.IsFieldDirty(_AccountProperty) AndAlso Not FieldManager.IsFieldDirty(_LocationProperty) Then
                Exit Sub
            End If

            Core.Data.ScalarCommand.ExecuteNonQuery("[ic].[deleteTransactionLineTrackingDetails]",
              New Dictionary(Of String, Object) From {
                {"@TransactionTypeId", transactionType},
                {"@TransactionLineId", transactionLineId},
                {"@ProductId", If(AccountType = JobLineType.IC, Account, -1)},
                {"@LocationId", Location}
              }, False)
        End Sub

#End Region

        ''' <summary>
        ''' Explicit interface member that returns the CurrencyDetails inherited from JobLine.
        ''' </summary>
        Private ReadOnly Property IForeignExchange_CurrencyDetails As Common.CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                Return DirectCast(Me, JobLine(Of JobCostLine)).CurrencyDetails
            End Get
        End Property

#Region " IForeignExchange Members "

        ''' <summary>
        ''' The interface properties below forward to the line's own properties, so the exchange
        ''' helper reads and writes the same stored values.
        ''' </summary>
        Private Property IForeignExchange_ExchangeRateIsFixed() As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return ExchangeRateIsFixed
            End Get
            Set(ByVal value As Boolean)
                ExchangeRateIsFixed = value
            End Set
        End Property

        Private Property IForeignExchange_ExchangeRate() As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return ExchangeRate
            End Get
            Set(ByVal value As Decimal)
                ExchangeRate = value
            End Set
        End Property

        Private ReadOnly Property IForeignExchange_UseForeignExchange() As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return UseForeignExchange
            End Get
        End Property

        ''' <summary>
        ''' This line's currency details are never reported as inverted.
        ''' </summary>
        Private ReadOnly Property IForeignExchange_CurrencyDetailsInverted() As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region

    End Class

End Namespace
