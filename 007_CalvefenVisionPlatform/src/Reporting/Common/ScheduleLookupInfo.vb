' Holds one schedule row as a read-only entry for a checked combo list. It is created only by
' GetObject, which has the CSLA data portal call Child_Fetch with the current reader row. Unlike
' the analysis code and status entries, Active reports the row's IsActive value rather than a
' constant.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common
    <Serializable>
    Public Class ScheduleLookupInfo
        Inherits CalvefenReadOnlyBase(Of ScheduleLookupInfo)
        Implements IComboCheckedList

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return Me._Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return Me._code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return Me._description
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

        ''' <summary>
        ''' Dim at class level makes these fields Private; they are assigned only in Child_Fetch.
        ''' </summary>
        Dim _Id As Integer
        Dim _code As String
        Dim _description As String
        Dim _active As Boolean

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ScheduleLookupInfo
            Return DataPortal.FetchChild(Of ScheduleLookupInfo)(edr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                ' These column names must match the SELECT in ScheduleLookupInfoList, which reads
                ' ScheduleId, Code, Description and IsActive.
                Me._Id = .GetInteger("ScheduleId")
                Me._code = .GetString("Code")
                Me._description = .GetString("Description")
                Me._active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class
End Namespace
