' Loads a read-only financial snapshot of one job for enquiry screens: markups, contract value,
' tax, credit-hold flags, retention policy figures, outstanding transactions and orders, last cost
' and last invoice, and aged balances. GetObject passes the job id through the CSLA data portal to
' DataPortal_Fetch. That method runs one stored procedure and walks its result sets in a fixed
' order, loading scalar fields directly and handing the reader to child list fetches for the
' collections. Several values are kept as display text rather than numbers, and custom external
' data views are fetched lazily and cached on the instance.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Serializable so the data portal can carry the fetched object between tiers; every property
    ''' below is read-only and is filled by LoadProperty inside DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Public Class FinancialInfo
        Inherits Core.CalvefenReadOnlyBase(Of FinancialInfo)
        Implements Platform.Enquiry.ICustomViewData

#Region " Business Methods "

        ''' <summary>
        ''' Holds the JobId column of the first result set; it overrides the base Id and is the key
        ''' GetCustomViewData passes to custom view queries.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The five markup values are read as decimals straight from the first result set, with no
        ''' scaling or formatting applied here.
        ''' </summary>
        Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
        Public ReadOnly Property LabourMarkUp() As Decimal
            Get
                Return GetProperty(_LabourMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
        Public ReadOnly Property MaterialMarkUp() As Decimal
            Get
                Return GetProperty(_MaterialMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchaseMarkUpProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.PurchaseMarkUp)
        Public ReadOnly Property PurchaseMarkUp() As Decimal
            Get
                Return GetProperty(_PurchaseMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
        Public ReadOnly Property SubContractMarkUp() As Decimal
            Get
                Return GetProperty(_SubContractMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
        Public ReadOnly Property EquipmentMarkUp() As Decimal
            Get
                Return GetProperty(_EquipmentMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' JobPostByMethod and JobInvoicingMethod keep the raw strings returned by the procedure.
        ''' </summary>
        Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.JobPostByMethod)
        Public ReadOnly Property JobPostByMethod() As String
            Get
                Return GetProperty(_JobPostByMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobInvoicingMethodProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.JobInvoicingMethod)
        Public ReadOnly Property JobInvoicingMethod() As String
            Get
                Return GetProperty(_JobInvoicingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractValueProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.ContractValue)
        Public ReadOnly Property ContractValue() As Decimal
            Get
                Return GetProperty(_ContractValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As String
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxDescriptionProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.TaxDescription)
        Public ReadOnly Property TaxDescription() As String
            Get
                Return GetProperty(_TaxDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxRateProperty As PropertyInfo(Of Decimal) = _
           RegisterProperty(Of Decimal)(Function(c) c.TaxRate)
        Public ReadOnly Property TaxRate() As Decimal
            Get
                Return GetProperty(_TaxRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a column: a comma-separated list built by FormatCreditHold from four stop flags, or
        ''' the text "None" when no flag is set.
        ''' </summary>
        Private Shared ReadOnly _CreditHoldProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CreditHold)
        Public ReadOnly Property CreditHold() As String
            Get
                Return GetProperty(_CreditHoldProperty)
            End Get
        End Property

        Private Shared ReadOnly _HoldReasonProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.HoldReason)
        Public ReadOnly Property HoldReason As String
            Get
                Return GetProperty(_HoldReasonProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered with the default "None", which remains when the last-cost result set has no
        ''' row; otherwise it holds reference, short date and net amount as text.
        ''' </summary>
        Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of String) = _
          RegisterProperty(Of String)(Function(c) c.LastCost, "Last Cost", "None")
        Public ReadOnly Property LastCost() As String
            Get
                Return GetProperty(_LastCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Same shape as LastCost, also defaulting to "None" when the last-invoice result set is
        ''' empty.
        ''' </summary>
        Private Shared ReadOnly _LastInvoiceProperty As PropertyInfo(Of String) = _
         RegisterProperty(Of String)(Function(c) c.LastInvoice, "Last Invoice", "None")
        Public ReadOnly Property LastInvoice() As String
            Get
                Return GetProperty(_LastInvoiceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the second result set, before Outstandings from the third; both share one
        ''' list type, so which list is which depends only on result-set order.
        ''' </summary>
        Private Shared ReadOnly _OutstandingsAsAtProperty As PropertyInfo(Of OutstandingTransactionInfoList) = _
           RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.OutstandingsAsAt)
        Public ReadOnly Property OutstandingsAsAt As OutstandingTransactionInfoList
            Get
                Return GetProperty(_OutstandingsAsAtProperty)
            End Get

        End Property

        Private Shared ReadOnly _OutstandingsProperty As PropertyInfo(Of OutstandingTransactionInfoList) = _
         RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.Outstandings)
        Public ReadOnly Property Outstandings As OutstandingTransactionInfoList
            Get
                Return GetProperty(_OutstandingsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the fourth result set by the child fetch of OutstandingOrderInfoList.
        ''' </summary>
        Private Shared ReadOnly _OutstandingOrdersProperty As PropertyInfo(Of OutstandingOrderInfoList) = _
         RegisterProperty(Of OutstandingOrderInfoList)(Function(c) c.OutstandingOrders)
        Public ReadOnly Property OutstandingOrders As OutstandingOrderInfoList
            Get
                Return GetProperty(_OutstandingOrdersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the seventh and last result set read by the fetch.
        ''' </summary>
        Private Shared ReadOnly _AgedBalancesProperty As PropertyInfo(Of AgedBalanceInfoList) = _
         RegisterProperty(Of AgedBalanceInfoList)(Function(c) c.AgedBalances)
        Public ReadOnly Property AgedBalances As AgedBalanceInfoList
            Get
                Return GetProperty(_AgedBalancesProperty)
            End Get
        End Property

#Region "Retention Policy"

        Private Shared ReadOnly _RetentionPolicyCodeProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.RetentionPolicyCode)
        Public ReadOnly Property RetentionPolicyCode() As String
            Get
                Return GetProperty(_RetentionPolicyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionPolicyDescriptionProperty As PropertyInfo(Of String) = _
         RegisterProperty(Of String)(Function(c) c.RetentionPolicyDescription)
        Public ReadOnly Property RetentionPolicyDescription() As String
            Get
                Return GetProperty(_RetentionPolicyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Display text whose form depends on CeilingType: empty for None, a percentage for
        ''' Percentage, a currency amount for Value. It is never loaded when CeilingTypeId is null.
        ''' </summary>
        Private Shared ReadOnly _CeilingProperty As PropertyInfo(Of String) = _
         RegisterProperty(Of String)(Function(c) c.Ceiling)
        Public ReadOnly Property Ceiling() As String
            Get
                Return GetProperty(_CeilingProperty)
            End Get
        End Property

        'this is the retention %
        Private Shared ReadOnly _RetentionRateProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.RetentionRate)
        ''' <summary>
        ''' Percent text: a database rate of 5 is divided to 0.05 before {0:P} formatting, giving
        ''' 5.00% in a typical culture. Left unloaded when the job has no ceiling type.
        ''' </summary>
        Public ReadOnly Property RetentionRate() As String
            Get
                Return GetProperty(_RetentionRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only when CeilingTypeId is not null; its value selects how Ceiling is formatted.
        ''' </summary>
        Private Shared ReadOnly _CeilingTypeProperty As PropertyInfo(Of Core.Enumerations.CeilingType) = _
            RegisterProperty(Of Core.Enumerations.CeilingType)(Function(c) c.CeilingType)
        Public ReadOnly Property CeilingType As Core.Enumerations.CeilingType
            Get
                Return GetProperty(_CeilingTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CeilingTypeDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CeilingTypeDescription)
        Public ReadOnly Property CeilingTypeDescription() As String
            Get
                Return GetProperty(_CeilingTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The four retention amounts are loaded as decimals whether or not a ceiling type is
        ''' present.
        ''' </summary>
        Private Shared ReadOnly _RetentionToDateProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.RetentionToDate)
        Public ReadOnly Property RetentionToDate() As Decimal
            Get
                Return GetProperty(_RetentionToDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionCommittedToDateProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.RetentionCommittedToDate)
        Public ReadOnly Property RetentionCommittedToDate() As Decimal
            Get
                Return GetProperty(_RetentionCommittedToDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionInvoicedToDateProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.RetentionInvoicedToDate)
        Public ReadOnly Property RetentionInvoicedToDate() As Decimal
            Get
                Return GetProperty(_RetentionInvoicedToDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionAmountToBeCommittedProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.RetentionAmountToBeCommitted)
        Public ReadOnly Property RetentionAmountToBeCommitted() As Decimal
            Get
                Return GetProperty(_RetentionAmountToBeCommittedProperty)
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Private so callers must go through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Wraps the job id in SingleCriteria so the data portal dispatches to the matching
        ''' DataPortal_Fetch overload; an unknown job surfaces as the DoesNotExistException thrown
        ''' there.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As FinancialInfo

            Return DataPortal.Fetch(Of FinancialInfo)(New SingleCriteria(Of FinancialInfo, Integer)(Id))

        End Function

        Public Shared Function CanAccess() As Boolean

            ' Access is checked against the principal using this type's full name as the object
            ' key.
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(FinancialInfo).FullName)

        End Function

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' Reads one stored procedure call into this object; all scalar fields come from the first
        ''' row of the first result set and the remaining sets follow in a fixed order.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FinancialInfo, Integer))

            ' Opens a Platform-type connection through the company connection manager; the nested
            ' Using blocks dispose reader, command and connection in reverse order.
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand

                    cm.CommandType = CommandType.StoredProcedure
                    ' Uses the extended command timeout from the core database settings instead of
                    ' the command default.
                    cm.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut
                    cm.CommandText = "[jc].[getJobFinancial]"
                    cm.Parameters.AddWithValue("@JobId", criteria.Value)
                    ' The processing date is the system date held by the user default manager's
                    ' CM, not the machine clock.
                    cm.Parameters.AddWithValue("@ProcessingDate", Common.UserDefaultManager.GetManager.CM.SystemDate)

                    Using dr As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)

                        With dr
                            ' An empty first result set means no job row, so the fetch throws
                            ' instead of returning an object with default values.
                            If Not dr.Read Then

                                Throw New Core.Exception.DoesNotExistException(GetType(Job))

                            End If

                            'load job properties.
                            LoadProperty(_IdProperty, .GetInteger("JobId"))
                            LoadProperty(_LabourMarkUpProperty, .GetDecimal("LabourMarkUp"))
                            LoadProperty(_MaterialMarkUpProperty, .GetDecimal("MaterialMarkUp"))
                            LoadProperty(_PurchaseMarkUpProperty, .GetDecimal("PurchaseMarkUp"))
                            LoadProperty(_SubContractMarkUpProperty, .GetDecimal("SubContractMarkUp"))
                            LoadProperty(_EquipmentMarkUpProperty, .GetDecimal("EquipmentMarkUp"))
                            LoadProperty(_ContractValueProperty, .GetDecimal("ContractValue"))
                            LoadProperty(_JobPostByMethodProperty, .GetString("JobPostByMethod"))
                            LoadProperty(_TaxDescriptionProperty, .GetString("TaxDescription"))

                            LoadProperty(_JobInvoicingMethodProperty, .GetString("JobInvoicingMethod"))
                            LoadProperty(_TaxCodeProperty, .GetString("TaxCode"))
                            LoadProperty(_TaxDescriptionProperty, .GetString("TaxDescription"))
                            LoadProperty(_TaxRateProperty, .GetDecimal("TaxRate"))

                            ' The four stop flags are read here and reduced to one text value; the
                            ' argument order differs from the order FormatCreditHold prints them.
                            LoadProperty(_CreditHoldProperty, FormatCreditHold(.GetBoolean("StopOrders"), .GetBoolean("StopInvoices"), .GetBoolean("StopEstimates"), .GetBoolean("StopCosts")))
                            LoadProperty(_HoldReasonProperty, .GetString("HoldReason"))

                            'policy
                            LoadProperty(_RetentionPolicyCodeProperty, .GetString("RetentionPolicyCode"))
                            LoadProperty(_RetentionPolicyDescriptionProperty, .GetString("RetentionPolicyDescription"))
                            LoadProperty(_RetentionToDateProperty, .GetDecimal("RetentionToDate"))
                            LoadProperty(_RetentionCommittedToDateProperty, .GetDecimal("RetentionCommittedToDate"))
                            LoadProperty(_RetentionInvoicedToDateProperty, .GetDecimal("RetentionInvoicedToDate"))
                            LoadProperty(_RetentionAmountToBeCommittedProperty, .GetDecimal("RetentionAmountToBeCommitted"))

                            ' Ceiling, ceiling type description and retention rate are skipped
                            ' together when CeilingTypeId is null, leaving them at their
                            ' registered defaults.
                            If Not .IsDBNull("CeilingTypeId") Then

                                LoadProperty(_CeilingTypeProperty, .GetEnum(Of Core.Enumerations.CeilingType)("CeilingTypeId"))

                                Select Case Me.CeilingType

                                    Case Core.Enumerations.CeilingType.None
                                        LoadProperty(_CeilingProperty, String.Empty)
                                    Case Core.Enumerations.CeilingType.Percentage
                                        ' A stored percentage ceiling of 10 becomes 0.1 and then
                                        ' 10.00% in a typical culture, matching how RetentionRate
                                        ' is formatted.
                                        LoadProperty(_CeilingProperty, String.Format("{0:P}", (.GetDecimal("Ceiling") / 100)))
                                    Case Core.Enumerations.CeilingType.Value
                                        ' A value ceiling is shown as currency using the number
                                        ' format of the user default manager's currency, not the
                                        ' thread culture.
                                        LoadProperty(_CeilingProperty, .GetDecimal("Ceiling").ToString("c", Common.UserDefaultManager.GetManager.CM.Currency.NumberFormat))
                                End Select

                                ' The description is the enum member name passed through the
                                ' ToFriendlyName string extension.
                                LoadProperty(_CeilingTypeDescriptionProperty, .GetEnum(Of Core.Enumerations.CeilingType)("CeilingTypeId").ToString.ToFriendlyName)
                                LoadProperty(_RetentionRateProperty, String.Format("{0:P}", (.GetDecimal("RetentionRate") / 100)))

                            End If

                            ' Each NextResult advances to the next result set; the sequence must
                            ' match the procedure's output order exactly or child lists would read
                            ' the wrong rows.
                            .NextResult()

                            ' FetchChild receives the reader already positioned on the second
                            ' result set and builds the list from its rows.
                            LoadProperty(_OutstandingsAsAtProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(dr))

                            .NextResult()

                            LoadProperty(_OutstandingsProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(dr))

                            .NextResult()

                            LoadProperty(_OutstandingOrdersProperty, DataPortal.FetchChild(Of OutstandingOrderInfoList)(dr))

                            .NextResult()

                            ' Only the first row is read; the amount is Debit minus Credit, so
                            ' Debit 250 and Credit 50 show as 200 in company currency format after
                            ' the reference and short date.
                            If dr.Read Then LoadProperty(_LastCostProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("Debit") - .GetDecimal("Credit")).ToString("c", Common.UserDefaultManager.GetManager.CM.Currency.NumberFormat)))

                            .NextResult()

                            ' Credit minus Debit is used here, so an invoice with Credit 300 and
                            ' Debit 0 shows as a positive 300 rather than a negative amount.
                            If dr.Read Then LoadProperty(_LastInvoiceProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("Credit") - .GetDecimal("Debit")).ToString("c", Common.UserDefaultManager.GetManager.CM.Currency.NumberFormat)))

                            .NextResult()

                            ' Aged balances are read last, from the seventh result set.
                            LoadProperty(_AgedBalancesProperty, DataPortal.FetchChild(Of AgedBalanceInfoList)(dr))

                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

#Region " Support Methods "

        ''' <summary>
        ''' Builds the hold text in a fixed order of Costs, Estimates, Orders, Invoices; for example
        ''' stopOrders and stopCosts set gives "Costs, Orders".
        ''' </summary>
        Private Function FormatCreditHold(ByVal stopOrders As Boolean, ByVal stopInvoices As Boolean, ByVal stopEstimates As Boolean, ByVal stopCosts As Boolean) As String

            Dim objStr As New Text.StringBuilder

            If stopCosts = True Then

                objStr.Append("Costs")

            End If

            If stopEstimates = True Then

                ' The separator is empty while nothing has been appended yet, so only entries
                ' after the first are prefixed with a comma and space.
                objStr.AppendFormat("{0}Estimates", IIf(String.IsNullOrEmpty(objStr.ToString), String.Empty, ", "))

            End If

            If stopOrders = True Then

                objStr.AppendFormat("{0}Orders", IIf(String.IsNullOrEmpty(objStr.ToString), String.Empty, ", "))

            End If

            If stopInvoices = True Then

                objStr.AppendFormat("{0}Invoices", IIf(String.IsNullOrEmpty(objStr.ToString), String.Empty, ", "))

            End If

            ' With all four flags false the builder is still empty, so "None" is returned instead
            ' of an empty string.
            If objStr.Length = 0 Then

                objStr.Append("None")

            End If

            Return objStr.ToString

        End Function

#End Region

#Region "Customer External Data Viewer"

        ''' <summary>
        ''' Per-instance cache of external viewer data keyed by viewer name, so each view is queried
        ''' at most once for this object.
        ''' </summary>
        Private _customViewData As Dictionary(Of String, DataSet) = New Dictionary(Of String, DataSet)

        ''' <summary>
        ''' On first request for a viewer name, fetches its DataSet for this job's Id and stores it;
        ''' later calls with the same name return the stored DataSet even if other fields of info
        ''' differ.
        ''' </summary>
        Public Function GetCustomViewData(info As Admin.ExternalDataViewerInfo) As DataSet Implements Platform.Enquiry.ICustomViewData.GetCustomViewData

            If Not _customViewData.ContainsKey(info.Name) Then

                _customViewData.Add(info.Name, Platform.Enquiry.CustomView.GetCustomViewData(info, Id))

            End If

            Return _customViewData.Item(info.Name)

        End Function

#End Region

    End Class

End Namespace
