Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Core.Transaction

    ''' <summary>
    ''' Container that holds the foreign exchange specific information for a transaction.
    ''' </summary>
    ''' <remarks>
    ''' Designed to be used in the job transaction. Partially formed container 
    ''' used for data entry with a component.
    ''' </remarks>
    <Serializable()>
  Public NotInheritable Class ForeignExchange
    Inherits BusinessBase(Of ForeignExchange)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Foreign exchange rate.
    ''' </summary>
    Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
    ''' <summary>
    ''' Foreign exchange rate.
    ''' </summary>
    <Range(0.00000001, 99999.99)> _
    Public Property ExchangeRate() As Decimal
      Get
        Return GetProperty(_ExchangeRateProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ExchangeRateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Indicates if the exchange rate is fixed.
    ''' </summary>
    Private Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
    ''' <summary>
    ''' Indicates if the exchange rate is fixed.
    ''' </summary>
    Public Property ExchangeRateIsFixed() As Boolean
      Get
        Return GetProperty(_ExchangeRateIsFixedProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ExchangeRateIsFixedProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Currency details used for the transaction.
    ''' </summary>
    Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
    ''' <summary>
    ''' Currency details used for the transaction.
    ''' </summary>
    Public ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
      Get
        Return GetProperty(_CurrencyDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Direction of the exchange rate.
    ''' </summary>
    Private Shared ReadOnly _CurrencyDetailsInvertedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CurrencyDetailsInverted)
    ''' <summary>
    ''' Direction of the exchange rate.
    ''' </summary>
    Public ReadOnly Property CurrencyDetailsInverted() As Boolean
      Get
        Return GetProperty(_CurrencyDetailsInvertedProperty)
      End Get
    End Property

    Public Overrides ReadOnly Property IsSavable() As Boolean
      Get
        Return False
      End Get
    End Property

    Private _canWriteExchangeRateIsFixed As Boolean = True
    Private _canWriteExchangeRate As Boolean = True

    ''' <summary>
    ''' Ensures read-only state that inherits from the parent based on object availablity.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If _ExchangeRateIsFixedProperty.Name = propertyName Then
        Return _canWriteExchangeRateIsFixed
      ElseIf _ExchangeRateProperty.Name = propertyName Then
        Return _canWriteExchangeRate
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

#End Region

#Region " Common Factories "

    Friend Shared Function GetObject(ByVal transaction As IForeignExchange) As ForeignExchange
      Return DataPortal.Create(Of ForeignExchange)(New SingleCriteria(Of ForeignExchange, IForeignExchange)(transaction))
    End Function

    Private Sub New()
      'Force creational pattern
    End Sub

#End Region

#Region " Data Access "

    Private Shadows Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of ForeignExchange, IForeignExchange))
      If TypeOf criteria.Value Is Csla.Core.BusinessBase Then
        _canWriteExchangeRateIsFixed = CType(criteria.Value, Csla.Core.BusinessBase).CanWriteProperty(_ExchangeRateIsFixedProperty.Name)
        _canWriteExchangeRate = CType(criteria.Value, Csla.Core.BusinessBase).CanWriteProperty(_ExchangeRateProperty.Name)
      End If

      LoadProperty(_ExchangeRateProperty, criteria.Value.ExchangeRate)
      LoadProperty(_ExchangeRateIsFixedProperty, criteria.Value.ExchangeRateIsFixed)
      LoadProperty(_CurrencyDetailsProperty, criteria.Value.CurrencyDetails)
      LoadProperty(_CurrencyDetailsInvertedProperty, criteria.Value.CurrencyDetailsInverted)
    End Sub

#End Region

  End Class

End Namespace
