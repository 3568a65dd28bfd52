Imports System.ComponentModel.DataAnnotations.Schema
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

#Region " Manufacture Transaction Line "

    ''' <summary>
    ''' Generically represents a manufacture transaction line.
    ''' </summary>
    Partial Class ManufactureTransactionLine(Of T As ManufactureTransactionLine(Of T))
#Region " Properties "
        ''' <summary>
        ''' Must have these so can share commmon methods
        ''' </summary>
        <NotUndoable()>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(Function(c) c.Tracking)

#End Region

    End Class

#End Region

End Namespace
