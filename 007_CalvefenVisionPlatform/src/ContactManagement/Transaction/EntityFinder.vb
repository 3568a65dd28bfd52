' Drives a general entity search: EntityFinder holds an object-type string, search text and an
' ExcludeObjectsOther value, and lazily loads an EntityFinderInfoList from them, while
' EntityFinderInfo maps each data row to a read-only entry with a Selected flag. The Entities
' property stores an empty list on its first read and queries only when a later read finds it set
' to Nothing. So callers set ObjectType and SearchText, call ResetTransactions with the
' exclusions, and then read Entities again. The finder cannot be saved.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Activation
Imports Calvefen.Vision.Platform.ContactManagement.Configuration
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.DocumentManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Services.Workflow
Imports System.Data.SqlClient


Namespace ContactManagement.Transaction


    <Serializable()> _
    Public Class EntityFinder
        Inherits CalvefenBusinessBase(Of EntityFinder)


#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Nothing for an Integer is 0, so every instance reports the same Id.
                Return Nothing
            End Get
        End Property


        Public Property ObjectType As String
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_ObjectTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectType)

        Public Property SearchText As String
            Get
                Return GetProperty(_SearchTextProperty)
            End Get
            Set(value As String)
                SetProperty(_SearchTextProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SearchTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchText)

        ''' <summary>
        ''' Passed to the list fetch together with ObjectType and SearchText; ResetTransactions also
        ''' replaces it.
        ''' </summary>
        Public Property ExcludeObjects() As ExcludeObjectsOther
            Get
                Return GetProperty(_ExcludeObjects)
            End Get
            Set(ByVal value As ExcludeObjectsOther)
                SetProperty(_ExcludeObjects, value)
            End Set
        End Property
        Private Shared ReadOnly _ExcludeObjects As PropertyInfo(Of ExcludeObjectsOther) = RegisterProperty(Of ExcludeObjectsOther)(Function(c) c.ExcludeObjects)

        ''' <summary>
        ''' A never-created field gets an empty list without a query. A field holding Nothing
        ''' triggers GetList with the current filters. An existing list is returned unchanged, even
        ''' if the filters have changed since.
        ''' </summary>
        Public ReadOnly Property Entities As EntityFinderInfoList
            Get
                If FieldManager.FieldExists(_EntitiesProperty) = False Then
                    LoadProperty(_EntitiesProperty, EntityFinderInfoList.NewList())
                Else
                    If ReadProperty(_EntitiesProperty) Is Nothing Then
                        LoadProperty(_EntitiesProperty, EntityFinderInfoList.GetList(ObjectType, SearchText, ExcludeObjects))
                    End If
                End If
                Return ReadProperty(_EntitiesProperty)
            End Get
        End Property
        Private Shared ReadOnly _EntitiesProperty As PropertyInfo(Of EntityFinderInfoList) = RegisterProperty(Of EntityFinderInfoList)(Function(c) c.Entities)

        Public Function GetTransactionSelection() As EntityFinderInfoList
            Return Nothing
        End Function

        ''' <summary>
        ''' Cannot save this transaction finder object
        ''' </summary>
        Public Overrides Function Save() As EntityFinder

            Throw New NotImplementedException("The transaction finder class cannot be saved")

        End Function

        ''' <summary>
        ''' The exclusions are stored before the list is cleared, so the fetch triggered by the next
        ''' Entities read already uses them.
        ''' </summary>
        Public Sub ResetTransactions(excludeObjects As ExcludeObjectsOther)
            SetProperty(_ExcludeObjects, excludeObjects)
            ' Storing Nothing makes the field exist with an empty value, so the next Entities read
            ' takes the fetch branch.
            SetProperty(_EntitiesProperty, Nothing)
            ' A PropertyChanged with an empty name makes bindings re-read all properties, which
            ' re-reads Entities and runs the query.
            OnUnknownPropertyChanged()
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Public Shared Function NewObject() As EntityFinder
            Return DataPortal.Create(Of EntityFinder)()
        End Function

#End Region

    End Class


    ''' <summary>
    ''' One search hit: the Id, Code, Description, object type and platform type come from the row,
    ''' and Selected is the only writable value.
    ''' </summary>
    <Serializable()> _
    Public Class EntityFinderInfo
        Inherits CalvefenGeneralBusinessBase(Of EntityFinderInfo)


#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' The enum member name, or its number if the value is undefined, is reformatted by
        ''' ToFriendlyName for display.
        ''' </summary>
        Public ReadOnly Property ObjectTypeName As String
            Get
                Return ObjectType.ToString("g").ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property PlatformType As Type
            Get
                Return GetProperty(_PlatformTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _PlatformTypeProperty As PropertyInfo(Of Type) = RegisterProperty(Of Type)(Function(c) c.PlatformType)

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)


        Public Property Selected As Boolean
            Get
                Return GetProperty(_SelectedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SelectedProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)

#End Region

#Region " Primary Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Common DAL Methods "

        ''' <summary>
        ''' FetchChild creates the entry and passes the reader, positioned on the current row, to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As EntityFinderInfo
            Return DataPortal.FetchChild(Of EntityFinderInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("ObjectId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The object type comes from the ObjectTypeId column through GetEnum, unlike the
                ' case-file entries, whose type is fixed.
                LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
                ' Type.GetType returns Nothing when the name cannot be resolved, so PlatformType
                ' can be Nothing; a name without assembly qualification is searched only in the
                ' calling assembly and the core library.
                LoadProperty(_PlatformTypeProperty, Type.GetType(.GetString("ObjectTypeFullName")))
            End With
        End Sub

#End Region

    End Class

End Namespace
