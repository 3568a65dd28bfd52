' Represents one segment level as a read-only lookup item with an id and a segment name, built by
' the list class from the current row of an open reader. The caller states whether the row is the
' last segment. That row's Id is forced to the fixed value 5 instead of its SegmentLevelId, while
' every other row keeps the id read from the database.
Imports System.Data.SqlClient
Imports System.Transactions
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class AccountZoomLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of AccountZoomLookupInfo)


#Region " Properties and Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader,
                                         ByVal IsLastSegment As Boolean) As AccountZoomLookupInfo

            Return DataPortal.FetchChild(Of AccountZoomLookupInfo)(dr, IsLastSegment)

        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader,
                                ByVal IsLastSegment As Boolean)
            With dr

                ' Example: if the row has SegmentLevelId 3 and IsLastSegment is True, this item
                ' gets Id 5 and still takes the row's SegmentName.
                If IsLastSegment Then
                    LoadProperty(_IdProperty, 5)
                Else
                    LoadProperty(_IdProperty, .GetInteger("SegmentLevelId"))
                End If

                LoadProperty(_DescriptionProperty, .GetString("SegmentName"))
            End With
        End Sub

#End Region

    End Class
End Namespace
