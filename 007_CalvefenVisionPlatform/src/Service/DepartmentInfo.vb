' Holds one read-only department row as an item of DepartmentInfoList, built from the current row
' of a reader that the list has already advanced. GetObject passes the reader to the data portal's
' child fetch, which calls Child_Fetch to copy four columns into plain fields.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Service
    <Serializable()>
    Public NotInheritable Class DepartmentInfo
        Inherits CalvefenReadOnlyBase(Of DepartmentInfo)

#Region " Business Properties and Methods "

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

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the list's fetch, creates items. The
        ''' reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DepartmentInfo
            Return DataPortal.FetchChild(Of DepartmentInfo)(dr)
        End Function

#End Region

#Region " Database Interaction "

#Region " Data-Access Methods "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Values go into plain fields rather than registered properties, so nothing here
                ' tracks changes. The column names match those returned by SELECT * on
                ' [sv].[Department].
                _Id = .GetInteger("DepartmentId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

#End Region

    End Class
End Namespace
