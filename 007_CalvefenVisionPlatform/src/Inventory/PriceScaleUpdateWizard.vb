' Holds the inputs for a price scale update run and builds the matching
' PriceScaleUpdateWizardInfoList on demand. GetObject checks access and creates the object through
' the data portal, which loads the defaults. The caller then sets the filters, price method,
' percentage and scales, and calls BuildPriceScaleUpdateWizardList, which passes them all to
' GetList and stores the result in SourceList. Any later change to an input property discards that
' list. Edits inside the list are reported as a change to SourceList, so they mark this object
' changed without discarding the list. SourcePriceScale is only writable, and only kept non-zero,
' when the price method is PriceScale.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory

    ''' <summary>
    ''' ILockableObject is implemented by the two private members at the end of the class, which
    ''' expose a fixed description and the Id.
    ''' </summary>
    <Serializable()>
    Public Class PriceScaleUpdateWizard
        Inherits CalvefenBusinessBase(Of PriceScaleUpdateWizard)
        Implements ILockableObject

#Region " Properties and Methods "

#Region " Business Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(IdProperty)
            End Get
        End Property
        Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As PriceScaleUpdateWizard) c.Id)

        ''' <summary>
        ''' The value goes to the database as @PriceMethod, so PriceScale must stay the first
        ''' member, with value 0.
        ''' </summary>
        Public Enum PriceScaleUpdatePriceMethod
            PriceScale
            ''' <summary>
            ''' LastInCost has the value 1 from its position. While it is selected, CanWriteProperty
            ''' blocks writes to SourcePriceScale and the IsRequired rule forces it to 0.
            ''' </summary>
            LastInCost
        End Enum

        <Required()>
        Public Property Product() As String
            Get
                Return GetProperty(ProductProperty)
            End Get
            Set(value As String)
                SetProperty(ProductProperty, value)
            End Set
        End Property
        Private Shared ReadOnly ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As PriceScaleUpdateWizard) c.Product)

        <Required()>
        Public Property ProductGroup() As String
            Get
                Return GetProperty(ProductGroupProperty)
            End Get
            Set(value As String)
                SetProperty(ProductGroupProperty, value)
            End Set
        End Property
        Private Shared ReadOnly ProductGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As PriceScaleUpdateWizard) c.ProductGroup)

        <Required()>
        Public Property SortCode() As String
            Get
                Return GetProperty(SortCodeProperty)
            End Get
            Set(value As String)
                SetProperty(SortCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As PriceScaleUpdateWizard) c.SortCode)

        <Required()>
        Public Property PriceMethod() As PriceScaleUpdatePriceMethod
            Get
                Return GetProperty(PriceMethodProperty)
            End Get
            Set(value As PriceScaleUpdatePriceMethod)
                SetProperty(PriceMethodProperty, value)
            End Set
        End Property
        Private Shared ReadOnly PriceMethodProperty As PropertyInfo(Of PriceScaleUpdatePriceMethod) = RegisterProperty(Of PriceScaleUpdatePriceMethod)(Function(c As PriceScaleUpdateWizard) c.PriceMethod)

        ''' <summary>
        ''' This value is only used with the PriceScale method. CanWriteProperty and IsRequired
        ''' together keep it at 0 for any other method.
        ''' </summary>
        Public Property SourcePriceScale() As Integer
            Get
                Return GetProperty(SourcePriceScaleProperty)
            End Get
            Set(value As Integer)
                SetProperty(SourcePriceScaleProperty, value)
            End Set
        End Property
        Private Shared ReadOnly SourcePriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As PriceScaleUpdateWizard) c.SourcePriceScale)

        Public Property Percentage() As Decimal
            Get
                Return GetProperty(PercentageProperty)
            End Get
            Set(value As Decimal)
                SetProperty(PercentageProperty, value)
            End Set
        End Property
        Private Shared ReadOnly PercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As PriceScaleUpdateWizard) c.Percentage)

        <Required()>
        Public Property DestinationPriceScale() As Integer
            Get
                Return GetProperty(DestinationPriceScaleProperty)
            End Get
            Set(value As Integer)
                SetProperty(DestinationPriceScaleProperty, value)
            End Set
        End Property
        Private Shared ReadOnly DestinationPriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As PriceScaleUpdateWizard) c.DestinationPriceScale)

        <Required()>
        Public Property AddPriceScaleToProduct() As Boolean
            Get
                Return GetProperty(AddPriceScaleToProductProperty)
            End Get
            Set(value As Boolean)
                SetProperty(AddPriceScaleToProductProperty, value)
            End Set
        End Property
        Private Shared ReadOnly AddPriceScaleToProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As PriceScaleUpdateWizard) c.AddPriceScaleToProduct)

        ''' <summary>
        ''' Callers can only read this property. It is set by BuildPriceScaleUpdateWizardList and
        ''' reset to Nothing by OnPropertyChanged, so Nothing means no list has been built for the
        ''' current inputs.
        ''' </summary>
        Public ReadOnly Property SourceList() As PriceScaleUpdateWizardInfoList
            Get
                Return GetProperty(SourceListProperty)
            End Get
        End Property
        Private Shared ReadOnly SourceListProperty As PropertyInfo(Of PriceScaleUpdateWizardInfoList) = RegisterProperty(Of PriceScaleUpdateWizardInfoList)(Function(c As PriceScaleUpdateWizard) c.SourceList)

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Writes to SourcePriceScale are refused unless PriceScale is the selected method; for
            ' example, with LastInCost a bound editor treats the field as read-only. Every other
            ' property falls through to the base permission check.
            If propertyName = SourcePriceScaleProperty.Name AndAlso PriceMethod <> PriceScaleUpdatePriceMethod.PriceScale Then

                Return False

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Business Rules "
        ''' <summary>
        ''' Called when a property of the current object has been changed.
        ''' </summary>
        ''' <param name="propertyName"></param>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)

            MyBase.OnPropertyChanged(propertyName)

            ' Any input change makes a built list stale, so the list is dropped and must be
            ' rebuilt. The SourceList name is excluded for two reasons. Setting SourceList raises
            ' this method again, which would otherwise recurse. OnChildChanged also reports list
            ' edits under that name, and those must not wipe the list being edited.
            If Not propertyName.Equals(SourceListProperty.Name) Then

                SetProperty(SourceListProperty, Nothing)

            End If

        End Sub

        ''' <summary>
        ''' Called when a property of a child object has been changed.
        ''' </summary>
        ''' <param name="e">Event arguments</param>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            ' Changes in the list or in any of its items are raised as a SourceList change, so the
            ' wizard's own change state and bindings follow edits made inside the list.
            If TypeOf e.ChildObject Is PriceScaleUpdateWizardInfoList OrElse
                TypeOf e.ChildObject Is PriceScaleUpdateWizardInfo Then

                PropertyHasChanged(SourceListProperty.Name)

            End If

        End Sub

        ''' <summary>
        ''' Add Rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' IsRequired runs for SourcePriceScale at priority 5. The dependency on the next line
            ' re-runs it whenever PriceMethod changes, so switching method at once re-validates or
            ' zeroes the source scale.
            ValidationRules.AddRule(Of PriceScaleUpdateWizard)(AddressOf IsRequired, SourcePriceScaleProperty, 5)
            ValidationRules.AddDependentProperty(PriceMethodProperty, SourcePriceScaleProperty)

        End Sub

        Private Shared Function IsRequired(target As PriceScaleUpdateWizard, e As Csla.Validation.RuleArgs) As Boolean

            ' A source scale below 1 counts as possibly missing only under the PriceScale method.
            ' The final decision is left to RequiredAttribute.IsValid on the integer value.
            If target.PriceMethod = PriceScaleUpdatePriceMethod.PriceScale AndAlso
                target.SourcePriceScale < 1 Then

                If Not New RequiredAttribute().IsValid(target.SourcePriceScale) Then

                    e.Description = String.Format("{0} is required", e.PropertyName.ToFriendlyName)
                    Return False

                End If

            Else

                If target.PriceMethod <> PriceScaleUpdatePriceMethod.PriceScale Then

                    ' LoadProperty sets the value without raising a property change, so zeroing
                    ' here neither triggers OnPropertyChanged nor re-runs this rule. A source
                    ' scale left over from an earlier PriceScale choice is therefore not sent to
                    ' GetList.
                    target.LoadProperty(SourcePriceScaleProperty, 0)

                End If

            End If

            ' Every other case passes, including a source scale of 1 or more under the PriceScale
            ' method.
            Return True

        End Function


#End Region

#Region " Constructor "

        ''' <summary>
        ''' The constructor is private so instances come only from GetObject through the data
        ''' portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Data Access & Factory Methods "

        Public Shared Function GetObject() As PriceScaleUpdateWizard
            ' This check fails before any data portal call. The message always names the Edit
            ' action, e.g. "User not authorised to Edit a PriceScaleUpdateWizard".
            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(PriceScaleUpdateWizard).Name))
            End If
            Return Csla.DataPortal.Create(Of PriceScaleUpdateWizard)()
        End Function

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()

            ' Defaults are set with LoadProperty, so no change events fire and SourceList stays
            ' Nothing. The three filters start at -2, the method at PriceScale (0) and every
            ' number at 0.
            LoadProperty(ProductProperty, "-2")
            LoadProperty(ProductGroupProperty, "-2")
            LoadProperty(SortCodeProperty, "-2")
            LoadProperty(PriceMethodProperty, PriceScaleUpdatePriceMethod.PriceScale)

            LoadProperty(PercentageProperty, 0.0D)
            LoadProperty(SourcePriceScaleProperty, 0)
            LoadProperty(DestinationPriceScaleProperty, 0)
            LoadProperty(AddPriceScaleToProductProperty, False)

            ' The base create runs only after all defaults are in place, so anything it does sees
            ' them.
            MyBase.DataPortal_Create()

        End Sub

        Public Sub BuildPriceScaleUpdateWizardList()

            ' All eight inputs are passed as they stand, in this order. Setting SourceList here is
            ' skipped by the clearing in OnPropertyChanged, so the new list survives its own
            ' assignment.
            SetProperty(SourceListProperty,
               PriceScaleUpdateWizardInfoList.GetList(Me.Product, Me.ProductGroup, Me.SortCode, Me.PriceMethod, Me.Percentage,
                                                      Me.SourcePriceScale, Me.DestinationPriceScale, Me.AddPriceScaleToProduct))

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' This fixed text identifies the object to whatever uses ILockableObject.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return "Price Scale Update Wizard"
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

End Namespace
