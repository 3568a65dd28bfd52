' Holds one segment row as a read-only lookup item. Code and Description each combine both stored
' texts, in swapped order. For example, with code "100" and description "Sales", Code returns "100
' (Sales)" and Description returns "Sales (100)". NewObject builds a placeholder with Id -1.
' GetObject sends the reader through the data portal, and Child_Fetch copies SegmentId,
' SegmentCode and SegmentDescription.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class SegmentLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of SegmentLookupInfo)

#Region " Properties and Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Code() As String
            Get
                Return String.Format("{0} ({1})", _Code, _Description)
            End Get
        End Property
        Private _Code As String

        Public ReadOnly Property Description() As String
            Get
                Return String.Format("{0} ({1})", _Description, _Code)
            End Get
        End Property
        Private _Description As String

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' This placeholder stores "None" without brackets, and the getters then wrap it, so both
        ''' properties show "None (None)".
        ''' </summary>
        Friend Shared Function NewObject() As SegmentLookupInfo

            Dim info As New SegmentLookupInfo()
            With info
                ._Id = -1
                ._Code = "None"
                ._Description = "None"
            End With
            Return info

        End Function

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SegmentLookupInfo

            Return DataPortal.FetchChild(Of SegmentLookupInfo)(dr)

        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("SegmentId")
                _Code = .GetString("SegmentCode")
                _Description = .GetString("SegmentDescription")
            End With
        End Sub

#End Region

    End Class
End Namespace
