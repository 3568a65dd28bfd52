' Holds the input for generating a run of new lot numbers: the first number, how many to make, an
' optional use-by date and a quantity. Changing the first number or the count runs
' RefreshLastNumberInSequence, which rebuilds the LotNumbers sequence and LastNumberInSequence.
' Those two read-only values therefore stay current only through the rule engine.
' UseByDateRequired and the tracking type are fixed when GetObject creates the object.
' UseByDateRequired decides whether UseByDate can be written and whether it must be present. The
' tracking type decides whether Quantity may have a fractional part.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Tracking

    ''' <summary>
    ''' Defines a class containing information and logic
    ''' used for generating a sequence of new lot numbers
    ''' </summary>
    <Serializable()>
    Public Class NewLotNumbers
        Inherits CalvefenGeneralBusinessBase(Of NewLotNumbers)

#Region " Property Definitions "

        ''' <summary>
        ''' Always returns 0, whatever the property values.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Shared ReadOnly _FirstNumberInSequenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstNumberInSequence)

        ''' <summary>
        ''' Required, at most 30 characters. Each change reruns RefreshLastNumberInSequence through
        ''' the rule registered in AddBusinessRules.
        ''' </summary>
        <Required, StringLength(30)>
        Public Property FirstNumberInSequence() As String
            Get
                Return GetProperty(_FirstNumberInSequenceProperty)
            End Get
            Set(value As String)
                SetProperty(_FirstNumberInSequenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NumberInSequenceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberInSequence)

        ''' <summary>
        ''' Must be at least 1, and Child_Create starts it at 1. Each change rebuilds the sequence,
        ''' just as a change to the first number does.
        ''' </summary>
        <Range(1, Integer.MaxValue)>
        Public Property NumberInSequence() As Integer
            Get
                Return GetProperty(_NumberInSequenceProperty)
            End Get
            Set(value As Integer)
                SetProperty(_NumberInSequenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LastNumberInSequenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastNumberInSequence)

        ''' <summary>
        ''' Callers can only read this value. It is written only by RefreshLastNumberInSequence,
        ''' which copies in the last entry of the rebuilt sequence.
        ''' </summary>
        <StringLength(30)>
        Public ReadOnly Property LastNumberInSequence() As String
            Get
                Return GetProperty(_LastNumberInSequenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseByDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.UseByDate)

        ''' <summary>
        ''' Use by date for the lot numbers
        ''' </summary>
        Public Property UseByDate() As Nullable(Of DateTime)
            Get
                Return GetProperty(_UseByDateProperty)
            End Get
            Set(value As Nullable(Of DateTime))
                SetProperty(_UseByDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded once in Child_Create from the GetObject argument. Both CanWriteProperty and
        ''' ValidUseByDate read it.
        ''' </summary>
        Private Shared ReadOnly _UseByDateRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseByDateRequired)

        ''' <summary>
        ''' Is a use by date required for the lot numbers
        ''' </summary>
        Public ReadOnly Property UseByDateRequired() As Boolean
            Get
                Return GetProperty(_UseByDateRequiredProperty)
            End Get
        End Property

        ''' <summary>
        ''' Decimal, so lot quantities can be fractional. ValidQuantity rejects fractions only for
        ''' serial-and-lot tracking. Child_Create starts it at 1.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        ''' <summary>
        ''' Quantity associated with the lot numbers
        ''' </summary>
        <PositiveRange>
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LotNumbersProperty As PropertyInfo(Of ReferenceNumbers) = RegisterProperty(Of ReferenceNumbers)(Function(c) c.LotNumbers)

        ''' <summary>
        ''' Holds the generated sequence. Only RefreshLastNumberInSequence loads it, from
        ''' FirstNumberInSequence and NumberInSequence.
        ''' </summary>
        Public ReadOnly Property LotNumbers() As ReferenceNumbers
            Get
                Return GetProperty(_LotNumbersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded once in Child_Create. ValidQuantity uses it to decide whether whole numbers are
        ''' required.
        ''' </summary>
        Private Shared ReadOnly _TrackingTypeProperty As PropertyInfo(Of TrackingCommon.TrackingType) = RegisterProperty(Of TrackingCommon.TrackingType)(Function(c) c.TrackingType)

        ''' <summary>
        ''' Gets the tracking type the lot numbers belong to
        ''' </summary>
        Public ReadOnly Property TrackingType() As TrackingCommon.TrackingType
            Get
                Return GetProperty(_TrackingTypeProperty)
            End Get
        End Property

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Reports UseByDate as not writable unless a use-by date is required, so a date can only
        ''' be entered when one is needed. Every other property defers to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_UseByDateProperty.Name) Then
                Return Me.UseByDateRequired
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The same recalculation rule is attached to both FirstNumberInSequence and
        ''' NumberInSequence, so the sequence is rebuilt whichever one changes. The base rules are
        ''' added first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of NewLotNumbers)(AddressOf RefreshLastNumberInSequence, _FirstNumberInSequenceProperty)
            ValidationRules.AddRule(Of NewLotNumbers)(AddressOf RefreshLastNumberInSequence, _NumberInSequenceProperty)
            ValidationRules.AddRule(Of NewLotNumbers)(AddressOf ValidUseByDate, _UseByDateProperty)
            ValidationRules.AddRule(Of NewLotNumbers)(AddressOf ValidQuantity, _QuantityProperty)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never breaks a rule. It serves only to recompute the sequence
        ''' whenever either input changes.
        ''' </summary>
        Private Shared Function RefreshLastNumberInSequence(target As NewLotNumbers, e As Csla.Validation.RuleArgs) As Boolean
            Dim referenceNums = New ReferenceNumbers(target.FirstNumberInSequence, target.NumberInSequence)
            ' LoadProperty stores the new sequence without running rules or raising change
            ' notification.
            target.LoadProperty(_LotNumbersProperty, referenceNums)
            ' SetProperty, unlike the LoadProperty above, raises change notification for
            ' LastNumberInSequence, so bound displays refresh.
            target.SetProperty(_LastNumberInSequenceProperty, referenceNums.Last())
            Return True
        End Function

        ''' <summary>
        ''' A missing date when one is required is an error. A date before the system date is
        ''' reported only as a Warning, which in CSLA leaves the object valid. When no date is
        ''' required, this returns True whatever UseByDate holds.
        ''' </summary>
        Private Shared Function ValidUseByDate(target As NewLotNumbers, e As Csla.Validation.RuleArgs) As Boolean
            ' check that a use by date was provided if it is required
            If target.UseByDateRequired AndAlso Not target.UseByDate.HasValue Then
                e.Description = "Use by date is required"
                Return False
            End If
            ' check that the use by date is not in the past
            If target.UseByDateRequired AndAlso target.UseByDate < UserDefaultManager.GetManager.CM.SystemDate Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Use by date has expired"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A zero quantity is always an error. For serial-and-lot tracking, 2.5 truncates to 2,
        ''' differs from 2.5 and is rejected. The same 2.5 passes under plain lot tracking.
        ''' </summary>
        Private Shared Function ValidQuantity(target As NewLotNumbers, e As Csla.Validation.RuleArgs) As Boolean
            'Tracking - Allow Decimals to be used on Lots
            If target.Quantity = 0 Then
                e.Description = "Quantity must be greater than zero"
                Return False
            ElseIf target.TrackingType = TrackingCommon.TrackingType.SerialAndLot AndAlso Decimal.Truncate(target.Quantity) <> target.Quantity Then
                e.Description = "Quantity must be a whole number greater "
                Return False
            End If
            Return True
        End Function

#End Region ' Business Rules

#Region " Factory Methods "

        Private Sub New()
            ' Use factory methods to create object
        End Sub

        ''' <summary>
        ''' The only place the tracking type and the use-by-date requirement are supplied.
        ''' </summary>
        Public Shared Function GetObject(ByVal trackingType As TrackingCommon.TrackingType, ByVal useByDateRequired As Boolean) As NewLotNumbers
            Return DataPortal.CreateChild(Of NewLotNumbers)(trackingType, useByDateRequired)
        End Function

        ''' <summary>
        ''' LoadProperty sets the defaults without running rules: count 1, quantity 1 and no use-by
        ''' date. FirstNumberInSequence is left unset.
        ''' </summary>
        Private Sub Child_Create(ByVal trackingType As TrackingCommon.TrackingType, ByVal useByDateRequired As Boolean)
            LoadProperty(_NumberInSequenceProperty, 1)
            LoadProperty(_UseByDateRequiredProperty, useByDateRequired)
            LoadProperty(_UseByDateProperty, Nothing)
            LoadProperty(_QuantityProperty, 1)
            LoadProperty(_TrackingTypeProperty, trackingType)
            MyBase.Child_Create()
        End Sub

#End Region

    End Class

End Namespace
