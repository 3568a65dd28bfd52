' Holds the string names that data-access code uses to reach objects in the [ba] database schema:
' one function, the stored procedures for tax years, periods, box assignments, totals and audits,
' and the tables with their column names. Each routine or table gets its own nested class whose
' ROUTINE_NAME or TABLE_NAME is a schema-qualified, bracket-delimited identifier, with a
' PARAMETERS or FIELDS class beside it. Parameter names carry the "@" prefix that T-SQL parameters
' use, while field names are bare column names, so one column can appear in both forms, as
' "@TaxPeriodId" and "TaxPeriodId". Nothing here holds state or runs code; every member is a
' Const.
Namespace Core.Data.Constants

    ''' <summary>
    ''' Only Const strings sit in this class and its nested classes, so callers reach them by full
    ''' path such as BA.STORED_PROCS.CLOSE_TAX_PERIOD.ROUTINE_NAME. Visual Basic copies a Const
    ''' value into each assembly that reads it when that assembly compiles, so a changed string here
    ''' reaches another assembly only after that assembly is rebuilt.
    ''' </summary>
    Public Class BA

        ''' <summary>
        ''' Database functions in the schema, kept apart from the stored procedures.
        ''' </summary>
        Public Class FUNCTIONS

            Public Class GET_DEFAULT_START_DATE

                ''' <summary>
                ''' Unlike the procedures below, this function has no PARAMETERS class.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[ba].[getDefaultStartDate]"

            End Class

        End Class

        ''' <summary>
        ''' Each nested class names one procedure, and its PARAMETERS strings must match that
        ''' procedure's declared parameter names exactly; the compiler cannot check them, so a
        ''' mismatch shows up only when the command runs against the database.
        ''' </summary>
        Public Class STORED_PROCS


