' Names the insurance policy merge procedure and its eighteen parameters: identity and text
' fields, type, remarks, policy number and dates, annual premium, insured amount and replacement
' cost. The rest are a fair-market-value flag, the insurance supplier, then the audit values and
' application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_INSURANCE
                Public Const ROUTINE_NAME As String = "[fa].[mergeInsurance]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The Insurance table constants list a Notes column that has no parameter
                    ''' here, so notes are not passed through this routine.
                    ''' </summary>
                    Public Const INSURANCE_ID As String = "@InsuranceId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const INSURANCE_TYPE_ID As String = "@InsuranceTypeId"
                    Public Const REMARKS As String = "@Remarks"
                    Public Const POLICY_NUMBER As String = "@PolicyNumber"
                    Public Const POLICY_START_DATE As String = "@PolicyStartDate"
                    Public Const POLICY_EXPIRY_DATE As String = "@PolicyExpiryDate"
                    Public Const ANNUAL_PREMIUM As String = "@AnnualPremium"
                    Public Const INSURED_AMOUNT As String = "@InsuredAmount"
                    Public Const REPLACEMENT_COST As String = "@ReplacementCost"
                    Public Const INSURED_AT_FAIR_MARKET_VALUE As String = "@InsuredAtFairMarketValue"
                    Public Const INSURANCE_SUPPLIER_ID As String = "@InsuranceSupplierId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
