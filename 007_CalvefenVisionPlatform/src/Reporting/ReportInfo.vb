' Describes one report entry: its name, a key, its group, an access flag, a tooltip, an icon, and
' three types (dialogue, platform object, report object). Every factory ends in the private
' constructor. The group-specific factories differ only in the ReportGroup value and the
' enabled/disabled icon pair they pass, and they derive Key from the dialogue type's full name.
' The generic GetObject instead asks the current principal whether the platform type may be
' accessed. All properties are read-only, so an entry does not change after it is built.
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting
    Public Class ReportInfo
        Implements IReportInfo

#Region "Properties"

        Private _reportName As String
        Public ReadOnly Property ReportName() As String Implements IReportInfo.ReportName
            Get
                Return _reportName
            End Get
        End Property

        Private _key As String
        ''' <summary>
        ''' The group factories and both GetReportObject overloads set this to the dialogue type's
        ''' FullName, or to "" when that type is Nothing. The generic GetObject sets it to V's full
        ''' name. Nothing here makes keys unique.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements IReportInfo.Key
            Get
                Return _key
            End Get
        End Property

        Private _groupName As String
        ''' <summary>
        ''' For the ReportGroup overloads this is the friendly form of GroupEnum's name. For
        ''' GetReportObject it is the caller's text, while GroupEnum stays Common.
        ''' </summary>
        Public ReadOnly Property GroupName() As String Implements IReportInfo.GroupName
            Get
                Return _groupName
            End Get
        End Property

        Private _groupEnum As Core.Enumerations.ReportGroup?
        ''' <summary>
        ''' Nullable in type, but the only constructor always assigns it, so entries built here
        ''' never return Nothing.
        ''' </summary>
        Public ReadOnly Property GroupEnum() As Core.Enumerations.ReportGroup? Implements IReportInfo.GroupEnum
            Get
                Return _groupEnum
            End Get
        End Property

        Private _canView As Boolean
        ''' <summary>
        ''' The factories also use this flag to choose the disabled icon when it is False.
        ''' </summary>
        Public ReadOnly Property CanView() As Boolean Implements IReportInfo.CanView
            Get
                Return _canView
            End Get
        End Property

        Private _toolTipText As String
        Public ReadOnly Property ToolTipText() As String Implements IReportInfo.ToolTipText
            Get
                Return _toolTipText
            End Get
        End Property

        Private _reportDialogueType As Type
        Public ReadOnly Property ReportDialogueType() As Type Implements IReportInfo.ReportDialogueType
            Get
                Return _reportDialogueType
            End Get
        End Property

        Private _imageIndex As Core.Enumerations.ReportIcon
        ''' <summary>
        ''' Holds a ReportIcon enum value rather than a plain number; the factories pick it from an
        ''' enabled/disabled pair according to CanView.
        ''' </summary>
        Public ReadOnly Property ImageIndex() As Core.Enumerations.ReportIcon Implements IReportInfo.ImageIndex
            Get
                Return _imageIndex
            End Get
        End Property

        Private _reportPlatformType As Type
        ''' <summary>
        ''' The generic GetObject fills this with a ReportingBusinessBase type; the other factories
        ''' accept any Type, including Nothing.
        ''' </summary>
        Public ReadOnly Property ReportPlatformType() As Type Implements IReportInfo.ReportPlatformType
            Get
                Return _reportPlatformType
            End Get
        End Property

        Private _reportObjectType As Type
        Public ReadOnly Property ReportObjectType() As Type Implements IReportInfo.ReportObjectType
            Get
                Return _reportObjectType
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Files the report under GeneralLedger. For example, CanView = False picks
        ''' GeneralLedgerDisabled, and a dialogue type of Nothing gives Key = "". The factories
        ''' below repeat this shape with their own group and icon pair.
        ''' </summary>
        Public Shared Function GetGeneralLedgerReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            ' Passing a ReportGroup value selects the public GetObject overload, so GroupName
            ' becomes the friendly form of the enum name.
            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.GeneralLedger,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.GeneralLedger, Core.Enumerations.ReportIcon.GeneralLedgerDisabled))
        End Function

        ''' <summary>
        ''' Same shape, under Creditors with the Creditor icon pair.
        ''' </summary>
        Public Shared Function GetCreditorReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Creditors,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.Creditor, Core.Enumerations.ReportIcon.CreditorDisabled))
        End Function

        ''' <summary>
        ''' Same shape, under Debtors with the Debtor icon pair.
        ''' </summary>
        Public Shared Function GetDebtorReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Debtors,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.Debtor, Core.Enumerations.ReportIcon.DebtorDisabled))
        End Function

        ''' <summary>
        ''' Same shape, under Inventory with the Inventory icon pair.
        ''' </summary>
        Public Shared Function GetInventoryReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Inventory,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.Inventory, Core.Enumerations.ReportIcon.InventoryDisabled))
        End Function

        ''' <summary>
        ''' Same shape; the group is named Jobs while the icons are the JobCosting pair.
        ''' </summary>
        Public Shared Function GetJobCostingReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Jobs,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.JobCosting, Core.Enumerations.ReportIcon.JobCostingDisabled))
        End Function

        ''' <summary>
        ''' Uses ReportGroup.Common, the same group and icons that GetReportObject produces, but
        ''' takes GroupName from the enum's friendly name instead of caller text.
        ''' </summary>
        Public Shared Function GetCommonReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Common,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.Common, Core.Enumerations.ReportIcon.CommonDisabled))
        End Function


        ''' <summary>
        ''' Same shape, under FixedAssets with the FixedAssets icon pair.
        ''' </summary>
        Public Shared Function GetFixedAssetsReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.FixedAssets,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.FixedAssets, Core.Enumerations.ReportIcon.FixedAssetsDisabled))
        End Function

        ''' <summary>
        ''' Same shape, under Service with the Service icon pair.
        ''' </summary>
        Public Shared Function GetServiceReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.Service,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.Service, Core.Enumerations.ReportIcon.ServiceDisabled))
        End Function

        ''' <summary>
        ''' The group enum is CRM while the icons are the ContactManagement pair, so the group name
        ''' is derived from the CRM member name.
        ''' </summary>
        Public Shared Function GetContactManagementReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            Return GetObject(
              ReportName,
              If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
              Core.Enumerations.ReportGroup.CRM,
              CanView,
              ToolTipText,
              ReportDialogueType,
              ReportPlatform,
              reportObject,
              If(CanView, Core.Enumerations.ReportIcon.ContactManagement, Core.Enumerations.ReportIcon.ContactManagementDisabled))
        End Function

        ''' <summary>
        ''' For reports outside the fixed groups: GroupText becomes GroupName verbatim, while
        ''' GroupEnum is Common and the icons are the Common pair.
        ''' </summary>
        Public Shared Function GetReportObject(
          ByVal ReportName As String,
          ByVal CanView As Boolean,
          ByVal ToolTipText As String,
          ByVal GroupText As String,
          ByVal ReportDialogueType As Type,
          ByVal ReportPlatform As Type,
          ByVal reportObject As Type) As ReportInfo

            ' Because GroupText is a String, this call binds to the private GetObject overload
            ' that keeps the custom group text.
            Return GetObject(
                ReportName,
                If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName),
                GroupText,
                CanView,
                ToolTipText,
                ReportDialogueType,
                ReportPlatform,
                reportObject,
                If(CanView, Core.Enumerations.ReportIcon.Common, Core.Enumerations.ReportIcon.CommonDisabled))
        End Function


        ''' <summary>
        ''' Keeps the caller's group text but fixes GroupEnum to Common, so such entries share
        ''' GroupEnum with GetCommonReportObject entries even though their GroupName differs.
        ''' </summary>
        Private Shared Function GetObject(ByVal ReportName As String, ByVal Key As String, ByVal GroupName As String, ByVal CanView As Boolean, ByVal ToolTipText As String, ByVal ReportDialogueType As Type, ByVal ReportPlatform As Type, ByVal reportObject As Type, ByVal ImageIndex As Core.Enumerations.ReportIcon) As ReportInfo
            Return New ReportInfo(ReportName, Key, Core.Enumerations.ReportGroup.Common, GroupName, CanView, ToolTipText, ReportDialogueType, ReportPlatform, reportObject, ImageIndex)
        End Function

        ''' <summary>
        ''' Shorter overload with no tooltip parameter. ToolTipText is set to "" and the entry is
        ''' constructed directly; otherwise it matches the seven-argument GetReportObject.
        ''' </summary>
        Public Shared Function GetReportObject(ByVal ReportName As String, ByVal CanView As Boolean, ByVal GroupText As String, ByVal ReportDialogueType As Type, ByVal ReportPlatform As Type, ByVal reportObject As Type) As ReportInfo
            Return New ReportInfo(ReportName, If(ReportDialogueType Is Nothing, "", ReportDialogueType.FullName), Core.Enumerations.ReportGroup.Common, GroupText, CanView, "", ReportDialogueType, ReportPlatform, reportObject, If(CanView, Core.Enumerations.ReportIcon.Common, Core.Enumerations.ReportIcon.CommonDisabled))
        End Function


        ''' <summary>
        ''' Builds an entry from types alone: V is the dialogue type and also supplies Key, R is the
        ''' platform type, and O is the report object type. ToolTipText is empty, and the icon is
        ''' used as given rather than switched on CanView.
        ''' </summary>
        Public Shared Function GetObject(Of V, R As ReportingBusinessBase(Of R), O)(ByVal ReportName As String, ByVal ReportGroup As Core.Enumerations.ReportGroup, ByVal ImageIndex As Core.Enumerations.ReportIcon) As ReportInfo
            ' Access is decided per platform type name by the current principal's CanAccessObject,
            ' so the result depends on the principal in place at call time.
            Dim CanView = Security.Principal.CurrentPrincipal.CanAccessObject(GetType(R).FullName)
            Return ReportInfo.GetObject(ReportName, GetType(V).FullName, ReportGroup, CanView, "", GetType(V), GetType(R), GetType(O), ImageIndex)
        End Function


        ''' <summary>
        ''' GroupName is derived, not passed: ReportGroup.ToString gives the member name, which
        ''' ToFriendlyName turns into display text.
        ''' </summary>
        Public Shared Function GetObject(ByVal ReportName As String, ByVal Key As String, ByVal ReportGroup As Core.Enumerations.ReportGroup, ByVal CanView As Boolean, ByVal ToolTipText As String, ByVal ReportDialogueType As Type, ByVal ReportPlatform As Type, ByVal reportObject As Type, ByVal ImageIndex As Core.Enumerations.ReportIcon) As ReportInfo
            Return New ReportInfo(ReportName, Key, ReportGroup, ReportGroup.ToString.ToFriendlyName, CanView, ToolTipText, ReportDialogueType, ReportPlatform, reportObject, ImageIndex)
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The only constructor, so every factory above ends here. It copies its arguments without
        ''' checks, so Nothing types and empty strings are stored as given.
        ''' </summary>
        Private Sub New(ByVal ReportName As String, ByVal Key As String, ByVal ReportGroup As Core.Enumerations.ReportGroup, ByVal GroupName As String, ByVal CanView As Boolean, ByVal ToolTipText As String, ByVal ReportDialogueType As Type, ByVal ReportPlatform As Type, ByVal reportObject As Type, ByVal ImageIndex As Core.Enumerations.ReportIcon)
            Me._reportName = ReportName
            Me._key = Key
            Me._groupEnum = ReportGroup
            Me._groupName = GroupName
            Me._canView = CanView
            Me._toolTipText = ToolTipText
            Me._reportDialogueType = ReportDialogueType
            Me._reportPlatformType = ReportPlatform
            Me._reportObjectType = reportObject
            Me._imageIndex = ImageIndex
        End Sub

#End Region

    End Class
End Namespace
