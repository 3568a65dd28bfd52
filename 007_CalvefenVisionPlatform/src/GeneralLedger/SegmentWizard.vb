' Loads the general ledger account-segment settings from the first row of [gl].[AccountSettings],
' lets a user edit up to five segments, and writes them back through the
' [gl].[updateAccountSetting] stored procedure. CanWriteProperty decides which segment fields may
' change, using database counts that each instance caches. A set of CSLA validation rules both
' validates values and rewrites sibling properties. Those rules find siblings by rewriting the
' property name string, so the SegmentN prefix and the Mask, InUse, Required and SortOrder
' suffixes must stay exactly as they are. Each segment's item list is built lazily from its mask,
' and its edit mask is reset when that mask changes.
Imports System.Security
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Admin

Namespace GeneralLedger
  ''' <summary>
  ''' Id is always 0 and the ILockableObject Id is always 1, so every instance shares one lock
  ''' identity and one application log key.
  ''' </summary>
  <Serializable()> _
  Public Class SegmentWizard
    Inherits CalvefenBusinessBase(Of SegmentWizard)
    Implements ILockableObject

#Region " Business Methods "

    ''' <summary>
    ''' Returns 0 for every instance; this is the value DoInsertUpdate hands to
    ''' ApplicationLog.WriteEntry.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Read-only to callers. It is set only by LoadProperty in DataPortal_Create, and
    ''' DoInsertUpdate sends DBNull for it when it is null or empty.
    ''' </summary>
    Private Shared ReadOnly _SegmentSeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SegmentSeparator)
    Public ReadOnly Property SegmentSeparator() As String
      Get
        Return GetProperty(_SegmentSeparatorProperty)
      End Get
    End Property

    ''' <summary>
    ''' Each of the five segments has the same five properties: Mask, Description, SortOrder, InUse
    ''' and Required. The shared rule methods reach a segment's siblings by string replacement on
    ''' the property name, for example Segment3InUse becomes Segment3Mask. Renaming any of these
    ''' properties therefore breaks the rules at run time.
    ''' </summary>
    Private Shared ReadOnly _Segment1MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1Mask)
    ''' <summary>
    ''' OnPropertyChanged forwards a mask change to the matching list if that list has already been
    ''' built. MaskRequired makes the mask mandatory only while the segment is in use, and
    ''' PropertyChangesOnInUse empties it when the segment is switched off.
    ''' </summary>
    <RegularExpression("[#A0]{0,20}")> _
    Public Property Segment1Mask() As String
      Get
        Return GetProperty(_Segment1MaskProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment1MaskProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment1DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1Description)
    ''' <summary>
    ''' CanWriteProperty never allows Segment1Description to be written. For segments 2 to 5 the
    ''' description is writable only while that segment's InUse flag is True.
    ''' </summary>
    <Required()> _
    <StringLength(25)> _
    Public Property Segment1Description() As String
      Get
        Return GetProperty(_Segment1DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment1DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment1SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment1SortOrder)
    ''' <summary>
    ''' ValidateSortOrder caps an in-use segment's value at the number of the highest in-use
    ''' segment. PreventDuplicateSortOrder rejects any value equal to another segment's, whether
    ''' that segment is in use or not. Segment1SortOrder is left to the base CanWriteProperty, while
    ''' segments 2 to 5 are writable only while in use.
    ''' </summary>
    Public Property Segment1SortOrder() As Integer
      Get
        Return GetProperty(_Segment1SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_Segment1SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment1InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment1InUse)
    ''' <summary>
    ''' InUse is never read from or written to the database. DataPortal_Create sets it True when the
    ''' loaded mask is non-empty, and DoInsertUpdate does not send it. Setting it False clears the
    ''' mask and the Required flag and resets the sort order.
    ''' </summary>
    Public Property Segment1InUse() As Boolean
      Get
        Return GetProperty(_Segment1InUseProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment1InUseProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment1RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment1Required)
    ''' <summary>
    ''' Setting Required to True makes PropertyChangesOnRequired force the matching InUse flag to
    ''' True.
    ''' </summary>
    Public Property Segment1Required() As Boolean
      Get
        Return GetProperty(_Segment1RequiredProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment1RequiredProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment2MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2Mask)
    <RegularExpression("[#A0]{0,20}")> _
    Public Property Segment2Mask() As String
      Get
        Return GetProperty(_Segment2MaskProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment2MaskProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment2DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2Description)
    <Required()> _
    <StringLength(25)> _
    Public Property Segment2Description() As String
      Get
        Return GetProperty(_Segment2DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment2DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment2SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment2SortOrder)
    Public Property Segment2SortOrder() As Integer
      Get
        Return GetProperty(_Segment2SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_Segment2SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment2InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment2InUse)
    Public Property Segment2InUse() As Boolean
      Get
        Return GetProperty(_Segment2InUseProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment2InUseProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment2RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment2Required)
    Public Property Segment2Required() As Boolean
      Get
        Return GetProperty(_Segment2RequiredProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment2RequiredProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment3MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3Mask)
    <RegularExpression("[#A0]{0,20}")> _
    Public Property Segment3Mask() As String
      Get
        Return GetProperty(_Segment3MaskProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment3MaskProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment3DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3Description)
    <Required()> _
    <StringLength(25)> _
    Public Property Segment3Description() As String
      Get
        Return GetProperty(_Segment3DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment3DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment3SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment3SortOrder)
    Public Property Segment3SortOrder() As Integer
      Get
        Return GetProperty(_Segment3SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_Segment3SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment3InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment3InUse)
    Public Property Segment3InUse() As Boolean
      Get
        Return GetProperty(_Segment3InUseProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment3InUseProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment3RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment3Required)
    Public Property Segment3Required() As Boolean
      Get
        Return GetProperty(_Segment3RequiredProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment3RequiredProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment4MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4Mask)
    <RegularExpression("[#A0]{0,20}")> _
    Public Property Segment4Mask() As String
      Get
        Return GetProperty(_Segment4MaskProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment4MaskProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment4DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4Description)
    <Required()> _
    <StringLength(25)> _
    Public Property Segment4Description() As String
      Get
        Return GetProperty(_Segment4DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment4DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment4SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment4SortOrder)
    Public Property Segment4SortOrder() As Integer
      Get
        Return GetProperty(_Segment4SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_Segment4SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment4InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment4InUse)
    Public Property Segment4InUse() As Boolean
      Get
        Return GetProperty(_Segment4InUseProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment4InUseProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment4RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment4Required)
    Public Property Segment4Required() As Boolean
      Get
        Return GetProperty(_Segment4RequiredProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment4RequiredProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment5MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5Mask)
    <RegularExpression("[#A0]{0,20}")> _
    Public Property Segment5Mask() As String
      Get
        Return GetProperty(_Segment5MaskProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment5MaskProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment5DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5Description)
    <Required()> _
    <StringLength(25)> _
    Public Property Segment5Description() As String
      Get
        Return GetProperty(_Segment5DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_Segment5DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment5SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment5SortOrder)
    Public Property Segment5SortOrder() As Integer
      Get
        Return GetProperty(_Segment5SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_Segment5SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment5InUseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment5InUse)
    Public Property Segment5InUse() As Boolean
      Get
        Return GetProperty(_Segment5InUseProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment5InUseProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _Segment5RequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Segment5Required)
    Public Property Segment5Required() As Boolean
      Get
        Return GetProperty(_Segment5RequiredProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_Segment5RequiredProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Built on first read from the segment level and whatever mask is current at that moment, then
    ''' kept. Later mask changes reach it only through ResetEditMask, not by rebuilding.
    ''' LoadProperty is used so the lazy load neither marks the object dirty nor runs rules.
    ''' </summary>
    Private Shared ReadOnly _Segment1ListProperty As PropertyInfo(Of SegmentWizardItemList) = RegisterProperty(Of SegmentWizardItemList)(Function(c) c.Segment1List)
    Public ReadOnly Property Segment1List As SegmentWizardItemList
      Get
        If Not FieldManager.FieldExists(_Segment1ListProperty) Then
          LoadProperty(_Segment1ListProperty, _
                       SegmentWizardItemList.GetList(Segment.SegmentPriorityLevel.Level1, Segment1Mask))
        End If
        Return GetProperty(_Segment1ListProperty)
      End Get
    End Property

    Private Shared ReadOnly _Segment2ListProperty As PropertyInfo(Of SegmentWizardItemList) = RegisterProperty(Of SegmentWizardItemList)(Function(c) c.Segment2List)
    Public ReadOnly Property Segment2List As SegmentWizardItemList
      Get
        If Not FieldManager.FieldExists(_Segment2ListProperty) Then
          LoadProperty(_Segment2ListProperty, _
                       SegmentWizardItemList.GetList(Segment.SegmentPriorityLevel.Level2, Segment2Mask))
        End If
        Return GetProperty(_Segment2ListProperty)
      End Get
    End Property

    Private Shared ReadOnly _Segment3ListProperty As PropertyInfo(Of SegmentWizardItemList) = RegisterProperty(Of SegmentWizardItemList)(Function(c) c.Segment3List)
    Public ReadOnly Property Segment3List As SegmentWizardItemList
      Get
        If Not FieldManager.FieldExists(_Segment3ListProperty) Then
          LoadProperty(_Segment3ListProperty, _
                       SegmentWizardItemList.GetList(Segment.SegmentPriorityLevel.Level3, Segment3Mask))
        End If
        Return GetProperty(_Segment3ListProperty)
      End Get
    End Property

    Private Shared ReadOnly _Segment4ListProperty As PropertyInfo(Of SegmentWizardItemList) = RegisterProperty(Of SegmentWizardItemList)(Function(c) c.Segment4List)
    Public ReadOnly Property Segment4List As SegmentWizardItemList
      Get
        If Not FieldManager.FieldExists(_Segment4ListProperty) Then
          LoadProperty(_Segment4ListProperty, _
                       SegmentWizardItemList.GetList(Segment.SegmentPriorityLevel.Level4, Segment4Mask))
        End If
        Return GetProperty(_Segment4ListProperty)
      End Get
    End Property

    Private Shared ReadOnly _Segment5ListProperty As PropertyInfo(Of SegmentWizardItemList) = RegisterProperty(Of SegmentWizardItemList)(Function(c) c.Segment5List)
    Public ReadOnly Property Segment5List As SegmentWizardItemList
      Get
        If Not FieldManager.FieldExists(_Segment5ListProperty) Then
          LoadProperty(_Segment5ListProperty, _
                       SegmentWizardItemList.GetList(Segment.SegmentPriorityLevel.Level5, Segment5Mask))
        End If
        Return GetProperty(_Segment5ListProperty)
      End Get
    End Property

    ''' <summary>
    ''' Intercepts mask changes before the base notification, so that a list already built for that
    ''' segment picks up the new mask. Properties other than the five masks pass straight through to
    ''' the base class.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
      Select Case propertyName
        Case _Segment1MaskProperty.Name
          ResetEditMask(propertyName, _Segment1ListProperty)
        Case _Segment2MaskProperty.Name
          ResetEditMask(propertyName, _Segment2ListProperty)
        Case _Segment3MaskProperty.Name
          ResetEditMask(propertyName, _Segment3ListProperty)
        Case _Segment4MaskProperty.Name
          ResetEditMask(propertyName, _Segment4ListProperty)
        Case _Segment5MaskProperty.Name
          ResetEditMask(propertyName, _Segment5ListProperty)
      End Select
      MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Keeps the segment structure as a contiguous run starting at segment 1. Segment 1's
    ''' description, InUse and Required flags are never writable. An InUse flag can change only when
    ''' three things hold: no [gl].[Segment] rows exist at that level, the previous segment is in
    ''' use, and the next one is not. So segments are switched on or off only at the end of the run;
    ''' with segments 1 to 3 in use, only Segment3InUse and Segment4InUse can qualify.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Select Case propertyName
        Case _Segment1DescriptionProperty.Name
          Return False
        Case _Segment2DescriptionProperty.Name
          Return Segment2InUse
        Case _Segment3DescriptionProperty.Name
          Return Segment3InUse
        Case _Segment4DescriptionProperty.Name
          Return Segment4InUse
        Case _Segment5DescriptionProperty.Name
          Return Segment5InUse
        Case _Segment1InUseProperty.Name
          Return False
        Case _Segment2InUseProperty.Name
          Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level2) AndAlso Segment1InUse AndAlso Segment3InUse = False
        Case _Segment3InUseProperty.Name
          Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level3) AndAlso Segment2InUse AndAlso Segment4InUse = False
        Case _Segment4InUseProperty.Name
          Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level4) AndAlso Segment3InUse AndAlso Segment5InUse = False
        Case _Segment5InUseProperty.Name
          Return CanWriteSegmentMask(Segment.SegmentPriorityLevel.Level5) AndAlso Segment4InUse
        Case _Segment1RequiredProperty.Name
          Return False
        ' A Required flag for segments 2 to 5 is writable only when CanChangeSegmentStructure
        ' reports that every account row already carries a value in that segment's column.
        Case _Segment2RequiredProperty.Name
          Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level2)
        Case _Segment3RequiredProperty.Name
          Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level3)
        Case _Segment4RequiredProperty.Name
          Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level4)
        Case _Segment5RequiredProperty.Name
          Return CanChangeSegmentStructure(Segment.SegmentPriorityLevel.Level5)
        Case _Segment2SortOrderProperty.Name
          Return Segment2InUse
        Case _Segment3SortOrderProperty.Name
          Return Segment3InUse
        Case _Segment4SortOrderProperty.Name
          Return Segment4InUse
        Case _Segment5SortOrderProperty.Name
          Return Segment5InUse
        ' Masks, the separator and Segment1SortOrder are not listed here, so the base class
        ' decides for them.
        Case Else
          Return MyBase.CanWriteProperty(propertyName)
      End Select
    End Function

    ''' <summary>
    ''' Returns True when [gl].[Segment] holds no rows for the level. The Static dictionary belongs
    ''' to this instance, so each level is queried at most once. Later database changes are not seen
    ''' until a new SegmentWizard is created.
    ''' </summary>
    Private Function CanWriteSegmentMask(ByVal value As Segment.SegmentPriorityLevel) As Boolean
      Static segmentNotInUse As New Dictionary(Of Segment.SegmentPriorityLevel, Boolean)

      If Not segmentNotInUse.ContainsKey(value) Then
        Dim result As Boolean = Data.ScalarCommand.Execute(Of Integer)( _
                                                      "SELECT COUNT(SegmentId) FROM [gl].[Segment] WHERE SegmentLevelId = @SegmentLevelId", _
                                                      "@SegmentLevelId", _
                                                      value) = 0

        segmentNotInUse.Add(value, result)
      End If
      Return segmentNotInUse.Item(value)
    End Function

    Private Function SegmentInUse(ByVal value As Segment.SegmentPriorityLevel) As Boolean
      Static inUse As New Dictionary(Of Segment.SegmentPriorityLevel, Boolean)

      If Not inUse.ContainsKey(value) Then

        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
            Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
          Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = String.Format("SELECT COUNT(Segment{0}) FROM [gl].[Account] WHERE Segment{0} IS NOT NULL",
                                            Convert.ToInt32(value))
            inUse.Add(value, CInt(cmd.ExecuteScalar) > 0)
          End Using
        End Using
      End If
      Return inUse.Item(value)
    End Function

    ''' <summary>
    ''' True when the count of non-null values in that segment's [gl].[Account] column equals the
    ''' total account count. With 120 accounts of which 120 have the segment set, the result is
    ''' True; with 119 it is False. An empty account table gives 0 = 0, which is also True. The
    ''' total and each level's answer are cached in this instance on first use.
    ''' </summary>
    Private Function CanChangeSegmentStructure(ByVal value As Segment.SegmentPriorityLevel) As Boolean
      Static canChange As New Dictionary(Of Segment.SegmentPriorityLevel, Boolean)
      Static totalAccounts As Integer = Data.ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1}", "AccountId", "[gl].[Account]"))

      If Not canChange.ContainsKey(value) Then

        Dim result As Boolean = Data.ScalarCommand.Execute(Of Integer)(
          String.Format("SELECT COUNT(Segment{0}) FROM {1} WHERE Segment{0} IS NOT NULL", Convert.ToInt32(value), "[gl].[Account]")) = totalAccounts

        canChange.Add(value, result)
      End If
      Return canChange.Item(value)

    End Function

    Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Each rule is attached to the matching property of all five segments. MaskRequired,
    ''' ValidateSortOrder and PreventDuplicateSortOrder only validate. PropertyChangesOnRequired,
    ''' PropertyChangesOnInUse and UpdateSortOrder write sibling properties through their setters,
    ''' which runs the rules attached to those siblings in turn.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnRequired, _Segment1RequiredProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnRequired, _Segment2RequiredProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnRequired, _Segment3RequiredProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnRequired, _Segment4RequiredProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnRequired, _Segment5RequiredProperty)

      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnInUse, _Segment1InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnInUse, _Segment2InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnInUse, _Segment3InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnInUse, _Segment4InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PropertyChangesOnInUse, _Segment5InUseProperty)

      ValidationRules.AddRule(Of SegmentWizard)(AddressOf MaskRequired, _Segment1MaskProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf MaskRequired, _Segment2MaskProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf MaskRequired, _Segment3MaskProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf MaskRequired, _Segment4MaskProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf MaskRequired, _Segment5MaskProperty)

      ValidationRules.AddRule(Of SegmentWizard)(AddressOf UpdateSortOrder, _Segment1InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf UpdateSortOrder, _Segment2InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf UpdateSortOrder, _Segment3InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf UpdateSortOrder, _Segment4InUseProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf UpdateSortOrder, _Segment5InUseProperty)

      ValidationRules.AddRule(Of SegmentWizard)(AddressOf ValidateSortOrder, _Segment1SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf ValidateSortOrder, _Segment2SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf ValidateSortOrder, _Segment3SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf ValidateSortOrder, _Segment4SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf ValidateSortOrder, _Segment5SortOrderProperty)

      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PreventDuplicateSortOrder, _Segment1SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PreventDuplicateSortOrder, _Segment2SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PreventDuplicateSortOrder, _Segment3SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PreventDuplicateSortOrder, _Segment4SortOrderProperty)
      ValidationRules.AddRule(Of SegmentWizard)(AddressOf PreventDuplicateSortOrder, _Segment5SortOrderProperty)

      ' Changing an InUse flag also reruns the rules on that segment's mask, so MaskRequired
      ' re-evaluates as soon as the segment is switched on or off.
      ValidationRules.AddDependentProperty(_Segment1InUseProperty, _Segment1MaskProperty)
      ValidationRules.AddDependentProperty(_Segment2InUseProperty, _Segment2MaskProperty)
      ValidationRules.AddDependentProperty(_Segment3InUseProperty, _Segment3MaskProperty)
      ValidationRules.AddDependentProperty(_Segment4InUseProperty, _Segment4MaskProperty)
      ValidationRules.AddDependentProperty(_Segment5InUseProperty, _Segment5MaskProperty)
    End Sub

    ''' <summary>
    ''' Runs when an InUse flag is checked. When the segment has just been switched off, its sort
    ''' order is reset to its own segment number; for example, clearing Segment4InUse sets
    ''' Segment4SortOrder to 4. The other sort orders are then rechecked, because their range and
    ''' duplicate results can change. Nothing is written unless RuleState is Active and the object
    ''' is dirty.
    ''' </summary>
    Private Shared Function UpdateSortOrder(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.Active Then Return True
      ' The segment number comes from stripping the Segment prefix and the InUse suffix, so
      ' Segment4InUse yields 4.
      Dim priorityIndex As Integer = Convert.ToInt32(e.PropertyName.Replace("Segment", "").Replace("InUse", ""))
      Dim sortOrderProperty As String = e.PropertyName.Replace("InUse", "SortOrder")
      If target.IsDirty Then
        ' Bypassing property checks lets the write go through even though CanWriteProperty denies
        ' SortOrder for a segment that is no longer in use.
        Using target.BypassPropertyChecks
          If Not Convert.ToBoolean(Csla.Utilities.CallByName(target, e.PropertyName, CallType.Get, Nothing)) Then
            'when a segment is no longer inuse the sort order needs to change
            Csla.Utilities.CallByName(target, sortOrderProperty, CallType.Let, priorityIndex)

            'which means other segment sort orders may be affected
            target.ValidationRules.CheckRules(_Segment1SortOrderProperty)
            ' Segment1SortOrder is rechecked unconditionally; each of the others is skipped only
            ' when it belongs to the segment just reset.
            If priorityIndex <> 2 Then target.ValidationRules.CheckRules(_Segment2SortOrderProperty)
            If priorityIndex <> 3 Then target.ValidationRules.CheckRules(_Segment3SortOrderProperty)
            If priorityIndex <> 4 Then target.ValidationRules.CheckRules(_Segment4SortOrderProperty)
            If priorityIndex <> 5 Then target.ValidationRules.CheckRules(_Segment5SortOrderProperty)
          End If
        End Using
      End If
      Return True
    End Function

    ''' <summary>
    ''' The upper bound is the number of the highest in-use segment, defaulting to 1. With segments
    ''' 1 to 3 in use, a Segment2SortOrder of 4 fails with "Sort order cannot be greater than 3". A
    ''' segment that is not in use always passes, whatever its value.
    ''' </summary>
    Private Shared Function ValidateSortOrder(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      Dim maxSortOrder As Integer = 1
      If target.Segment5InUse Then
        maxSortOrder = 5
      ElseIf target.Segment4InUse Then
        maxSortOrder = 4
      ElseIf target.Segment3InUse Then
        maxSortOrder = 3
      ElseIf target.Segment2InUse Then
        maxSortOrder = 2
      End If
      Dim inUse As String = e.PropertyName.Replace("SortOrder", "InUse")
      If Convert.ToBoolean(Csla.Utilities.CallByName(target, inUse, CallType.Get, Nothing)) AndAlso _
         Convert.ToInt32(Csla.Utilities.CallByName(target, e.PropertyName, CallType.Get, Nothing)) > maxSortOrder Then
        e.Description = String.Format("Sort order cannot be greater than {0}", maxSortOrder)
        Return False
      Else
        Return True
      End If

    End Function

    ''' <summary>
    ''' Marked NonSerialized, so a copy that crosses the data portal starts with the default False.
    ''' Marked NotUndoable, so undo neither saves nor restores it.
    ''' </summary>
    <NonSerialized(), NotUndoable()> _
    Private _cascadingSortOrder As Boolean

    ''' <summary>
    ''' Compares this segment's sort order with each of the other four, including segments not in
    ''' use. For example, if Segment2SortOrder and Segment3SortOrder are both 2, each fails with
    ''' "Duplicate value not allowed" once its rule runs.
    ''' </summary>
    Private Shared Function PreventDuplicateSortOrder(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      Dim fieldIndex As Integer = Convert.ToInt32(e.PropertyName.Replace("Segment", "").Replace("SortOrder", ""))
      ' This flag is held per SegmentWizard instance. It stops the cascade below from recursing.
      ' Rechecking another sort order runs this same rule again, which would otherwise cascade
      ' back to this one.

      For i As Integer = 1 To 5
        ' The sibling name is made by swapping the digit: with fieldIndex 2 and i 4,
        ' Segment2SortOrder becomes Segment4SortOrder. The method returns on the first clash, so
        ' the cascade below runs only when this segment has no duplicate.
        If i <> fieldIndex AndAlso _
           Convert.ToInt32(Csla.Utilities.CallByName(target, e.PropertyName, CallType.Get, Nothing)) = _
           Convert.ToInt32(Csla.Utilities.CallByName(target, e.PropertyName.Replace(fieldIndex.ToString, i.ToString), CallType.Get, Nothing)) Then
          e.Description = "Duplicate value not allowed"
          Return False
        End If
      Next
      ' After a successful check, the other four sort orders are rechecked. This clears any
      ' duplicate error they still carry against this segment's old value. Nested calls made
      ' during the cascade see the flag set and only do their own comparison, and the Finally
      ' block clears the flag even if a rule throws.
      If Not target._cascadingSortOrder Then
        target._cascadingSortOrder = True
        Try
          'unless another rule has disabled us we will cascade
          If (fieldIndex <> 1) Then target.ValidationRules.CheckRules(_Segment1SortOrderProperty)
          If (fieldIndex <> 2) Then target.ValidationRules.CheckRules(_Segment2SortOrderProperty)
          If (fieldIndex <> 3) Then target.ValidationRules.CheckRules(_Segment3SortOrderProperty)
          If (fieldIndex <> 4) Then target.ValidationRules.CheckRules(_Segment4SortOrderProperty)
          If (fieldIndex <> 5) Then target.ValidationRules.CheckRules(_Segment5SortOrderProperty)
        Finally
          target._cascadingSortOrder = False
        End Try
      End If
      Return True
    End Function

    ''' <summary>
    ''' When a Required flag becomes True, the matching InUse flag is forced True. Through InUse's
    ''' own rules, that makes the mask mandatory and reruns the sort order checks. Clearing Required
    ''' leaves InUse unchanged. Like the other writing rules, it acts only when RuleState is Active
    ''' and the object is dirty.
    ''' </summary>
    Private Shared Function PropertyChangesOnRequired(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.Active Then Return True
      If target.IsDirty Then
        Using target.BypassPropertyChecks
          Dim mask As String = e.PropertyName.Replace("Required", "Mask")
          Dim inUse As String = e.PropertyName.Replace("Required", "InUse")
          If Convert.ToBoolean(Csla.Utilities.CallByName(target, e.PropertyName, CallType.Get, Nothing)) Then
            Csla.Utilities.CallByName(target, inUse, CallType.Let, True)
          End If
        End Using
      End If
      Return True
    End Function

    ''' <summary>
    ''' Switching a segment off empties its mask and clears its Required flag, the reverse of
    ''' PropertyChangesOnRequired. Property checks are bypassed because CanWriteProperty may deny
    ''' Required for that segment. Switching a segment on writes nothing here.
    ''' </summary>
    Private Shared Function PropertyChangesOnInUse(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.Active Then Return True
      If target.IsDirty Then
        Using target.BypassPropertyChecks
          Dim mask As String = e.PropertyName.Replace("InUse", "Mask")
          Dim required As String = e.PropertyName.Replace("InUse", "Required")
          If Not Convert.ToBoolean(Csla.Utilities.CallByName(target, e.PropertyName, CallType.Get, Nothing)) Then
            Csla.Utilities.CallByName(target, mask, CallType.Let, "")
            Csla.Utilities.CallByName(target, required, CallType.Let, False)
          End If
        End Using
      End If
      Return True
    End Function

    ''' <summary>
    ''' A mask is mandatory only while its segment is in use; otherwise a null or empty mask passes.
    ''' The InUse property name is derived from the mask property's name.
    ''' </summary>
    Private Shared Function MaskRequired(ByVal target As SegmentWizard, ByVal e As RuleArgs) As Boolean
      Dim inUse As String = e.PropertyName.Replace("Mask", "InUse")
      If Convert.ToBoolean(Csla.Utilities.CallByName(target, inUse, CallType.Get, Nothing)) Then
        Return CommonRules.StringRequired(target, e)
      Else
        Return True
      End If
    End Function


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Throws SecurityException before touching the database when CanAccess fails. Otherwise
    ''' DataPortal_Create loads the current settings, so the new object carries existing data and
    ''' saving it goes through DataPortal_Insert.
    ''' </summary>
    Public Shared Function NewObject() As SegmentWizard
      If Not CanAccess() Then
        Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SegmentWizard).Name))
      End If
      Return DataPortal.Create(Of SegmentWizard)()
    End Function

    Private Sub New()
      ' Require use of factory methods
    End Sub

    ''' <summary>
    ''' Reads only the first row of [gl].[AccountSettings], and throws DoesNotExistException when
    ''' the table is empty. Values go in through LoadProperty, so no rules run and nothing is marked
    ''' dirty during the load.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
         Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0}", "[gl].[AccountSettings]")
          Using dr As Data.ExtendedSafeDataReader = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)

            If dr.Read Then

              With dr
                LoadProperty(_SegmentSeparatorProperty, .GetString("SegmentSeparator"))
                LoadProperty(_Segment1DescriptionProperty, .GetString("Segment1Description"))
                LoadProperty(_Segment1MaskProperty, .GetString("Segment1Mask"))
                LoadProperty(_Segment1RequiredProperty, .GetBoolean("Segment1Required"))
                LoadProperty(_Segment1SortOrderProperty, .GetInteger("Segment1SortOrder"))
                ' InUse is inferred from the mask: a null or empty mask leaves the flag at its
                ' default False, and anything else sets it True. The public getter is read here,
                ' so the test sees the mask loaded on the line above.
                If Not String.IsNullOrEmpty(Segment1Mask) Then LoadProperty(_Segment1InUseProperty, True)

                LoadProperty(_Segment2DescriptionProperty, .GetString("Segment2Description"))
                LoadProperty(_Segment2MaskProperty, .GetString("Segment2Mask"))
                LoadProperty(_Segment2RequiredProperty, .GetBoolean("Segment2Required"))
                LoadProperty(_Segment2SortOrderProperty, .GetInteger("Segment2SortOrder"))
                If Not String.IsNullOrEmpty(Segment2Mask) Then LoadProperty(_Segment2InUseProperty, True)

                LoadProperty(_Segment3DescriptionProperty, .GetString("Segment3Description"))
                LoadProperty(_Segment3MaskProperty, .GetString("Segment3Mask"))
                LoadProperty(_Segment3RequiredProperty, .GetBoolean("Segment3Required"))
                LoadProperty(_Segment3SortOrderProperty, .GetInteger("Segment3SortOrder"))
                If Not String.IsNullOrEmpty(Segment3Mask) Then LoadProperty(_Segment3InUseProperty, True)

                LoadProperty(_Segment4DescriptionProperty, .GetString("Segment4Description"))
                LoadProperty(_Segment4MaskProperty, .GetString("Segment4Mask"))
                LoadProperty(_Segment4RequiredProperty, .GetBoolean("Segment4Required"))
                LoadProperty(_Segment4SortOrderProperty, .GetInteger("Segment4SortOrder"))
                If Not String.IsNullOrEmpty(Segment4Mask) Then LoadProperty(_Segment4InUseProperty, True)

                LoadProperty(_Segment5DescriptionProperty, .GetString("Segment5Description"))
                LoadProperty(_Segment5MaskProperty, .GetString("Segment5Mask"))
                LoadProperty(_Segment5RequiredProperty, .GetBoolean("Segment5Required"))
                LoadProperty(_Segment5SortOrderProperty, .GetInteger("Segment5SortOrder"))
                If Not String.IsNullOrEmpty(Segment5Mask) Then LoadProperty(_Segment5InUseProperty, True)

              End With

            Else

              Throw New DoesNotExistException(Me.GetType)

            End If

          End Using
        End Using
      End Using

      ' Rules are checked once all fields are loaded, using the OnFetch state rather than Active.
      ' The writing rules require Active before they change anything. The validating rules have no
      ' such test and report broken values from the stored data.
      Me.CheckRules(ValidationRuleState.OnFetch)
    End Sub

#End Region


#Region " Common "

    ''' <summary>
    ''' Insert and Update share one path that ends in the same stored procedure call, and each runs
    ''' inside a TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Sends every segment's description, mask, Required flag and sort order to
    ''' [gl].[updateAccountSetting] in one call. InUse flags and the item lists are not sent, so a
    ''' segment's in-use state survives only through its mask. ReadProperty is used so the
    ''' CanWriteProperty locks do not affect what is read.
    ''' </summary>
    Private Sub DoInsertUpdate()

      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
          Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand


          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[gl].[updateAccountSetting]"


          With cmd
            If String.IsNullOrEmpty(SegmentSeparator) Then
              .Parameters.AddWithValue("@SegmentSeparator", DBNull.Value)
            Else
              .Parameters.AddWithValue("@SegmentSeparator", ReadProperty(_SegmentSeparatorProperty))
            End If
            .Parameters.AddWithValue("@Segment1Description", ReadProperty(_Segment1DescriptionProperty))
            .Parameters.AddWithValue("@Segment1Mask", ReadProperty(_Segment1MaskProperty))
            .Parameters.AddWithValue("@Segment1Required", ReadProperty(_Segment1RequiredProperty))
            .Parameters.AddWithValue("@Segment1SortOrder", ReadProperty(_Segment1SortOrderProperty))
            .Parameters.AddWithValue("@Segment2Description", ReadProperty(_Segment2DescriptionProperty))
            .Parameters.AddWithValue("@Segment2Mask", ReadProperty(_Segment2MaskProperty))
            .Parameters.AddWithValue("@Segment2Required", ReadProperty(_Segment2RequiredProperty))
            .Parameters.AddWithValue("@Segment2SortOrder", ReadProperty(_Segment2SortOrderProperty))
            .Parameters.AddWithValue("@Segment3Description", ReadProperty(_Segment3DescriptionProperty))
            .Parameters.AddWithValue("@Segment3Mask", ReadProperty(_Segment3MaskProperty))
            .Parameters.AddWithValue("@Segment3Required", ReadProperty(_Segment3RequiredProperty))
            .Parameters.AddWithValue("@Segment3SortOrder", ReadProperty(_Segment3SortOrderProperty))
            .Parameters.AddWithValue("@Segment4Description", ReadProperty(_Segment4DescriptionProperty))
            .Parameters.AddWithValue("@Segment4Mask", ReadProperty(_Segment4MaskProperty))
            .Parameters.AddWithValue("@Segment4Required", ReadProperty(_Segment4RequiredProperty))
            .Parameters.AddWithValue("@Segment4SortOrder", ReadProperty(_Segment4SortOrderProperty))
            .Parameters.AddWithValue("@Segment5Description", ReadProperty(_Segment5DescriptionProperty))
            .Parameters.AddWithValue("@Segment5Mask", ReadProperty(_Segment5MaskProperty))
            .Parameters.AddWithValue("@Segment5Required", ReadProperty(_Segment5RequiredProperty))
            .Parameters.AddWithValue("@Segment5SortOrder", ReadProperty(_Segment5SortOrderProperty))

            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

            .ExecuteNonQuery()

            ' The log entry is written only after the procedure call returns without an exception.
            ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Edit)

          End With
        End Using
      End Using
    End Sub
#End Region

    ''' <summary>
    ''' Applies the current value of the named mask property to the list's edit mask, but only if
    ''' the list has been built. A list not yet built picks up the mask when it is first read.
    ''' </summary>
    Private Sub ResetEditMask(ByVal PropertyName As String,
                              ByVal ListProperty As PropertyInfo(Of SegmentWizardItemList))

      If FieldManager.FieldExists(ListProperty) Then
        ReadProperty(ListProperty).ResetEditMask(CStr(Csla.Utilities.CallByName(Me, PropertyName, CallType.Get, Nothing)))
      End If
    End Sub


    ''' <summary>
    ''' Fixed text and, below, a fixed Id of 1 for ILockableObject, so every SegmentWizard instance
    ''' presents the same lock identity.
    ''' </summary>
    Private ReadOnly Property Description As String Implements ILockableObject.Description
      Get
        Return "Segment Wizard"
      End Get
    End Property

    Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
      Get
        Return 1
      End Get
    End Property
  End Class

End Namespace
