' Names a view that returns insurance policies with their type code and description, insurance
' supplier code and name, and a reminder count.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class INSURANCE_EXPANDED
                Public Const VIEW_NAME As String = "[fa].[InsuranceExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The leading columns follow the insurance table, except that Notes and
                    ''' RecordStamp are not listed, so these constants cannot read them from this
                    ''' view.
                    ''' </summary>
                    Public Const INSURANCE_ID As String = "InsuranceId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const REMARKS As String = "Remarks"
                    Public Const POLICY_NUMBER As String = "PolicyNumber"
                    Public Const POLICY_START_DATE As String = "PolicyStartDate"
                    Public Const POLICY_EXPIRY_DATE As String = "PolicyExpiryDate"
                    Public Const ANNUAL_PREMIUM As String = "AnnualPremium"
                    ''' <summary>
                    ''' InsuredAmount here is the policy's figure; the per-asset insured amount
                    ''' lives in the FixedAssetInsurance table under the same column name.
                    ''' </summary>
                    Public Const INSURED_AMOUNT As String = "InsuredAmount"
                    Public Const REPLACEMENT_COST As String = "ReplacementCost"
                    Public Const INSURED_AT_FAIR_MARKET_VALUE As String = "InsuredAtFairMarketValue"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const INSURANCE_TYPE_CODE As String = "InsuranceTypeCode"
                    Public Const INSURANCE_TYPE_DESCRIPTION As String = "InsuranceTypeDescription"
                    Public Const INSURANCE_SUPPLIER_CODE As String = "InsuranceSupplierCode"
                    Public Const INSURANCE_SUPPLIER_NAME As String = "InsuranceSupplierName"
                    ''' <summary>
                    ''' The type and supplier ids come after their joined texts, at the end of the
                    ''' list apart from ReminderCount.
                    ''' </summary>
                    Public Const INSURANCE_TYPE_ID As String = "InsuranceTypeId"
                    Public Const INSURANCE_SUPPLIER_ID As String = "InsuranceSupplierId"
                    ''' <summary>
                    ''' ReminderCount is not an insurance table column; the fixed asset view has one
                    ''' of the same name.
                    ''' </summary>
                    Public Const REMINDER_COUNT As String = "ReminderCount"
                End Class
            End Class
        End Class
    End Class
End Namespace
