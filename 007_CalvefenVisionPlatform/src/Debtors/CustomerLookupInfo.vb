' Provides a lightweight customer item for lookups and checked combo lists, carrying Id, Code,
' Name, the active and prospective flags, and the head office Id. It satisfies ILookupInfo and
' IComboCheckedList by mapping Name to Description and the active flag to Active. Items are
' normally created by GetObject from a reader row through Child_Fetch, while GetAllObject builds a
' fixed All Customers entry in memory.
Option Strict On
Option Explicit On
Imports System
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors
    <Serializable()> _
    Public NotInheritable Class CustomerLookupInfo
        Inherits CalvefenReadOnlyBase(Of CustomerLookupInfo)
        Implements ILookupInfo, IComboCheckedList

#Region " Business Methods "

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _name As String
        ''' <summary>
        ''' Name serves as Description for both interfaces.
        ''' </summary>
        Public ReadOnly Property Name() As String Implements ILookupInfo.Description, IComboCheckedList.Description
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Stays False until Child_Fetch or the four-argument constructor sets it; it is exposed as
        ''' Active.
        ''' </summary>
        Private _isActive As Boolean = False
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _isActive
            End Get
        End Property

        ''' <summary>
        ''' Not set by the four-argument constructor, so the All Customers entry reports False.
        ''' </summary>
        Private _isProspective As Boolean = False
        Public ReadOnly Property IsProspective() As Boolean
            Get
                Return _isProspective
            End Get
        End Property

        ''' <summary>
        ''' Left at 0 for the All Customers entry, because that constructor does not set it.
        ''' </summary>
        Private _HeadOfficeId As Integer
        Public ReadOnly Property HeadOfficeId As Integer
            Get
                Return _HeadOfficeId
            End Get
        End Property

#End Region

#End Region

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="CustomerLookupInfo" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader</param>
        ''' <returns>A <see cref="CustomerLookupInfo" /> object</returns>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerLookupInfo
            ' FetchChild creates the item and runs Child_Fetch on the current row; the caller
            ' advances the reader.
            Return DataPortal.FetchChild(Of CustomerLookupInfo)(dr)
        End Function

        Public Shared Function GetAllObject() As CustomerLookupInfo
            ' Returns a new entry on each call, with Id -1, code "0", description All Customers
            ' and Active True; nothing is read from the database.
            Return New CustomerLookupInfo(-1, "0", "All Customers", True)
        End Function

        ''' <summary>
        ''' Used by GetAllObject to build an entry without a reader.
        ''' </summary>
        Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal active As Boolean)
            _Id = id
            _code = code
            _name = description
            _isActive = active
        End Sub

        ''' <summary>
        ''' Loads the object from the database, based on given SafeDataReader.
        ''' </summary>
        ''' <param name="edr">The SafeDataReader.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' These column names match the SELECT list built by CustomerLookupInfoList.
                _Id = .GetInteger("CustomerId")
                _code = .GetString("Code")
                _name = .GetString("Name")
                _isActive = .GetBoolean("IsActive")
                _isProspective = .GetBoolean("IsProspective")
                _HeadOfficeId = .GetInteger("HeadOfficeId")
            End With
        End Sub

    End Class
End Namespace
