' Holds one read-only lookup entry for a sales representative: id, code, name and active flag,
' filled from a reader row by Child_Fetch. SalesRepresentativeLookupInfoList creates these
' entries. The same values are exposed through ILookupInfo and IWebLookupInfo with private
' explicit implementations. In both interfaces Name serves as the Description.
Imports Csla.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors
  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeLookupInfo
    Inherits CalvefenReadOnlyBase(Of SalesRepresentativeLookupInfo)
    Implements ILookupInfo
    Implements IWebLookupInfo 


#Region " Properties "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String
      Get
        Return _Code
      End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name() As String
      Get
        Return _Name
      End Get
    End Property

    Private _IsActive As Boolean
    ''' <summary>
    ''' Active implements IWebLookupInfo.Active directly; ILookupInfo has no matching member here.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
      Get
        Return _IsActive
      End Get
    End Property


#End Region


    Private Sub New()
      ' prevent direct creation

    End Sub

#Region " Factory Methods "
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As SalesRepresentativeLookupInfo
      Return DataPortal.FetchChild(Of SalesRepresentativeLookupInfo)(dr)
    End Function
#End Region
#Region " Data Access - by SQLDataReader "


    ''' <summary>
    ''' These column names must match the SELECT list in
    ''' SalesRepresentativeLookupInfoList.DataPortal_Fetch.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("SalesRepresentativeId")
        _Code = .GetString("Code")
        _Name = .GetString("Name")
        _IsActive = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

    #Region " Explicit Interface Definitions "

    ''' <summary>
    ''' The interface members are private, so callers reach them only through an ILookupInfo or
    ''' IWebLookupInfo reference; each one forwards to the public property.
    ''' </summary>
    Private ReadOnly Property ILookupInfo_Id As Integer Implements ILookupInfo.Id
      Get
        Return Id
      End Get
    End Property

    Private ReadOnly Property ILookupInfo_Code As String Implements ILookupInfo.Code
      Get
        Return Code
      End Get
    End Property

    ''' <summary>
    ''' A lookup has no separate description, so the representative's name is used.
    ''' </summary>
    Private ReadOnly Property ILookupInfo_Description As String Implements ILookupInfo.Description
      Get
        Return Name
      End Get
    End Property

    Private ReadOnly Property IWebLookupInfo_Id As Integer Implements IWebLookupInfo.Id
      Get
        Return Id
      End Get
    End Property

    Private ReadOnly Property IWebLookupInfo_Code As String Implements IWebLookupInfo.Code
      Get
        Return Code
      End Get
    End Property

    ''' <summary>
    ''' The web lookup uses the same name-as-description mapping as ILookupInfo.
    ''' </summary>
    Private ReadOnly Property IWebLookupInfo_Description As String Implements IWebLookupInfo.Description
      Get
        Return Name
      End Get
    End Property

    #End Region

  End Class
End Namespace
