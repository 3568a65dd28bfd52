' Holds one read-only row of an account's yearly figures: a period identifier, its description,
' the movement and the budget. BalanceInfoList creates one object for each row of its reader
' through GetObject, which goes through the CSLA child data portal to Child_Fetch. The reader must
' already be positioned on a row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace GeneralLedger.Enquiry

<Serializable()> _
Public Class BalanceInfo
    Inherits CalvefenReadOnlyBase(Of BalanceInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Returns the identifier loaded from the PeriodId column, so rows for different periods of the
    ''' same account differ here. ReadProperty skips the per-property authorization check that the
    ''' other getters make through GetProperty.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) CType(c.Id, Object))

    Public ReadOnly Property PeriodDescription() As String
        Get
            Return GetProperty(_PeriodDescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _PeriodDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) CType(c.PeriodDescription, Object))

    Public ReadOnly Property Movement() As Decimal
        Get
            Return GetProperty(_MovementProperty)
        End Get
    End Property
    Private Shared ReadOnly _MovementProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) CType(c.Movement, Object))

    Public ReadOnly Property Budget() As Decimal
        Get
            Return GetProperty(_BudgetProperty)
        End Get
    End Property
    Private Shared ReadOnly _BudgetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) CType(c.Budget, Object))


#End Region

#Region " Factory Methods "

    Private Sub New()
        'Required By Csla
    End Sub

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As BalanceInfo
        Return DataPortal.FetchChild(Of BalanceInfo)(dr)
    End Function

    ''' <summary>
    ''' Reads the four columns by name from the current row without advancing the reader, because
    ''' the caller's loop owns Read and the reader's lifetime.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("PeriodId"))
            LoadProperty(_PeriodDescriptionProperty, .GetString("PeriodDescription"))
            LoadProperty(_MovementProperty, .GetDecimal("Movement"))
            LoadProperty(_BudgetProperty, .GetDecimal("Budget"))
        End With
    End Sub

#End Region

End Class
End Namespace
