' Holds the shared state and rules for a mass-update wizard: which field to change, the new value,
' and the lists that are filtered and updated. Derived classes name the target table and its id
' and audit columns, and fill the source list in BuildSourceList. The list properties have no
' setter, so derived classes load them through the Protected registered fields. ValidSourceList is
' a rule method that a derived class can attach to a list property to reject an update with
' nothing to act on. Instances are created through GetObject and the CSLA data portal.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.MassUpdate
  ''' <summary>
  ''' The self-referencing constraint lets the RegisterProperty lambdas and GetObject work with the
  ''' concrete wizard type rather than the base.
  ''' </summary>
  <Serializable>
  Public MustInherit Class MassUpdateWizardBase(Of T As MassUpdateWizardBase(Of T))
    Inherits BusinessBase(Of T)
    Implements IMassUpdateWizard

#Region " Business Methods "

#Region " Private Members  "

    ''' <summary>
    ''' These fields are Protected so derived wizards can call LoadProperty on the list properties,
    ''' which expose only getters.
    ''' </summary>
    Protected Shared ReadOnly _PropertyToChangeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyToChange)
    Protected Shared ReadOnly _PropertyToChangeListProperty As  _
        PropertyInfo(Of IExtendedBindingList) = RegisterProperty(Of IExtendedBindingList)(Function(c) c.PropertyToChangeList)
    Protected Shared ReadOnly _ValueToChangeProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.ValueToChange)
    Protected Shared ReadOnly _FilterListProperty As PropertyInfo(Of IExtendedBindingList) = RegisterProperty(Of IExtendedBindingList)(Function(c) c.FilterList)
    Protected Shared ReadOnly _SourceListProperty As PropertyInfo(Of IExtendedBindingList) = RegisterProperty(Of IExtendedBindingList)(Function(c) c.SourceList)

#End Region

    Public MustOverride ReadOnly Property TableName() As String Implements IMassUpdateWizard.TableName
    Public MustOverride ReadOnly Property IdFieldName() As String Implements IMassUpdateWizard.IdFieldName
    Public MustOverride ReadOnly Property LastModifiedOnFieldName() As String  Implements IMassUpdateWizard.LastModifiedOnFieldName
    Public MustOverride ReadOnly Property LastModifiedByFieldName() As String Implements IMassUpdateWizard.LastModifiedByFieldName

    Public Property PropertyToChange() As String Implements IMassUpdateWizard.PropertyToChange
      Get
        Return GetProperty(_PropertyToChangeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_PropertyToChangeProperty, Value)
      End Set
    End Property
        
    Public ReadOnly Property PropertyToChangeList() As IExtendedBindingList Implements IMassUpdateWizard.PropertyToChangeList
      Get
        Return GetProperty(_PropertyToChangeListProperty)
      End Get
    End Property
        
    Public Property ValueToChange() As Object Implements IMassUpdateWizard.ValueToChange
      Get
        Return GetProperty(_ValueToChangeProperty)
      End Get
      Set(ByVal Value As Object)
        SetProperty(_ValueToChangeProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Overridable so a derived wizard can supply its own property name; the base supplies
    ''' String.Empty.
    ''' </summary>
    Public Overridable ReadOnly Property ValueToChangeOverridePropertyName As String Implements IMassUpdateWizard.ValueToChangeOverridePropertyName
            Get
                Return String.Empty
            End Get
        End Property


    Public ReadOnly Property FilterList() As IExtendedBindingList Implements IMassUpdateWizard.FilterList
      Get
        Return GetProperty(_FilterListProperty)
      End Get
    End Property

    Public ReadOnly Property SourceList() As IExtendedBindingList Implements IMassUpdateWizard.SourceList
      Get
        Return GetProperty(_SourceListProperty)
      End Get
    End Property

    Public MustOverride Sub BuildSourceList() Implements IMassUpdateWizard.BuildSourceList

    ''' <summary>
    ''' The list the rule is attached to (the built source or filter list) must exist and hold at
    ''' least one row, or there is nothing to update.
    ''' </summary>
    Protected Shared Function ValidSourceList(target As Object, e As Csla.Validation.RuleArgs) As Boolean
      ' Reads the property named in the rule arguments late-bound, so one rule serves any list
      ' property; a value that is not an IBindingList counts as missing. Example: a FilterList
      ' with 0 rows fails and sets the description, while one with 3 rows passes.
      Dim list = TryCast(CallByName(target, e.PropertyName, CallType.Get), System.ComponentModel.IBindingList)
      If list Is Nothing OrElse list.Count = 0 Then
        e.Description = "There are no records to update."
        Return False
      End If
      Return True
    End Function

#End Region

    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Creation goes through the CSLA data portal, so T must support data-portal create.
    ''' </summary>
    Public Shared Function GetObject() As T
      Return DataPortal.Create(Of T)()
    End Function

  End Class

End Namespace
