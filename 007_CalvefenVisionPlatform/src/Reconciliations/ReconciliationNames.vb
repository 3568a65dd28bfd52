Imports K = Calvefen.Vision.Platform.Core.Data.Constants

Namespace Reconciliations

    ''' <summary>
    ''' Routines of the admin schema that the import scripts call.
    ''' </summary>
    Public NotInheritable Class AdminSchema
        Public Const ChangeLogMassUpdateProcedure As String = K.ADM.STORED_PROCS.CHANGE_LOG_MASS_UPDATE.ROUTINE_NAME
        Public Const UpdateCacheProcedure As String = K.CORE.STORED_PROCS.UPDATE_CACHE.ROUTINE_NAME
    End Class

    ''' <summary>
    ''' The reconciliation log routines of the core schema.
    ''' </summary>
    Public NotInheritable Class CoreSchema
        Public Const validateReconciliationLogProcedure As String = K.CORE.STORED_PROCS.VALIDATE_RECONCILIATION_LOG.ROUTINE_NAME
        Public Const mergeReconciliationLogProcedure As String = K.CORE.STORED_PROCS.MERGE_RECONCILIATION_LOG.ROUTINE_NAME
    End Class

    Public NotInheritable Class FixedAssetSchema
        Public Const FixedAssetImportProcedure As String = K.FA.STORED_PROCS.IMPORT_FIXED_ASSET.ROUTINE_NAME
        Public Const FixedAsset As String = K.FA.TABLES.FIXED_ASSET.TABLE_NAME
        Public Const Id As String = K.FA.TABLES.FIXED_ASSET.FIELDS.FIXED_ASSET_ID
    End Class

    ''' <summary>
    ''' The schema name the change log records a module's changes under.
    ''' </summary>
    Public NotInheritable Class ChangeLogModuleTypes
        Public Const FixedAssets As String = "'fa'"
    End Class

    ''' <summary>
    ''' The change log's type of change: U for an update.
    ''' </summary>
    Public NotInheritable Class UpdateAction
        Public Const U As String = "'U'"
    End Class

    ''' <summary>
    ''' The application key the reconciliation log is kept under.
    ''' </summary>
    Public NotInheritable Class ReconciliationTypes
        Public Const Vision453609U As String = "Vision453609U"
    End Class

    ''' <summary>
    ''' The cache keys refreshed after an import.
    ''' </summary>
    Public NotInheritable Class CacheTypes
        Public Const FixedAsset As String = "FixedAsset"
    End Class

End Namespace
