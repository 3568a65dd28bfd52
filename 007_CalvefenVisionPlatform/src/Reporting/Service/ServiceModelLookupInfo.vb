' Holds one service model for check-list lookups, filled from a reader row and exposed through
' IComboCheckedList. The private constructor leaves GetObject as the way to get an instance.
' GetObject calls DataPortal.FetchChild, which runs Child_Fetch to copy the row's ServiceModelId,
' Code, Description and IsActive into read-only fields.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Csla


Namespace Reporting.Service

  <Serializable()>
  Public NotInheritable Class ServiceModelLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of ServiceModelLookupInfo)
    Implements IComboCheckedList

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
      Get
        Return _Id
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
      Get
        Return _Description
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
      Get
        Return _Code
      End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
      Get
        Return _Active
      End Get
    End Property
#End Region

#Region " Factory Methods "

    Private Sub New()
      'disable
    End Sub

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As ServiceModelLookupInfo
      Return DataPortal.FetchChild(Of ServiceModelLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("ServiceModelId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        ' Active reports the row's IsActive value as read; this class does no filtering of its
        ' own.
        _Active = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

  End Class

End Namespace
