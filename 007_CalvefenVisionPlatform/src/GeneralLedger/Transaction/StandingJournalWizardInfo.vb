Option Explicit On
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Transaction

''' <summary>
''' Read-only summary of one standing journal due in the wizard. Only Include can be changed, so the
''' UI can choose which listed journals to process.
''' </summary>
<Serializable()>
Public Class StandingJournalWizardInfo
    Inherits CalvefenBusinessBase(Of StandingJournalWizardInfo)

#Region " Properties "

    ''' <summary>
    ''' Id Property Definition
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' The standing journal Id
    ''' </summary>
    ''' <Returns>Internal identifier for the standing journal</Returns>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return MyBase.GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' JournalNumber Property Definition
    ''' </summary>
    Private Shared ReadOnly _JournalNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalNumber)
    ''' <summary>
    ''' The standing journal number
    ''' </summary>
    Public ReadOnly Property JournalNumber() As String
        Get
            Return MyBase.GetProperty(_JournalNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' Description Property Definition
    ''' </summary>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' The standing journal description
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return MyBase.GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Schedule Property Definition
    ''' </summary>
    Private Shared ReadOnly _ScheduleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Schedule)
    ''' <summary>
    ''' The schedule id
    ''' </summary>
    Public ReadOnly Property Schedule() As Integer
        Get
            Return MyBase.GetProperty(_ScheduleProperty)
        End Get
    End Property

    ''' <summary>
    ''' Total Property Definition
    ''' </summary>
    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
    ''' <summary>
    ''' The standing journal total
    ''' </summary>
    Public ReadOnly Property Total() As Decimal
        Get
            Return MyBase.GetProperty(_TotalProperty)
        End Get
    End Property

    ''' <summary>
    ''' Include is the only settable property on this item. The other values come from the wizard
    ''' fetch.
    ''' </summary>
    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    ''' <summary>
    ''' Indicates if the standing journal is included
    ''' </summary>
    Public Property Include() As Boolean
        Get
            Return MyBase.GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetProperty(_IncludeProperty, value)
        End Set
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so items are only built by GetObject from a data row.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Builds one item from the reader's current row. The caller owns the reader and advances it.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StandingJournalWizardInfo

        Return DataPortal.FetchChild(Of StandingJournalWizardInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a <see cref="StandingJournalWizardInfo" /> Readonly child object from the database
    ''' </summary>
    ''' <param name="edr">The current <see cref="ExtendedSafeDataReader" /> data row</param>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            ' These column names must match the result set returned by
            ' [gl].[getStandingJournalWizard].
            LoadProperty(_IdProperty, .GetInteger("StandingJournalId"))
            LoadProperty(_JournalNumberProperty, .GetString("StandingJournalNumber"))
            LoadProperty(_ScheduleProperty, .GetInteger("ScheduleId"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_TotalProperty, .GetDecimal("Total"))
            ' Every listed journal starts selected, and the user clears Include to leave one out.
            ' It is loaded rather than set, so a freshly fetched item does not start out with a
            ' user change.
            LoadProperty(_IncludeProperty, True) 'Defaulted to true, updated by the UI
        End With

    End Sub

#End Region

End Class

End Namespace
