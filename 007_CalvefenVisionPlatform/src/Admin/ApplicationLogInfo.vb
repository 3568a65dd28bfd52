' Holds one read-only row of the application log, filled from a data reader that a list's fetch
' loop is already advancing. GetObject hands the reader to the data portal, which calls
' Child_Fetch to copy the current row's columns into fields. The object type and action names pass
' through ToFriendlyName. A single display string for the logged object is built from its code and
' description columns.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Admin

<Serializable()> Public Class ApplicationLogInfo
  Inherits CalvefenReadOnlyBase(Of ApplicationLogInfo)

  Private _Id, _ObjectId, _ActionId As Integer
  Private _Object, _ObjectType, _ApplicationVersion, _UserName, _MachineName, _ActionCode, _WindowsUser As String
  Private _ActionTime As Date?

  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return _Id
    End Get
  End Property

  Public ReadOnly Property ObjectId() As Integer
    Get
      Return _ObjectId
    End Get
  End Property

  Public ReadOnly Property [Object]() As String
    Get
      Return _Object
    End Get
  End Property

  Public ReadOnly Property ObjectType() As String
    Get
      Return _ObjectType
    End Get
  End Property

  Public ReadOnly Property ActionId() As Integer
    Get
      Return _ActionId
    End Get
  End Property

  Public ReadOnly Property ApplicationVersion() As String
    Get
      Return _ApplicationVersion
    End Get
  End Property

  Public ReadOnly Property UserName() As String
    Get
      Return _UserName
    End Get
  End Property

  Public ReadOnly Property MachineName() As String
    Get
      Return _MachineName
    End Get
  End Property

  Public ReadOnly Property WindowsUser() As String
    Get
      Return _WindowsUser
    End Get
  End Property

  Public ReadOnly Property ActionTime() As Date?
    Get
      Return _ActionTime
    End Get
  End Property

  Public ReadOnly Property ActionCode() As String
    Get
      Return _ActionCode
    End Get
  End Property

#Region "Factory Methods"

  Private Sub New()

  End Sub

  Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ApplicationLogInfo

    ' Only the current row is read; the caller must already have called Read and keeps ownership
    ' of the reader.
    Return DataPortal.FetchChild(Of ApplicationLogInfo)(dr)

  End Function

#End Region

#Region "Data Access"

  Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

    With dr

      _Id = .GetInteger("ApplicationLogId")
      _ObjectId = .GetInteger("ObjectId")
      ' This must be set before the BuildObjectString call below, which reads the ObjectType
      ' property.
      _ObjectType = .GetString("ObjectType").ToFriendlyName()
      _ActionId = .GetInteger("ActionId")
      _ApplicationVersion = .GetString("ApplicationVersion")
      _UserName = .GetString("UserName")
      _MachineName = .GetString("MachineName")
      _WindowsUser = .GetString("WindowsUser")
      _ActionTime = .GetDateTime("ActionTime")
      _ActionCode = .GetString("ApplicationLogAction").ToFriendlyName()

      ' The code and description columns are not kept on their own; they only feed this display
      ' string.
      _Object = BuildObjectString(ObjectType, .GetString("ObjectCode"), .GetString("ObjectDescription"))

    End With

  End Sub

  Private Function BuildObjectString(ByVal objectType As String, ByVal code As String, ByVal description As String) As String

		' There are three cases. If the friendly type equals "Defaults" in any casing, the
		' description is split on dots and the last part that differs from the type is used; e.g.
		' "Defaults.Pricing" gives the friendly form of "Pricing". Otherwise code "C01" with
		' description "Cash" gives "C01 (Cash)". If either value is empty, the other one is
		' returned, and the description is returned when the code is empty.
		Return If(objectType.ToUpper().Equals("DEFAULTS"), description.Split(".").Last(Function(s) Not s.Equals(objectType)).ToFriendlyName(),
			If(Not String.IsNullOrEmpty(code) AndAlso Not String.IsNullOrEmpty(description), String.Format("{0} ({1})", code, description),
			If(Not String.IsNullOrEmpty(code), code, description)))
	End Function
	

#End Region

End Class

End Namespace
