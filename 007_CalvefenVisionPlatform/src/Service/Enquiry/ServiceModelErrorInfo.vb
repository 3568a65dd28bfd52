' Holds service model error records read from a data reader that the caller already owns. Both
' ServiceModelErrorInfoList.GetList and ServiceModelErrorInfo.GetObject go through
' DataPortal.FetchChild, so no connection is opened here. The list loops over the remaining rows
' of the supplied reader and, for each row, has the item copy the current row into its read-only
' fields. When the list returns, the reader has moved past its last row.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Service.Enquiry
    <Serializable()> _
    Public Class ServiceModelErrorInfo

        Inherits CalvefenReadOnlyBase(Of ServiceModelErrorInfo)

#Region " Private Members "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean
        Private _Issue As String
        Private _Resolution As String

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Returns the value read from the ServiceModelId column, so it tells which service model
        ''' the row belongs to.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get

        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get

        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get

        End Property

        Public ReadOnly Property Issue As String
            Get
                Return _Issue
            End Get

        End Property

        Public ReadOnly Property Resolution As String
            Get
                Return _Resolution
            End Get

        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As ServiceModelErrorInfo
            ' The Object array becomes FetchChild's parameter array, so the portal calls
            ' Child_Fetch with the reader as its single argument.
            Return DataPortal.FetchChild(Of ServiceModelErrorInfo)(New Object() {edr})
        End Function

#End Region

#Region " Data Access - Fetch"

        ''' <summary>
        ''' Reads only the row the reader is positioned on and never calls Read, so the caller
        ''' controls which row is mapped.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("ServiceModelId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                _Issue = .GetString("Issue")
                _Resolution = .GetString("Resolution")
            End With

        End Sub

#End Region

    End Class

    <Serializable()> _
      Public Class ServiceModelErrorInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelErrorInfoList, ServiceModelErrorInfo)


#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(edr As Data.ExtendedSafeDataReader) As ServiceModelErrorInfoList
            Return DataPortal.FetchChild(Of ServiceModelErrorInfoList)(New Object() {edr})
        End Function

#End Region

#Region " Data Access - Fetch"

        Private Overloads Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Try
                ' Each Read moves the shared reader forward. An empty result leaves the list
                ' empty, and the Finally block relocks it even if a row fails to map.
                While edr.Read
                    Me.Add(ServiceModelErrorInfo.GetObject(edr))
                End While
            Finally
                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

    End Class
End Namespace
