' Represents one status as a read-only entry for a checked combo list, along with three Boolean
' flags read from the JobActive, ActivityActive and CaseFileActive columns. NewObject builds a
' (None) placeholder with Id -1 and every flag True. GetObject has the CSLA data portal create an
' instance and call Child_Fetch to copy the current reader row. Active is fixed at True, so any
' filtering by area has to use the three flag properties.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    <Serializable>
    Public Class StatusLookupInfo
        Inherits CalvefenReadOnlyBase(Of StatusLookupInfo)
        Implements IComboCheckedList

#Region " Business Methods "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _JobActive As Boolean
        Private _ActivityActive As Boolean
        Private _CaseFileActive As Boolean


        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return (Me._Id)
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return (Me._Code)
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return (Me._Description)
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return True 'assume lookups are always active
            End Get
        End Property

        ''' <summary>
        ''' Unlike Active, these three return the stored flag, which is True for the placeholder and
        ''' the column value for fetched rows.
        ''' </summary>
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return (Me._JobActive)
            End Get
        End Property
        Public ReadOnly Property ActivityActive() As Boolean
            Get
                Return (Me._ActivityActive)
            End Get
        End Property
        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return (Me._CaseFileActive)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from NewObject or GetObject; the data portal can
        ''' still construct one.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function NewObject() As StatusLookupInfo

            Dim cdi As New StatusLookupInfo
            With cdi
                ._Id = -1
                ._Code = "(None)"
                ._Description = "(None)"
                ' All three flags are True, so a filter on any one of them keeps the placeholder.
                ._JobActive = True
                ._ActivityActive = True
                ._CaseFileActive = True
            End With

            Return cdi

        End Function

        Friend Shared Function GetObject( _
                        ByVal dr As ExtendedSafeDataReader) As StatusLookupInfo

            Return DataPortal.FetchChild(Of StatusLookupInfo)(dr)

        End Function

        Private Overloads Sub Child_Fetch( _
                        ByVal edr As ExtendedSafeDataReader)

            With edr
                ' The reader must expose StatusId, Code, Description, JobActive, ActivityActive
                ' and CaseFileActive, each read by column name.
                Me._Id = .GetInteger("StatusId")
                Me._Code = .GetString("Code")
                Me._Description = .GetString("Description")
                Me._JobActive = .GetBoolean("JobActive")
                Me._ActivityActive = .GetBoolean("ActivityActive")
                Me._CaseFileActive = .GetBoolean("CaseFileActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
