' Holds one service item as a read-only lookup entry, filled from a single data reader row through
' the CSLA child data portal. GetObject hands the current row to DataPortal.FetchChild, which
' creates the object and runs Child_Fetch. The private constructor leaves that as the route for
' building instances.
Imports Csla
Imports Csla.Security
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.CoreExtensions
Imports Calvefen.Vision.Platform.Service.Enquiry
Imports Calvefen.Vision.Platform.Reporting

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceItemLookupInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemLookupInfo)
        Implements ILookupInfo, IComboCheckedList

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code As String Implements ILookupInfo.Code, IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description As String Implements ILookupInfo.Description, IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property

        ''' <summary>
        ''' Customer and UniqueIdentifier are auto-implemented read-only properties; Child_Fetch
        ''' assigns their compiler-generated backing fields _Customer and _UniqueIdentifier.
        ''' </summary>
        Public ReadOnly Property Customer As Integer
        Public ReadOnly Property UniqueIdentifier As String

#End Region

#Region "Factory"

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ServiceItemLookupInfo
            Return DataPortal.FetchChild(Of ServiceItemLookupInfo)(dr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Reads only the current row and never advances the reader; the column names must match
        ''' those selected by ServiceItemLookupInfoList. CustomerId lands in Customer and IsActive
        ''' lands in Active.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceItemId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                _Customer = .GetInteger("CustomerId")
                _UniqueIdentifier = .GetString("UniqueIdentifier")
            End With
        End Sub

#End Region

    End Class

End Namespace
