Namespace Core.Data.Constants

    ''' <summary>
    ''' Holds only names and no state: routine and table names in bracketed, schema-qualified form,
    ''' and the parameter and column names of the trn schema. Every value is a Const, so it is
    ''' copied into each calling assembly when that assembly is built. After changing a value here,
    ''' rebuild every project that uses it, or that project keeps sending the old name. Nothing
    ''' checks these strings against the database when the code is built, so a mismatch shows up
    ''' only when the command runs.
    ''' </summary>
    Public Class TRN

        ''' <summary>
        ''' SQL Server calls a function differently from a stored procedure, so these names are kept
        ''' apart from STORED_PROCS. Moving a name from one group to the other without changing how
        ''' it is invoked makes the call fail.
        ''' </summary>
        Public Class FUNCTIONS

            Public Class BATCH_POSTINGS
                ''' <summary>
                ''' The value already carries brackets and the trn schema, so it goes into command
                ''' text as it stands. Wrapping it in a second pair of brackets would make SQL
                ''' Server read it as a different identifier.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[trn].[BatchPostings]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Matches the BATCH_NO constant of each add routine letter for letter. Each
                    ''' class declares its own copy, so changing this one leaves the others as they
                    ''' were.
                    ''' </summary>
                    Public Const BATCH_NO As String = "@BatchNo"
                End Class
            End Class

            ''' <summary>
            ''' The second FUNCTIONS entry. Its two parameter names are the same pair that
            ''' MERGE_DOCUMENT_ARCHIVE takes, and that DocumentArchive and every Post table hold as
            ''' columns.
            ''' </summary>
            Public Class GET_AUDIT_NO
                ''' <summary>
                ''' Takes both the transaction type and the transaction id. An audit number is
                ''' looked up by that pair, never by the id alone, so both must be passed.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[trn].[getAuditNo]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    ''' <summary>
                    ''' Spelled exactly like the caller-supplied id on the add routines. The id
                    ''' given to addPostBK and the other add routines is therefore bound here under
                    ''' the same name, next to the type id.
                    ''' </summary>
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                End Class
            End Class

        End Class

        ''' <summary>
        ''' Each routine has its own PARAMETERS class even where the names repeat, so one routine's
        ''' signature can change without touching another. Values keep the @ prefix and must match
        ''' the routine's declared parameter name exactly; a misspelt name fails only when the call
        ''' is made.
        ''' </summary>
        Public Class STORED_PROCS

            ''' <summary>
            ''' With eight parameters this is the shortest add routine here. No table under TABLES
            ''' has a DiscountAmount column. The routine also has none of addPostTX's TaxCodeId,
            ''' SourceLineId, SourceLineNo or SourceTransactionTypeId.
            ''' </summary>
            Public Class ADD_DISCOUNT_TX
                Public Const ROUTINE_NAME As String = "[trn].[addDiscountTX]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' addDiscountTX takes no TransactionId, unlike addPostTX. A discount entry
                    ''' cannot be tied to a caller-chosen id through this routine.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' SourceId is the only link to another record that this routine takes. It has
                    ''' no AccountId, CustomerId or SupplierId parameter.
                    ''' </summary>
                    Public Const SOURCE_ID As String = "@SourceId"
                    ''' <summary>
                    ''' One amount stands for the whole discount. addPostTX, by contrast, splits a
                    ''' posting into ExclusiveAmount, TaxableAmount and TaxAmount.
                    ''' </summary>
                    Public Const DISCOUNT_AMOUNT As String = "@DiscountAmount"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    ''' <summary>
                    ''' BatchNo and SequenceNo travel together on every add routine, and every Post
                    ''' table has both as columns. A posting's place within its batch is therefore
                    ''' supplied by the caller.
                    ''' </summary>
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    ''' <summary>
                    ''' UserName and ApplicationKey end the parameter list of every add routine.
                    ''' Each Post table stores UserName, but no table in TABLES has an
                    ''' ApplicationKey column.
                    ''' </summary>
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Five of the six parameters share a name with a DocumentArchive column.
            ''' UpdateExisting has no column of that name, and the table's own DocumentArchiveId is
            ''' not passed at all.
            ''' </summary>
            Public Class MERGE_DOCUMENT_ARCHIVE
                Public Const ROUTINE_NAME As String = "[trn].[mergeDocumentArchive]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const FILE_DATA As String = "@FileData"
                    ''' <summary>
                    ''' UpdateExisting is passed together with the transaction type and id. Those
                    ''' two values identify the archive row the flag applies to.
                    ''' </summary>
                    Public Const UPDATE_EXISTING As String = "@UpdateExisting"
                    ''' <summary>
                    ''' TransactionDate follows the flag here but comes before ExportFormat in
                    ''' DocumentArchive. The two orders need not agree, because each constant is
                    ''' used only by its name.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                End Class
            End Class

            ''' <summary>
            ''' Among the add routines, only this one and addDiscountTX take no ExternalReference,
            ''' and PostBK has no ExternalReference column either. A bank entry names a
            ''' BankAccountId rather than an AccountId.
            ''' </summary>
            Public Class ADD_POST_BK

                Public Const ROUTINE_NAME As String = "[trn].[addPostBK]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    ''' <summary>
                    ''' ParentSourceId and ParentSourceTransactionTypeId come as a pair on seven
                    ''' routines: addPostBK, addPostCR, addPostDR, addPostJC, addPostJI, addPostSC
                    ''' and addPostSI. addPostCX, addPostFA, addPostGL, addPostIC and addPostTX take
                    ''' neither.
                    ''' </summary>
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' This is the only account identifier this routine takes. There is no
                    ''' AccountId parameter here, and PostBK has no AccountId column.
                    ''' </summary>
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const REFERENCE As String = "@Reference"
                    ''' <summary>
                    ''' GroupReference exists only on this routine and on PostBK; no other posting
                    ''' routine or table here has it.
                    ''' </summary>
                    Public Const GROUP_REFERENCE As String = "@GroupReference"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Debit and Credit are separate arguments on every add routine except
                    ''' addDiscountTX, addPostCX and addPostTX, which carry their amounts under
                    ''' other names.
                    ''' </summary>
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    ''' <summary>
                    ''' This is the only add routine that accepts a presented flag. The other
                    ''' reconciliation columns of PostBK are not set through it.
                    ''' </summary>
                    Public Const PRESENTED As String = "@Presented"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Every PostCR column except AuditNo, EntryTime and RecordStamp has a parameter of the
            ''' same name here, and ApplicationKey is the only parameter with no PostCR column. The
            ''' list matches addPostDR's, except that SupplierId stands where CustomerId does.
            ''' </summary>
            Public Class ADD_POST_CR

                Public Const ROUTINE_NAME As String = "[trn].[addPostCR]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    ''' <summary>
                    ''' AgingDate and TransactionDate are separate arguments, so one call can give
                    ''' them different values. Only addPostCR and addPostDR take an AgingDate, and
                    ''' only PostCR and PostDR store one.
                    ''' </summary>
                    Public Const AGING_DATE As String = "@AgingDate"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' SupplierId is the only party identifier on this routine. addPostDR takes
                    ''' CustomerId in the same place, and addPostTX is the one routine that takes
                    ''' both.
                    ''' </summary>
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' The home-currency figures, the foreign-currency figures and the exchange
                    ''' rate are all separate arguments. Nothing in these names ties one set to the
                    ''' other, so the caller must keep them consistent with the rate.
                    ''' </summary>
                    Public Const OUTSTANDING As String = "@Outstanding"
                    ''' <summary>
                    ''' ForeignDebit, ForeignCredit and ForeignOutstanding mirror Debit, Credit and
                    ''' Outstanding one for one, and PostCR stores all six side by side.
                    ''' </summary>
                    Public Const FOREIGN_DEBIT As String = "@ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "@ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "@ForeignOutstanding"
                    ''' <summary>
                    ''' CurrencyId here has the same spelling that
                    ''' getExchangeRateVariationTransactions takes. PostCR and PostDR are the only
                    ''' tables listed with a CurrencyId column.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    ''' <summary>
                    ''' ExchangeRate and the ExchangeRateIsFixed flag are passed in the same call,
                    ''' and both are stored as columns in PostCR and PostDR.
                    ''' </summary>
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    ''' <summary>
                    ''' These are set when the creditor entry is added. updatePostCRGainLoss also
                    ''' writes the same two values for existing transactions.
                    ''' </summary>
                    Public Const UN_REALISED_GAIN As String = "@UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "@UnRealisedLoss"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' PostCX has its own PostCXId column in addition to TransactionId, but addPostCX takes
            ''' only TransactionId. The PostCXId value therefore never comes from this routine's
            ''' caller.
            ''' </summary>
            Public Class ADD_POST_CX

                Public Const ROUTINE_NAME As String = "[trn].[addPostCX]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const SOURCE_ID As String = "@SourceId"
                    ''' <summary>
                    ''' SourceLineId and SourceLineNo are two separate arguments. Only addPostCX and
                    ''' addPostTX take them, and only PostCX and PostTX have those columns.
                    ''' </summary>
                    Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                    Public Const SOURCE_LINE_NO As String = "@SourceLineNo"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    ''' <summary>
                    ''' Both a source transaction type and a transaction type are passed. They are
                    ''' separate arguments of the same kind, so swapping them still runs but records
                    ''' the wrong types.
                    ''' </summary>
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' The parameter list is addPostCR's with CustomerId in place of SupplierId. The same
            ''' rule holds for its table: every PostDR column except AuditNo, EntryTime and
            ''' RecordStamp has a parameter of the same name.
            ''' </summary>
            Public Class ADD_POST_DR
                Public Const ROUTINE_NAME As String = "[trn].[addPostDR]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const AGING_DATE As String = "@AgingDate"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' CustomerId is also taken by addPostJI, addPostSI and addPostTX. The same
                    ''' spelling thus reaches four routines through four separately declared
                    ''' constants.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' As on addPostCR, the home-currency figures, the foreign-currency figures and
                    ''' the exchange rate are passed separately. The caller must keep them
                    ''' consistent.
                    ''' </summary>
                    Public Const OUTSTANDING As String = "@Outstanding"
                    Public Const FOREIGN_DEBIT As String = "@ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "@ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "@ForeignOutstanding"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    ''' <summary>
                    ''' These are set when the debtor entry is added. updatePostDRGainLoss also
                    ''' writes the same two values for existing transactions.
                    ''' </summary>
                    Public Const UN_REALISED_GAIN As String = "@UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "@UnRealisedLoss"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Every PostFA column other than AuditNo, EntryTime and RecordStamp has a parameter of
            ''' the same name. This routine takes no ParentSourceId pair, and PostFA has no parent
            ''' source columns.
            ''' </summary>
            Public Class ADD_POST_FA
                Public Const ROUTINE_NAME As String = "[trn].[addPostFA]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' FixedAssetId, DepreciationBookId and FixedAssetPostingMethodId occur only on
                    ''' addPostFA and PostFA.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    ''' <summary>
                    ''' Each fixed-asset posting names both a depreciation book and a posting
                    ''' method.
                    ''' </summary>
                    Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "@FixedAssetPostingMethodId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' SourceId comes after the amounts here, while most other classes list it near
                    ''' the top. Each constant is addressed by name, so its place in the class
                    ''' changes nothing.
                    ''' </summary>
                    Public const SOURCE_ID As String = "@SourceId"
                    Public const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' The only add routine with no SourceId, and PostGL has no SourceId column either. It
            ''' is also the only add routine that takes a ProjectId.
            ''' </summary>
            Public Class ADD_POST_GL

                Public Const ROUTINE_NAME As String = "[trn].[addPostGL]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' Apart from ProjectId, AccountId is the only identifier this routine takes.
                    ''' addPostJC, addPostSC and addPostTX also take an AccountId, each under its
                    ''' own constant.
                    ''' </summary>
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Every PostIC column except AuditNo, EntryTime and RecordStamp has a same-named
            ''' parameter. This is the only routine with a LocationId, and it takes MaterialId and
            ''' ProductId as two separate arguments.
            ''' </summary>
            Public Class ADD_POST_IC
                Public Const ROUTINE_NAME As String = "[trn].[addPostIC]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const MATERIAL_ID As String = "@MaterialId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' Stock values and quantities are passed separately from the debit and credit
                    ''' amounts, so one inventory posting sets both kinds.
                    ''' </summary>
                    Public Const DEBIT_STOCK As String = "@DebitStock"
                    Public Const CREDIT_STOCK As String = "@CreditStock"
                    ''' <summary>
                    ''' QuantityIn and QuantityOut are two separate arguments, not one signed
                    ''' figure. addPostJC and addPostSC each take a single Quantity instead.
                    ''' </summary>
                    Public Const QUANTITY_IN As String = "@QuantityIn"
                    Public Const QUANTITY_OUT As String = "@QuantityOut"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' With 29 names, this is the longest parameter list in the file. ApplicationKey is its
            ''' only parameter with no same-named PostJC column.
            ''' </summary>
            Public Class ADD_POST_JC

                Public Const ROUTINE_NAME As String = "[trn].[addPostJC]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' Job postings carry an estimated charge, a quantity and an outstanding figure
                    ''' alongside debit and credit. Each is a separate argument.
                    ''' </summary>
                    Public Const ESTIMATED_CHARGE As String = "@EstimatedCharge"
                    Public Const QUANTITY As String = "@Quantity"
                    ''' <summary>
                    ''' Outstanding is also taken by addPostCR, addPostDR and addPostSC. Only the
                    ''' creditor and debtor routines pair it with a ForeignOutstanding.
                    ''' </summary>
                    Public Const OUTSTANDING As String = "@Outstanding"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const STAFF_ID As String = "@StaffId"
                    ''' <summary>
                    ''' CostCentreId, StageId and CostCategoryId appear only on addPostJC and
                    ''' PostJC. addPostSC, whose list is otherwise close to this one, has none of
                    ''' them.
                    ''' </summary>
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    ''' <summary>
                    ''' LabourRateId comes before LabourTypeId here and after it on addPostSC. Each
                    ''' is used by name, so the order has no effect.
                    ''' </summary>
                    Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                    Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                    ''' <summary>
                    ''' JobLineTypeId is taken by this routine alone, and PostJC is the only table
                    ''' with that column.
                    ''' </summary>
                    Public Const JOB_LINE_TYPE_ID As String = "@JobLineTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Shares its shape with addPostSI: both take Cost and CustomerId beside Debit and
            ''' Credit. This routine adds JobId and the retention pair, where addPostSI has
            ''' ServiceRequestId and MeterBillingLineId.
            ''' </summary>
            Public Class ADD_POST_JI

                Public Const ROUTINE_NAME As String = "[trn].[addPostJI]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' Only addPostJI and addPostSI take Cost, and only PostJI and PostSI have a
                    ''' Cost column. It is a separate argument from Debit and Credit.
                    ''' </summary>
                    Public Const COST As String = "@Cost"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    ''' <summary>
                    ''' The retention amount and its tax code are passed as a pair on the same call.
                    ''' </summary>
                    Public Const RETENTION_AMOUNT As String = "@RetentionAmount"
                    ''' <summary>
                    ''' Apart from addPostTX's TaxCodeId, this is the only tax code parameter here.
                    ''' PostJI stores both retention values as columns.
                    ''' </summary>
                    Public Const RETENTION_TAX_CODE_ID As String = "@RetentionTaxCodeId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class ADD_POST_TX
                Public Const ROUTINE_NAME As String = "[trn].[addPostTX]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    ''' <summary>
                    ''' No other routine in this file takes both CustomerId and SupplierId. PostTX
                    ''' and PostCX each carry both columns.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    ''' <summary>
                    ''' As on addPostCX, the source transaction type and the transaction type are
                    ''' separate arguments. Swapping them raises no error.
                    ''' </summary>
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                    Public Const SOURCE_LINE_NO As String = "@SourceLineNo"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' ExclusiveAmount, TaxableAmount and TaxAmount are three independent
                    ''' arguments. Nothing in these names derives one from another, so the caller
                    ''' supplies all three.
                    ''' </summary>
                    Public Const EXCLUSIVE_AMOUNT As String = "@ExclusiveAmount"
                    Public Const TAXABLE_AMOUNT As String = "@TaxableAmount"
                    Public Const TAX_AMOUNT As String = "@TaxAmount"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' The list follows addPostJC, with ServiceRequestId in place of JobId and without
            ''' CostCentreId, StageId, CostCategoryId or JobLineTypeId. Apart from the columns noted
            ''' on PostBK and PostSC, every PostSC column has a same-named parameter.
            ''' </summary>
            Public Class ADD_POST_SC

                Public Const ROUTINE_NAME As String = "[trn].[addPostSC]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' Only addPostSC and addPostSI take ServiceRequestId, and only PostSC and
                    ''' PostSI hold it.
                    ''' </summary>
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' Service postings carry an estimated charge, a quantity and an outstanding
                    ''' figure alongside debit and credit, like job postings.
                    ''' </summary>
                    Public Const ESTIMATED_CHARGE As String = "@EstimatedCharge"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const OUTSTANDING As String = "@Outstanding"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const STAFF_ID As String = "@StaffId"
                    Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                    Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class ADD_POST_SI

                Public Const ROUTINE_NAME As String = "[trn].[addPostSI]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const COST As String = "@Cost"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Takes no UserName, no ApplicationKey and nothing else beside the date and the
            ''' currency.
            ''' </summary>
            Public Class GET_EXCHANGE_RATE_VARIATION_TRANSACTIONS
                Public Const ROUTINE_NAME As String = "[trn].[getExchangeRateVariationTransactions]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Filters by both a date and a currency, so both must be supplied.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                End Class
            End Class

            ''' <summary>
            ''' The only routine here that takes a date range. Every other date parameter is a
            ''' single TransactionDate or AgingDate.
            ''' </summary>
            Public Class GET_TRANSACTION_FINANCIAL_EXPORT

                Public Const ROUTINE_NAME As String = "[trn].[getTransactionFinancialExport]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Both ends of the range are passed. Whether each end is included is decided
                    ''' by the routine, not here.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_TRANSACTION_FINDER

                Public Const ROUTINE_NAME As String = "[trn].[getTransactionFinder]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID as String = "@AccountId"
                    Public Const TRANSACTION_DATE as String = "@TransactionDate"
                    Public Const TRANSACTION_TYPE as String = "@TransactionType"
                    ''' <summary>
                    ''' TransactionStatus and Users have no counterpart among the other routines or
                    ''' among any table's columns here. Users is plural, while every other
                    ''' user-related name is UserName or UserId.
                    ''' </summary>
                    Public Const TRANSACTION_STATUS as String = "@TransactionStatus"
                    Public Const SOURCE_TRANSACTION_TYPE as String = "@SourceTransactionType"
                    Public Const USERS as String = "@Users"
                    ''' <summary>
                    ''' AccountId2 is a separate argument from AccountId. Binding a value to the
                    ''' wrong one of the two raises no error.
                    ''' </summary>
                    Public Const ACCOUNT_ID2 as String = "@AccountId2"

                End Class
            End Class

            ''' <summary>
            ''' Its one parameter has the same name as the first parameter of updatePostCRGainLoss.
            ''' Each routine still declares its own constant for it.
            ''' </summary>
            Public Class LOCK_CREDITOR_TRANSACTION_PROCESSING
                Public Const ROUTINE_NAME As String = "[trn].[lockCreditorTransactionProcessing]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only the set of transactions is passed. Unlike the posting routines, there
                    ''' is no user name or application key.
                    ''' </summary>
                    Public Const TRANSACTIONS As String = "@Transactions"
                End Class
            End Class

            Public Class LOCK_DEBTOR_TRANSACTION_PROCESSING
                Public Const ROUTINE_NAME As String = "[trn].[lockDebtorTransactionProcessing]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only the set of transactions is passed, with no user name or application
                    ''' key, matching the creditor lock routine.
                    ''' </summary>
                    Public Const TRANSACTIONS As String = "@Transactions"
                End Class
            End Class

            Public Class UPDATE_POST_CR_GAIN_LOSS
                Public Const ROUTINE_NAME As String = "[trn].[updatePostCRGainLoss]"

                Public Class PARAMETERS
                    Public Const TRANSACTIONS As String = "@Transactions"
                    ''' <summary>
                    ''' The two gain/loss update routines are the only routines outside the add
                    ''' group that take UserName. Both history tables store a UserName column.
                    ''' </summary>
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' Same three parameter names as updatePostCRGainLoss. Only ROUTINE_NAME differs
            ''' between the two classes.
            ''' </summary>
            Public Class UPDATE_POST_DR_GAIN_LOSS
                Public Const ROUTINE_NAME As String = "[trn].[updatePostDRGainLoss]"

                Public Class PARAMETERS
                    Public Const TRANSACTIONS As String = "@Transactions"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

        End Class

        ''' <summary>
        ''' Column names carry no brackets and no @, so they must equal the column names a query
        ''' returns. TABLE_NAME keeps the bracketed form for use in command text. Changing a column
        ''' constant does not rename the column; the database and this value have to change
        ''' together.
        ''' </summary>
        Public Class TABLES

            Public Class DEFAULTS
                ''' <summary>
                ''' Defaults are stored per user and transaction type as option key and value pairs.
                ''' </summary>
                Public Const TABLE_NAME As String = "[trn].[Defaults]"

                Public Class FIELDS
                    ''' <summary>
                    ''' UserId appears only on this table. Every Post table and both gain/loss
                    ''' history tables record UserName instead, so the two are different columns.
                    ''' </summary>
                    Public Const USER_ID As String = "UserId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    ''' <summary>
                    ''' RecordStamp is on every table listed here except DocumentArchive.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' The only table here without RecordStamp, and it has no UserName or EntryTime column
            ''' either.
            ''' </summary>
            Public Class DOCUMENT_ARCHIVE

                Public Const TABLE_NAME As String = "[trn].[DocumentArchive]"

                Public Class FIELDS
                    Public Const DOCUMENT_ARCHIVE_ID As String = "DocumentArchiveId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const FILE_DATA As String = "FileData"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    ''' <summary>
                    ''' ExportFormat has no parameter on mergeDocumentArchive, so a caller of that
                    ''' routine cannot set it.
                    ''' </summary>
                    Public Const EXPORT_FORMAT As String = "ExportFormat"
                End Class
            End Class

            ''' <summary>
            ''' The only Post table with a BankAccountId, a GroupReference or any of the presented
            ''' and reconciliation columns.
            ''' </summary>
            Public Class POST_BK

                Public Const TABLE_NAME As String = "[trn].[PostBK]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const GROUP_REFERENCE As String = "GroupReference"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    ''' <summary>
                    ''' AuditNo, EntryTime and RecordStamp have no matching parameter on addPostBK,
                    ''' so their values never come from the caller of that routine. The same holds
                    ''' for these three columns on every Post table below and its add routine.
                    ''' </summary>
                    Public Const AUDIT_NO As String = "AuditNo"
                    ''' <summary>
                    ''' TempPresented, IncludeInBR and BankReconciliationId have no parameter on
                    ''' addPostBK. Of the presented-related columns, only Presented can be set when
                    ''' the bank entry is added.
                    ''' </summary>
                    Public Const TEMP_PRESENTED As String = "TempPresented"
                    Public Const PRESENTED As String = "Presented"
                    Public Const INCLUDE_IN_BR As String = "IncludeInBR"
                    Public Const BANK_RECONCILIATION_ID As String = "BankReconciliationId"
                    ''' <summary>
                    ''' Of UserName, EntryTime and RecordStamp, only UserName has a parameter on
                    ''' addPostBK, so only its value comes from the caller.
                    ''' </summary>
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Same column list as PostDR, with SupplierId where PostDR has CustomerId. AgingDate
            ''' is listed after the gain and loss columns here but before TransactionDate on
            ''' addPostCR. Only the names matter, so that order has no effect.
            ''' </summary>
            Public Class POST_CR
                Public Const TABLE_NAME As String = "[trn].[PostCR]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "ForeignOutstanding"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const AGING_DATE As String = "AgingDate"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Unlike PostCR, this table has no TransactionTypeId or AuditNo. Its OnCreate column
            ''' matches no parameter of any routine in this file.
            ''' </summary>
            Public Class POST_CR_GAIN_LOSS_HISTORY
                Public Const TABLE_NAME As String = "[trn].[PostCRGainLossHistory]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Carries the same UnRealisedGain and UnRealisedLoss columns as PostCR, with
                    ''' its own id column and a TransactionId linking each row to a creditor
                    ''' transaction.
                    ''' </summary>
                    Public Const POST_CR_GAIN_LOSS_HISTORY_ID As String = "PostCRGainLossHistoryId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const ON_CREATE As String = "OnCreate"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Its columns are PostTX's plus PostCXId. Among the other Post tables, none has an id
            ''' column of its own besides TransactionId.
            ''' </summary>
            Public Class POST_CX

                Public Const TABLE_NAME As String = "[trn].[PostCX]"

                Public Class FIELDS
                    Public Const POST_CX_ID As String = "PostCXId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    ''' <summary>
                    ''' PostCX has CustomerId, SupplierId, AccountId and TaxCodeId columns, but
                    ''' addPostCX takes none of them. addPostTX takes all four for PostTX, so the
                    ''' two routines are not interchangeable.
                    ''' </summary>
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const SOURCE_LINE_ID As String = "SourceLineId"
                    Public Const SOURCE_LINE_NO As String = "SourceLineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXCLUSIVE_AMOUNT As String = "ExclusiveAmount"
                    Public Const TAXABLE_AMOUNT As String = "TaxableAmount"
                    Public Const TAX_AMOUNT As String = "TaxAmount"
                    ''' <summary>
                    ''' InclusiveAmount, TaxPeriodId, TaxBoxId and TaxPeriodAmount have no parameter
                    ''' on addPostCX, so a caller of that routine cannot set them.
                    ''' </summary>
                    Public Const INCLUSIVE_AMOUNT As String = "InclusiveAmount"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    ''' <summary>
                    ''' TaxPeriodId, TaxBoxId and TaxPeriodAmount appear on PostCX and PostTX.
                    ''' PostGL has the first two, with TaxPeriodClosed in place of TaxPeriodAmount.
                    ''' </summary>
                    Public Const TAX_PERIOD_ID As String = "TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    Public Const TAX_PERIOD_AMOUNT As String = "TaxPeriodAmount"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Mirrors PostCR column for column, with CustomerId where PostCR has SupplierId. A
            ''' query written against one differs from the other only in that column and in
            ''' TABLE_NAME.
            ''' </summary>
            Public Class POST_DR
                Public Const TABLE_NAME As String = "[trn].[PostDR]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "ForeignOutstanding"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const AGING_DATE As String = "AgingDate"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Same nine columns as the creditor history table, with PostDRGainLossHistoryId as its
            ''' own id.
            ''' </summary>
            Public Class POST_DR_GAIN_LOSS_HISTORY
                Public Const TABLE_NAME As String = "[trn].[PostDRGainLossHistory]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Carries the same UnRealisedGain and UnRealisedLoss columns as PostDR, with
                    ''' its own id column and a TransactionId linking each row to a debtor
                    ''' transaction.
                    ''' </summary>
                    Public Const POST_DR_GAIN_LOSS_HISTORY_ID As String = "PostDRGainLossHistoryId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const ON_CREATE As String = "OnCreate"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' ObjectId and ObjectType occur on no other table here, and PostGL has no SourceId
            ''' column.
            ''' </summary>
            Public Class POST_GL
                Public Const TABLE_NAME As String = "[trn].[PostGL]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const TAX_PERIOD_ID As String = "TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    ''' <summary>
                    ''' TaxPeriodId, TaxBoxId and TaxPeriodClosed have no parameter on addPostGL, so
                    ''' a general-ledger posting made through that routine cannot set them.
                    ''' </summary>
                    Public Const TAX_PERIOD_CLOSED As String = "TaxPeriodClosed"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' ObjectId and ObjectType have no parameter on addPostGL either.
                    ''' </summary>
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE As String = "ObjectType"
                End Class
            End Class

            ''' <summary>
            ''' The only table with stock value and quantity columns. DebitStock and CreditStock sit
            ''' beside Debit and Credit as separate columns.
            ''' </summary>
            Public Class POST_IC
                Public Const TABLE_NAME As String = "[trn].[PostIC]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const MATERIAL_ID As String = "MaterialId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const DEBIT_STOCK As String = "DebitStock"
                    Public Const CREDIT_STOCK As String = "CreditStock"
                    Public Const QUANTITY_IN As String = "QuantityIn"
                    Public Const QUANTITY_OUT As String = "QuantityOut"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' With 34 columns, this is the widest table listed. It is also the only one holding
            ''' CostCentreId, StageId, CostCategoryId and JobLineTypeId.
            ''' </summary>
            Public Class POST_JC
                Public Const TABLE_NAME As String = "[trn].[PostJC]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const JOB_LINE_TYPE_ID As String = "JobLineTypeId"
                    Public Const JOB_ID As String = "JobId"
                    ''' <summary>
                    ''' ProjectId, JobEstimateLineId and IsActualCost have no parameter on
                    ''' addPostJC. Only JobId is passed for the job.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const JOB_ESTIMATE_LINE_ID As String = "JobEstimateLineId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTUAL_COST As String = "IsActualCost"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const STAFF_ID As String = "StaffId"
                    Public Const LABOUR_RATE_ID As String = "LabourRateId"
                    Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Its columns match addPostJI's parameters one for one, apart from ProjectId, AuditNo,
            ''' EntryTime and RecordStamp.
            ''' </summary>
            Public Class POST_JI
                Public Const TABLE_NAME As String = "[trn].[PostJI]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const JOB_ID As String = "JobId"
                    ''' <summary>
                    ''' ProjectId has no parameter on addPostJI; the routine takes only JobId.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const COST As String = "Cost"
                    ''' <summary>
                    ''' RetentionAmount and RetentionTaxCodeId appear on this table alone.
                    ''' </summary>
                    Public Const RETENTION_AMOUNT As String = "RetentionAmount"
                    Public Const RETENTION_TAX_CODE_ID As String = "RetentionTaxCodeId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Same columns as PostCX without PostCXId, so it has no id column of its own apart
            ''' from TransactionId.
            ''' </summary>
            Public Class POST_TX
                Public Const TABLE_NAME As String = "[trn].[PostTX]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const SOURCE_LINE_ID As String = "SourceLineId"
                    Public Const SOURCE_LINE_NO As String = "SourceLineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXCLUSIVE_AMOUNT As String = "ExclusiveAmount"
                    Public Const TAXABLE_AMOUNT As String = "TaxableAmount"
                    Public Const TAX_AMOUNT As String = "TaxAmount"
                    ''' <summary>
                    ''' InclusiveAmount, TaxPeriodId, TaxBoxId and TaxPeriodAmount have no parameter
                    ''' on addPostTX. The caller passes only the exclusive, taxable and tax amounts.
                    ''' </summary>
                    Public Const INCLUSIVE_AMOUNT As String = "InclusiveAmount"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const TAX_PERIOD_ID As String = "TaxPeriodId"
                    Public Const TAX_BOX_ID As String = "TaxBoxId"
                    Public Const TAX_PERIOD_AMOUNT As String = "TaxPeriodAmount"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' The only table with the fixed-asset, depreciation-book and posting-method columns.
            ''' Like PostCX and PostTX, it has no parent source columns.
            ''' </summary>
            Public Class POST_FA
                Public Const TABLE_NAME As String = "[trn].[PostFA]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public const FIXED_ASSET_ID as String = "FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "FixedAssetPostingMethodId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    public Const SOURCE_ID as String = "SourceId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Lists TransactionTypeId before TransactionDate, the reverse of most tables here.
            ''' These constants hold names only, not column positions.
            ''' </summary>
            Public Class POST_SC
                Public Const TABLE_NAME As String = "[trn].[PostSC]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const STAFF_ID As String = "StaffId"
                    Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                    Public Const LABOUR_RATE_ID As String = "LabourRateId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    ''' <summary>
                    ''' This column has no parameter on addPostSC, so a caller of that routine never
                    ''' sets it.
                    ''' </summary>
                    Public Const VISIPAY_UPDATED As String = "VisipayUpdated"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Holds ServiceRequestId and CustomerId but no MeterBillingLineId, even though
            ''' addPostSI takes a parameter of that name.
            ''' </summary>
            Public Class POST_SI

                Public Const TABLE_NAME As String = "[trn].[PostSI]"

                Public Class FIELDS
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const COST As String = "Cost"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

        End Class

    End Class

End Namespace
