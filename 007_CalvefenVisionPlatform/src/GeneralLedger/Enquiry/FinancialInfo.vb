' Gives an account's period balances for a chosen financial year, and Year is the only editable
' value. Child_Fetch seeds the year from the user's default financial year and loads the balances.
' Changing Year clears the cached list through InvalidateData, so the Balances getter reloads it
' for the new year on the next read.
Imports Csla
Imports Calvefen.Vision.Platform.Utilities
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Enquiry

Namespace GeneralLedger.Enquiry

<Serializable()> _
Public Class FinancialInfo
    Inherits CalvefenGeneralBusinessBase(Of FinancialInfo)
    Implements IInvalidateViewData

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _YearProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Year)
    Public Property Year() As Int32
        Get
            Return GetProperty(_YearProperty)
        End Get
        Set(value As Int32)
            SetProperty(_YearProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BalancesProperty As PropertyInfo(Of BalanceInfoList) = RegisterProperty(Of BalanceInfoList)(Function(c) c.Balances)
    Public ReadOnly Property Balances() As BalanceInfoList
        Get
            ' Reloads when the field was never loaded or was cleared to Nothing, using the current
            ' Id and Year. For example, after Year changes to 7, the next read fetches this
            ' account's rows for year 7.
            If (Not FieldManager.FieldExists(_BalancesProperty)) OrElse ReadProperty(_BalancesProperty) Is Nothing Then
                LoadProperty(_BalancesProperty, BalanceInfoList.GetList(Id, Year))
            End If
            Return GetProperty(_BalancesProperty)
        End Get
    End Property

    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        ' Balances is cleared before the base raises PropertyChanged, so a listener that reads
        ' Balances in response to a Year change sees the new year's rows. Clearing Balances raises
        ' its own change, which does not match Year and so does not loop.
        If propertyName.Equals(_YearProperty.Name) Then
            InvalidateData()
        End If
        MyBase.OnPropertyChanged(propertyName)
    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
        'Required By Csla
    End Sub

    Friend Shared Function GetObject(accountId As Int32) As FinancialInfo
        Return DataPortal.FetchChild(Of FinancialInfo)(accountId)
    End Function

    Private Sub Child_Fetch(accountId As Int32)
        LoadProperty(_IdProperty, accountId)
        LoadProperty(_YearProperty, UserDefaultManager.GetManager.CM.FinancialYear)
        LoadProperty(_BalancesProperty, BalanceInfoList.GetList(Me.Id, Me.Year))
    End Sub

#End Region

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
        SetProperty(_BalancesProperty, Nothing)
    End Sub

End Class
End Namespace
