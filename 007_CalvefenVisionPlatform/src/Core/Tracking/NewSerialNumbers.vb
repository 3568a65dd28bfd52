' Holds a new run of serial numbers as a CSLA child object. The caller supplies the first number
' and a count, and a rule rebuilds the generated numbers and the last number whenever either
' changes. Creation goes through GetObject, which hands the tracking type to Child_Create to set
' defaults. The lot-number rule then reads that stored tracking type to decide whether a lot is
' required.
Imports Csla
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Tracking

    <Serializable()> _
    Public Class NewSerialNumbers
        Inherits CalvefenGeneralBusinessBase(Of NewSerialNumbers)

#Region " Properties "
        Public Shared _FirstNumberInSequenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstNumberInSequence)

        ''' <summary>
        ''' Always 0; nothing in this class gives the range an identity of its own.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Required text of at most 30 characters; each edit triggers RefreshLastNumberInSequence,
        ''' which is registered in AddBusinessRules.
        ''' </summary>
        <Required(), StringLength(30)>
        Public Property FirstNumberInSequence As String
            Get
                Return GetProperty(_FirstNumberInSequenceProperty)
            End Get
            Set(value As String)
                SetProperty(_FirstNumberInSequenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NumberInSequenceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberInSequence)
        ''' <summary>
        ''' The lower bound of 1 matches the default loaded in Child_Create, so a freshly created
        ''' object starts inside the range.
        ''' </summary>
        <Range(1, Integer.MaxValue)>
        Public Property NumberInSequence As Integer
            Get
                Return GetProperty(_NumberInSequenceProperty)
            End Get
            Set(value As Integer)
                SetProperty(_NumberInSequenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LastNumberInSequenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastNumberInSequence)
        ''' <summary>
        ''' Has no setter; its value is written only by RefreshLastNumberInSequence, from the
        ''' rebuilt ReferenceNumbers.
        ''' </summary>
        <StringLength(30)>
        Public ReadOnly Property LastNumberInSequence As String
            Get
                Return GetProperty(_LastNumberInSequenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Replaced as a whole each time the first number or the count changes; it is never edited
        ''' in place here.
        ''' </summary>
        Private Shared ReadOnly _SerialNumbersProperty As PropertyInfo(Of ReferenceNumbers) = RegisterProperty(Of ReferenceNumbers)(Function(c) c.SerialNumbers)
        Public ReadOnly Property SerialNumbers() As ReferenceNumbers
            Get
                Return GetProperty(_SerialNumbersProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotNumberIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LotNumberId)
        Public Property LotNumberId() As Integer
            Get
                Return GetProperty(_LotNumberIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LotNumberIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TrackingTypeProperty As PropertyInfo(Of TrackingCommon.TrackingType) = RegisterProperty(Of TrackingCommon.TrackingType)(Function(c) c.TrackingType)
        Public ReadOnly Property TrackingType() As TrackingCommon.TrackingType
            Get
                Return GetProperty(_TrackingTypeProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The same recalculation rule is bound to both inputs, so changing either one rebuilds
            ' the sequence. For example, first number X with count 3 builds ReferenceNumbers(X,
            ' 3), and LastNumberInSequence takes its Last.
            ValidationRules.AddRule(Of NewSerialNumbers)(AddressOf RefreshLastNumberInSequence, _FirstNumberInSequenceProperty)
            ValidationRules.AddRule(Of NewSerialNumbers)(AddressOf RefreshLastNumberInSequence, _NumberInSequenceProperty)
            ValidationRules.AddRule(Of NewSerialNumbers)(AddressOf ValidLotNumberId, _LotNumberIdProperty)
        End Sub

        ''' <summary>
        ''' Returns True in every case, so it never marks the object invalid; it recomputes derived
        ''' values rather than checking anything.
        ''' </summary>
        Private Shared Function RefreshLastNumberInSequence(target As NewSerialNumbers, e As Csla.Validation.RuleArgs) As Boolean
            Dim serialNumbers = New ReferenceNumbers(target.FirstNumberInSequence, target.NumberInSequence)
            ' LoadProperty stores the list directly, while the last number goes through
            ' SetProperty as an ordinary property change.
            target.LoadProperty(_SerialNumbersProperty, serialNumbers)
            target.SetProperty(_LastNumberInSequenceProperty, serialNumbers.Last)
            Return True
        End Function

        Private Shared Function ValidLotNumberId(target As NewSerialNumbers, e As Csla.Validation.RuleArgs) As Boolean
            ' Only SerialAndLot tracking requires a lot; every other tracking type passes whatever
            ' LotNumberId holds.
            If target.TrackingType <> TrackingCommon.TrackingType.SerialAndLot Then Return True
            ' Zero is read as no lot assigned; any non-zero Id passes.
            If target.LotNumberId = 0 Then
                e.Description = "A lot number must be assigned"
                Return False
            End If

            Return True
        End Function
#End Region

#Region " Constructors "
        Private Sub New()
            ' prevent direct creation
        End Sub
#End Region

#Region " Factory Methods "
        Public Shared Function GetObject(trackingType As TrackingCommon.TrackingType) As NewSerialNumbers
            Return DataPortal.CreateChild(Of NewSerialNumbers)(trackingType)
        End Function
#End Region

#Region " Data Access "
        Private Overloads Sub Child_Create(ByVal trackingType As TrackingCommon.TrackingType)
            ' LoadProperty sets the defaults without going through the setters, so the
            ' recalculation rule bound to NumberInSequence does not run here.
            LoadProperty(_NumberInSequenceProperty, 1)
            LoadProperty(_TrackingTypeProperty, trackingType)
            MyBase.Child_Create()
        End Sub
#End Region

    End Class

End Namespace
