' Holds one staff member as a read-only lookup entry: id, code, a display description and two
' activity flags. Parent lists create it through GetObject, which routes the current reader row
' through the data portal's child fetch into Child_Fetch. Nothing changes the values after that
' fetch.
Imports Csla

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of StaffLookupInfo)
        Implements ILookupInfo

#Region " Business Methods "


        ''' <summary>
        ''' The code, description and Id values back the ILookupInfo members, so any consumer that
        ''' only knows that interface sees staff through them.
        ''' </summary>
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _JobActive As Boolean
        Private _ServiceActive As Boolean

        Public Overloads Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property JobActive() As Boolean
            Get
                Return _JobActive
            End Get
        End Property

        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return _ServiceActive
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the row the reader is currently on. The caller must already have called Read
        ''' and must not advance the reader until this returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As StaffLookupInfo

            Return DataPortal.FetchChild(Of StaffLookupInfo)(dr)

        End Function

        Private Overloads Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("StaffId")
                _Code = .GetString("Code")
                ' Description is the first and last name joined by one space. For example,
                ' FirstName "A" and LastName "B" give "A B", and an empty first name leaves a
                ' leading space, as in " B".
                _Description = String.Format("{0} {1}", _
                                             .GetString("FirstName"), _
                                             .GetString("LastName"))
                ' The two flags are copied separately, so a staff member can be active for jobs
                ' but not for service, or the other way round.
                _JobActive = .GetBoolean("JobActive")
                _ServiceActive = .GetBoolean("ServiceActive")

            End With

        End Sub
#End Region

    End Class

End Namespace
