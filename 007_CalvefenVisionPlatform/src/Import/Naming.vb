Imports K = Calvefen.Vision.Platform.Core.Data.Constants

Namespace Import

    ''' <summary>
    ''' Names of the routines, tables and columns the account import's scripts are built from,
    ''' taken from Core.Data.Constants.
    ''' </summary>
    Public NotInheritable Class Naming

        Private Sub New()
        End Sub

        Public NotInheritable Class SPNames
            Public Const ImportAccount As String = K.GL.STORED_PROCS.IMPORT_ACCOUNT.ROUTINE_NAME
            Public Const ValidateReconciliationLog As String = K.CORE.STORED_PROCS.VALIDATE_RECONCILIATION_LOG.ROUTINE_NAME
            Public Const MergeReconciliationLog As String = K.CORE.STORED_PROCS.MERGE_RECONCILIATION_LOG.ROUTINE_NAME
            Public Const ChangeLogMassUpdate As String = K.ADM.STORED_PROCS.CHANGE_LOG_MASS_UPDATE.ROUTINE_NAME
            Public Const UpdateCache As String = K.CORE.STORED_PROCS.UPDATE_CACHE.ROUTINE_NAME
        End Class

        Public NotInheritable Class FunctionNames
            Public Const AccountMask As String = K.GL.FUNCTIONS.ACCOUNT_MASK.ROUTINE_NAME
        End Class

        ''' <summary>
        ''' The process name the reconciliation log records an import under.
        ''' </summary>
        Public NotInheritable Class ProcessType
            Public Const VisionImport As String = "Vision"
        End Class

        ''' <summary>
        ''' Schema and table names passed on their own, as the change log takes them.
        ''' </summary>
        Public NotInheritable Class DBSchema
            Public Const GL As String = "'gl'"
        End Class

        Public NotInheritable Class TableNames
            Public Const Account As String = "'Account'"
        End Class

        Public NotInheritable Class Tables
            Public NotInheritable Class Account
                Public Const FullName As String = K.GL.TABLES.ACCOUNT.TABLE_NAME
            End Class
            Public NotInheritable Class AccountSettings
                Public Const FullName As String = K.GL.VIEWS.ACCOUNT_SETTINGS.VIEW_NAME
            End Class
            Public NotInheritable Class BankAccount
                Public Const FullName As String = K.GL.TABLES.BANK_ACCOUNT.TABLE_NAME
            End Class
            Public NotInheritable Class Segment
                Public Const FullName As String = K.GL.TABLES.SEGMENT.TABLE_NAME
            End Class
            Public NotInheritable Class SegmentLevel
                Public Const FullName As String = K.GL.TABLES.SEGMENT_LEVEL.TABLE_NAME
            End Class
        End Class

        Public NotInheritable Class FieldNames
            Public Const AccountId As String = "AccountId"
            Public Const SegmentCode As String = K.GL.TABLES.SEGMENT.FIELDS.SEGMENT_CODE
            Public Const SegmentLevelId As String = K.GL.TABLES.SEGMENT.FIELDS.SEGMENT_LEVEL_ID
        End Class

        Public NotInheritable Class ColumnNames
            Public Const SegmentId As String = K.GL.TABLES.SEGMENT.FIELDS.SEGMENT_ID
            Public Const SegmentCode As String = K.GL.TABLES.SEGMENT.FIELDS.SEGMENT_CODE
            Public Const SegmentSeparator As String = K.GL.TABLES.SEGMENT_LEVEL.FIELDS.SEGMENT_SEPARATOR
            Public Const SortOrder As String = K.GL.TABLES.SEGMENT_LEVEL.FIELDS.SORT_ORDER
        End Class

    End Class

End Namespace
