' Defines one child business record for a custom scheduler's resource type: an id, code, resource,
' title, job and service active flags, and an Include flag that is the only value callers can
' change. Records come only from GetObject, which sends the reader through DataPortal.FetchChild
' to Child_Fetch, where every property is loaded from the reader's current row. The caller must
' already have moved the reader onto a row before calling GetObject.
Imports System.Linq.Expressions
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Admin.Customisation


#Region " CustomSchedulerResourceTypeRecord "
    ''' <summary>
    ''' CustomSchedulerResourceTypeRecord Record
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomSchedulerResourceTypeRecord
        Inherits CalvefenGeneralBusinessBase(Of CustomSchedulerResourceTypeRecord)

#Region " Business Methods "

#Region " Properties and Methods "

#Region " Fields "

        ''' <summary>
        ''' Each registration names its public property through a lambda, and GetProperty,
        ''' SetProperty and LoadProperty look values up by these keys. If a property is renamed, its
        ''' lambda must still point at it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _ResourceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resource)
        Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Public ReadOnly Property Resource As String
            Get
                Return GetProperty(_ResourceProperty)
            End Get
        End Property
        Public ReadOnly Property Title As String
            Get
                Return GetProperty(_TitleProperty)
            End Get
        End Property
        Public ReadOnly Property JobActive As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
        End Property
        Public ReadOnly Property ServiceActive As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Include is the only property with a setter. Because it goes through SetProperty, a
        ''' change marks the record as edited, while the other values stay exactly as loaded.
        ''' </summary>
        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' The Select has only a Case Else, so every property name goes to the base check. To
        ''' restrict writing of a single property, add a Case for it above the Case Else.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case propertyName
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary> Override this method to add your business rules.</summary>
        Protected Overrides Sub AddBusinessRules()
            ''' add validation rules
            Call MyBase.AddBusinessRules()

        End Sub

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary> Private constructor.</summary>
        Private Sub New()
            ''' require use of factory methods
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' FetchChild creates the record as a child object, so it is saved through its parent and
        ''' not on its own. Only the row the reader is positioned on is read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomSchedulerResourceTypeRecord
            Return DataPortal.FetchChild(Of CustomSchedulerResourceTypeRecord)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary> Loads the instance related values.</summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' LoadProperty stores the values without marking the record edited, so a freshly
                ' fetched record is unchanged. The result set must supply all seven columns under
                ' these exact names.
                LoadProperty(_IdProperty, .GetInteger("Id"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_ResourceProperty, .GetString("Resource"))
                LoadProperty(_TitleProperty, .GetString("Title"))
                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                LoadProperty(_IncludeProperty, .GetBoolean("Include"))
            End With
        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
