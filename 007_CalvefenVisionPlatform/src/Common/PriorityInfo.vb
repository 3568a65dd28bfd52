' Holds one [cm].[Priority] row as a lightweight read-only child object, built only from a data
' reader that a parent list has already positioned. GetObject hands the reader to the CSLA child
' data portal, which calls Child_Fetch to copy the current row's columns into plain fields. Unlike
' PriorityDetailInfo, it runs no query of its own and loads no case file categories.
Imports System
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable()> _
    Public NotInheritable Class PriorityInfo
        Inherits CalvefenReadOnlyBase(Of PriorityInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Plain backing fields, set once in Child_Fetch and exposed only through read-only
        ''' properties, so the object does not change after it is built.
        ''' </summary>
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _JobActive As Boolean
        Private _CaseFileActive As Boolean
        Private _ActivityActive As Boolean
        Private _ServiceActive As Boolean
        Private _ManufacturingActive As Boolean

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property JobActive As Boolean
            Get
                Return _JobActive
            End Get
        End Property

        Public ReadOnly Property CaseFileActive As Boolean
            Get
                Return _CaseFileActive
            End Get
        End Property

        Public ReadOnly Property ActivityActive As Boolean
            Get
                Return _ActivityActive
            End Get
        End Property

        Public ReadOnly Property ServiceActive As Boolean
            Get
                Return _ServiceActive
            End Get
        End Property

        Public ReadOnly Property ManufacturingActive As Boolean
            Get
                Return _ManufacturingActive
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as PriorityInfoList, creates instances. The
        ''' reader must already be on a row, because Child_Fetch never calls Read.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As PriorityInfo
            Return DataPortal.FetchChild(Of PriorityInfo)(dr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                ' Reads only the current row; the caller owns the reader and the loop that
                ' advances it.
                _Id = .GetInteger("PriorityId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _JobActive = .GetBoolean("JobActive")
                _CaseFileActive = .GetBoolean("CaseFileActive")
                _ActivityActive = .GetBoolean("ActivityActive")
                _ServiceActive = .GetBoolean("ServiceActive")
                _ManufacturingActive = .GetBoolean("ManufacturingActive")
            End With

        End Sub


#End Region

    End Class

End Namespace
