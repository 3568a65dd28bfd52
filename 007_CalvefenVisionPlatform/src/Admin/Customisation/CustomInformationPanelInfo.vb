Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Customisation

  ''' <summary>
  ''' Read-only list row holding a panel's key, description, active and system flags, and the object
  ''' type as display text instead of the enum.
  ''' </summary>
  <Serializable()>
  Public Class CustomInformationPanelInfo
    Inherits CalvefenReadOnlyBase(Of CustomInformationPanelInfo)

#Region " Business Methods "

    Private _Id As Integer
    Private _Description As String
    Private _Active As Boolean
    Private _System As Boolean
    Private _ObjectType As String

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return _Description
      End Get
    End Property

    Public ReadOnly Property Active As Boolean
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property System As Boolean
      Get
        Return _System
      End Get
    End Property

    Public ReadOnly Property ObjectType() As String
      Get
        Return _ObjectType
      End Get
    End Property

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Fetches through the data portal with the reader itself as criteria; the reader must already
    ''' be on a row, as the list loops ensure.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As CustomInformationPanelInfo
      Return DataPortal.Fetch(Of CustomInformationPanelInfo)(dr)
    End Function

    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the custom information panel entry from the reader
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

      With dr
        _Id = .GetInteger("CustomDataLookupId")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
        _System = .GetBoolean("IsSystem")
        ' The numeric ObjectTypeId is read as the enum, then its name is turned into display text
        ' by ToFriendlyName, so this property holds text, not the enum value.
        _ObjectType = .GetEnum(Of Core.Enumerations.ObjectType)("ObjectTypeId").ToString.ToFriendlyName
      End With

    End Sub


#End Region

  End Class

End Namespace
