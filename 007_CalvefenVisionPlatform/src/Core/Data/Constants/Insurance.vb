' Adds the insurance policy table to FA.TABLES. Partial classes let this code contribute to the
' same nested class as the other table constants, so its file name and location do not change
' FA.TABLES.INSURANCE.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class INSURANCE
                Public Const TABLE_NAME As String = "[fa].[Insurance]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The policy's columns cover identity and text, type, remarks and notes,
                    ''' policy number and dates, premium, insured amount, replacement cost, a
                    ''' fair-market-value flag and the supplier, then audit fields and a record
                    ''' stamp.
                    ''' </summary>
                    Public Const INSURANCE_ID As String = "InsuranceId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const INSURANCE_TYPE_ID As String = "InsuranceTypeId"
                    Public Const REMARKS As String = "Remarks"
                    ''' <summary>
                    ''' Notes has no parameter in MERGE_INSURANCE and no column in the insurance
                    ''' view.
                    ''' </summary>
                    Public Const NOTES As String = "Notes"
                    Public Const POLICY_NUMBER As String = "PolicyNumber"
                    Public Const POLICY_START_DATE As String = "PolicyStartDate"
                    Public Const POLICY_EXPIRY_DATE As String = "PolicyExpiryDate"
                    Public Const ANNUAL_PREMIUM As String = "AnnualPremium"
                    Public Const INSURED_AMOUNT As String = "InsuredAmount"
                    Public Const REPLACEMENT_COST As String = "ReplacementCost"
                    Public Const INSURED_AT_FAIR_MARKET_VALUE As String = "InsuredAtFairMarketValue"
                    Public Const INSURANCE_SUPPLIER_ID As String = "InsuranceSupplierId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
