' Describes one recorded change on a case file as display text. It carries the link type, the
' entity type and id, an action sentence and, optionally, a header naming who made the changes and
' when. CaseFileActionsList decides per row whether the header is filled, passing that choice
' through GetObject into Child_Fetch. Rows fetched without a header leave HeaderActions unset.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction

    <Serializable()> _
    Public Class CaseFileActions
        Inherits CalvefenReadOnlyBase(Of CaseFileActions)

#Region " Properties "

        Private Shared ReadOnly _HeaderActionsProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.HeaderActions)
        Public ReadOnly Property HeaderActions As String
            Get
                Return GetProperty(_HeaderActionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActionsProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.Actions)
        Public ReadOnly Property Actions As String
            Get
                Return GetProperty(_ActionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _LinkTypeProperty As PropertyInfo(Of CaseFileActionsLinkType) = _
                               RegisterProperty(Of CaseFileActionsLinkType)(Function(c) c.LinkType)
        Public ReadOnly Property LinkType As CaseFileActionsLinkType
            Get
                Return GetProperty(_LinkTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _EntityTypeProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.EntityType)
        Public ReadOnly Property EntityType As String
            Get
                ' Stores the raw column text and converts it to a friendly name on every read, not
                ' at load time.
                Return GetProperty(_EntityTypeProperty).ToFriendlyName
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
                               RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Shared Methods "

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal header As Boolean) As CaseFileActions
            Return DataPortal.FetchChild(Of CaseFileActions)(edr, header)
        End Function

#End Region

#Region " DataAccess Methods "

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal header As Boolean)

            ' LinkType is loaded first because the branch below reads it back through the
            ' property.
            LoadProperty(_LinkTypeProperty, edr.GetEnum(Of CaseFileActionsLinkType)("LinkType"))
            LoadProperty(_EntityTypeProperty, edr.GetString("EntityType"))
            LoadProperty(_IdProperty, edr.GetInteger("EntityId"))

            ' For Username u, DateDay d and DateTime t this produces "u made the following changes
            ' on the d at t". The day and time arrive already formatted as strings.
            If header Then
                LoadProperty(_HeaderActionsProperty, String.Format("{0} made the following changes on the {1} at {2}", _
                                                                   edr.GetString("Username"), _
                                                                   edr.GetString("DateDay"), _
                                                                   edr.GetString("DateTime")))
            End If

            ' There are three outcomes. Creation gives the fixed text "Creation". Maintenance
            ' gives "Changed <entity> to <code description>". Every other link type gives "Linked
            ' <entity> <code description>". In both sentences the entity type is friendly-named
            ' and then lowercased.
            If LinkType = CaseFileActionsLinkType.Creation Then
                LoadProperty(_ActionsProperty, "Creation")
            ElseIf LinkType <> CaseFileActionsLinkType.Maintenance Then
                LoadProperty(_ActionsProperty, String.Format("Linked {0} {1}", _
                                                             edr.GetString("EntityType").ToFriendlyName.ToLower(), _
                                                             edr.GetString("CodeDescription")))
            Else
                LoadProperty(_ActionsProperty, String.Format("Changed {0} to {1}", _
                                                             edr.GetString("EntityType").ToFriendlyName.ToLower(), _
                                                             edr.GetString("CodeDescription")))
            End If

        End Sub

#End Region

    End Class

End Namespace
