Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

''' <summary>
''' Read-only snapshot of one error row, filled from the same columns as ServiceModelError.
''' </summary>
<Serializable()>
Public NotInheritable Class ServiceModelErrorDetailInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelErrorDetailInfo)

#Region "Business Properties and Methods"

    ''' <summary>
    ''' Each property is registered by a lambda, so CSLA records it under the property's own name.
    ''' Values are set only by LoadProperty in Child_Fetch and read back through GetProperty, which
    ''' keeps the object read-only to callers.
    ''' </summary>
    Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsValid)
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return GetProperty(_IsValidProperty)
        End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Id overrides the base member so shared code can identify any read-only object. Here its
    ''' value comes from the ServiceModelErrorId column, not from a column named Id.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Active mirrors the IsActive column. Inactive rows are loaded the same way as active ones,
    ''' because this class does no filtering.
    ''' </summary>
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
    Public ReadOnly Property Issue() As String
        Get
            Return GetProperty(_IssueProperty)
        End Get
    End Property

    Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
    Public ReadOnly Property Resolution() As String
        Get
            Return GetProperty(_ResolutionProperty)
        End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The private constructor blocks New from outside the class, while the data portal can still
    ''' create instances for GetObject.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Reads the reader's current row; the caller is responsible for calling Read.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelErrorDetailInfo
        ' FetchChild builds the object through the data portal and hands edr to Child_Fetch, which
        ' is the only code that fills its values. The reader is not advanced, so a caller that
        ' loops over Read gets one object per row.
        Return DataPortal.FetchChild(Of ServiceModelErrorDetailInfo)(edr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Column names must match the result set of getServiceModelErrorDetailInfo.
    ''' </summary>
    Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        ' Every fetched object reports IsValid as True. The private constructor leaves only
        ' GetObject, so no instance exists with the default False.
        Me.LoadProperty(_IsValidProperty, True)
        ' Property names differ from column names in two places, Id and Active, so renaming either
        ' column means changing only these string literals.
        Me.LoadProperty(_IdProperty, edr.GetInteger("ServiceModelErrorId"))
        Me.LoadProperty(_CodeProperty, edr.GetString("Code"))
        Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        Me.LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))
        ' Issue and Resolution are free text copied as the reader returns them, with no trimming
        ' or checks here.
        Me.LoadProperty(_IssueProperty, edr.GetString("Issue"))
        Me.LoadProperty(_ResolutionProperty, edr.GetString("Resolution"))
    End Sub

#End Region

End Class

End Namespace