#Region "Tax Period"

            ''' <summary>
            ''' Its five parameters line up with the TAX_AUDIT columns PeriodFrom, PeriodTo,
            ''' CreatedDate, UserName and FileData, with "@" added; TaxAuditId and RecordStamp have
            ''' no parameter.
            ''' </summary>
            Public Class ADD_TAX_AUDIT

                Public Const ROUTINE_NAME As String = "[ba].[addTaxAudit]"

                Public Class PARAMETERS

                    Public Const PERIOD_FROM As String = "@PeriodFrom"
                    Public Const PERIOD_TO As String = "@PeriodTo"
                    Public Const CREATED_DATE As String = "@CreatedDate"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const FILE_DATA As String = "@FileData"

                End Class

            End Class


            Public Class CLOSE_TAX_PERIOD

                Public Const ROUTINE_NAME As String = "[ba].[closeTaxPeriod]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                    Public Const USE_CASH_ACCOUNTING As String = "@UseCashAccounting"
                    Public Const SAVE_ONLY As String = "@SaveOnly"
                    Public Const POST_TAX_IDS As String = "@PostTaxIds"
                    Public Const POST_GL_IDS As String = "@PostGLIds"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class DELETE_TAX_BOX_ASSIGNMENT

                Public Const ROUTINE_NAME As String = "[ba].[deleteTaxBoxAssignment]"

                Public Class PARAMETERS

                    Public Const TAX_BOX_ASSIGNMENT_ID As String = "@TaxBoxAssignmentId"

                End Class

            End Class

            Public Class DELETE_TAX_PERIOD

                Public Const ROUTINE_NAME As String = "[ba].[deleteTaxPeriod]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"

                End Class

            End Class

            Public Class DELETE_TAX_YEAR

                Public Const ROUTINE_NAME As String = "[ba].[deleteTaxYear]"

                Public Class PARAMETERS

                    Public Const TAX_YEAR_ID As String = "@TaxYearId"

                End Class

            End Class

            Public Class GET_TAX_AUDIT

                Public Const ROUTINE_NAME As String = "[ba].[getTaxAudit]"

                Public Class PARAMETERS

                    Public Const PERIOD_FROM As String = "@PeriodFrom"
                    Public Const PERIOD_TO As String = "@PeriodTo"

                End Class

            End Class

            Public Class GET_TAX_BOX_ENQUIRY

                Public Const ROUTINE_NAME As String = "[ba].[getTaxBoxEnquiry]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"

                End Class

            End Class

            Public Class GET_TAX_PERIOD_CLOSE_DATA

                Public Const ROUTINE_NAME As String = "[ba].[getTaxPeriodCloseData]"

                Public Class PARAMETERS

                    Public Const USE_CASH_ACCOUNTING As String = "@UseCashAccounting"

                End Class

            End Class

            Public Class GET_TAX_PERIOD_TRANSACTIONS

                Public Const ROUTINE_NAME As String = "[ba].[getTaxPeriodTransactions]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "@TaxBoxId"

                End Class

            End Class

            Public Class GET_TAX_YEAR

                Public Const ROUTINE_NAME As String = "[ba].[getTaxYear]"

                Public Class PARAMETERS

                    Public Const TAX_YEAR_ID As String = "@TaxYearId"

                End Class

            End Class

            Public Class MERGE_TAX_BOX_ASSIGNMENT

                Public Const ROUTINE_NAME As String = "[ba].[mergeTaxBoxAssignment]"

                Public Class PARAMETERS

                    Public Const TAX_BOX_ASSIGNMENT_ID As String = "@TaxBoxAssignmentId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX_BOX_ID As String = "@TaxBoxId"
                    Public Const TAX_BOX_ASSIGNMENT_TYPE_ID As String = "@TaxBoxAssignmentTypeId"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_TAX_PERIOD

                Public Const ROUTINE_NAME As String = "[ba].[mergeTaxPeriod]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                    Public Const TAX_YEAR_ID As String = "@TaxYearId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PERIOD_NUMBER As String = "@PeriodNumber"
                    Public Const TAX As String = "@Tax"
                    Public Const PAYROLL As String = "@Payroll"
                    Public Const WITH_HOLDING As String = "@WithHolding"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_TAX_PERIOD_TOTALS

                Public Const ROUTINE_NAME As String = "[ba].[mergeTaxPeriodTotals]"

                Public Class PARAMETERS

                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "@TaxBoxId"
                    Public Const VALUE As String = "@Value"
                    Public Const CALCULATED_VALUE As String = "@CalculatedValue"

                End Class

            End Class

            Public Class MERGE_TAX_YEAR

                Public Const ROUTINE_NAME As String = "[ba].[mergeTaxYear]"

                Public Class PARAMETERS

                    Public Const TAX_YEAR_ID As String = "@TaxYearId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

#End Region

        End Class

        ''' <summary>
        ''' Column names here are bare, without brackets or schema, while each TABLE_NAME keeps the
        ''' [ba] schema and square brackets as written in T-SQL.
        ''' </summary>
        Public Class TABLES

#Region "Tax Period"

            Public Class TAX_AUDIT

                Public Const TABLE_NAME As String = "[ba].[TaxAudit]"

                Public Class FIELDS

                    Public Const TAX_AUDIT_ID As String = "TaxAuditId"
                    Public Const TAX_PERIOD_FROM As String = "PeriodFrom"
                    Public Const TAX_PERIOD_TO As String = "PeriodTo"
                    Public Const CREATED_DATE As String = "CreatedDate"
                    Public Const USER_NAME As String = "UserName"
                    Public Const FILE_DATA As String = "FileData"
                    ''' <summary>
                    ''' RecordStamp appears in TAX_AUDIT, TAX_BOX, TAX_BOX_ASSIGNMENT, TAX_PERIOD
                    ''' and TAX_YEAR, but no procedure in this file takes it as a parameter.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            Public Class TAX_BOX

                Public Const TABLE_NAME As String = "[ba].[TaxBox]"

                Public Class FIELDS

                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXPRESSION As String = "Expression"
                    Public Const IS_EDITABLE As String = "IsEditable"
                    Public Const IS_CALCULATABLE As String = "IsCalculatable"
                    Public Const IS_TAX As String = "IsTax"
                    Public Const IS_PAYROLL As String = "IsPayroll"
                    Public Const IS_WITH_HOLDING As String = "IsWithHolding"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' The columns from IsCalculationSheet down are listed after RecordStamp, so
                    ''' RecordStamp is not the last field in this class as it is in the other
                    ''' tables.
                    ''' </summary>
                    Public Const IS_CALCULATION_SHEET As String = "IsCalculationSheet"
                    Public Const TAX_CODE_ACTIVE As String = "TaxCodeActive"
                    Public Const ACCOUNT_ACTIVE As String = "AccountActive"
                    Public Const IS_COMPARABLE As String = "IsComparable"
                    Public Const SHOW_DECIMAL As String = "ShowDecimal"

                End Class

            End Class

            Public Class TAX_BOX_ASSIGNMENT

                Public Const TABLE_NAME As String = "[ba].[TaxBoxAssignment]"

                Public Class FIELDS

                    Public Const TAX_BOX_ASSIGNMENT_ID As String = "TaxBoxAssignmentId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    Public Const TAX_BOX_ASSIGNMENT_TYPE_ID As String = "TaxBoxAssignmentTypeId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Holds both the StartDate and EndDate columns and the three names Tax, Payroll and
            ''' WithHolding, which MERGE_TAX_PERIOD passes under the same names with "@" added.
            ''' </summary>
            Public Class TAX_PERIOD

                Public Const TABLE_NAME As String = "[ba].[TaxPeriod]"

                Public Class FIELDS

                    Public Const TAX_PERIOD_ID As String = "TaxPeriodId"
                    Public Const TAX_YEAR_ID As String = "TaxYearId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const PERIOD_NUMBER As String = "PeriodNumber"
                    Public Const START_DATE As String = "StartDate"
                    Public Const END_DATE As String = "EndDate"
                    Public Const TAX As String = "Tax"
                    Public Const PAYROLL As String = "Payroll"
                    Public Const WITH_HOLDING As String = "WithHolding"
                    Public Const IS_CLOSED As String = "IsClosed"
                    Public Const USED_CASH_ACCOUNTING As String = "UsedCashAccounting"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' The only table here without CreatedBy, LastModifiedBy or RecordStamp columns; it
            ''' lists just the period id, the box id and two values.
            ''' </summary>
            Public Class TAX_PERIOD_TOTALS

                Public Const TABLE_NAME As String = "[ba].[TaxPeriodTotals]"

                Public Class FIELDS

                    Public Const TAX_PERIOD_ID As String = "TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    Public Const VALUE As String = "Value"
                    Public Const CALCULATED_VALUE As String = "CalculatedValue"

                End Class

            End Class

            ''' <summary>
            ''' The smallest of the audited tables: only TaxYearId and Description besides the
            ''' created, modified and RecordStamp columns, and TaxYearId also appears as a column of
            ''' TAX_PERIOD.
            ''' </summary>
            Public Class TAX_YEAR

                Public Const TABLE_NAME As String = "[ba].[TaxYear]"

                Public Class FIELDS

                    Public Const TAX_YEAR_ID As String = "TaxYearId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

#End Region

        End Class

    End Class

End Namespace
