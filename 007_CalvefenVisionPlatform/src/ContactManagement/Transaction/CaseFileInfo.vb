Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Metadata
Imports Calvefen.Vision.Platform.Core.Operators
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security

Namespace ContactManagement.Transaction


    ''' <summary>
    ''' This class defines a CaseFileInfo read only object used for displaying in Case file list
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class CaseFileInfo
        Inherits CalvefenReadOnlyBase(Of CaseFileInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "


        ''' <summary>
        ''' The readonly property of type Int32 that represents the Id of CaseFile
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Overrides the base Id, so the key of a row is the CaseFileId column loaded in
        ''' Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)


        ''' <summary>
        ''' The readonly property of type String that represents the Case file number
        ''' </summary>
        Public ReadOnly Property CaseFileNumber() As String
            Get
                Return GetProperty(_CaseFileNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _CaseFileNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CaseFileNumber)


        ''' <summary>
        ''' The readonly property of type String that represents the user name assigned to Case file
        ''' </summary>
        Public ReadOnly Property UserName() As String
            Get
                Return GetProperty(_userNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _userNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UserName)

        ''' <summary>
        ''' The readonly property of type String that represents the detailed discription of the subject
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)


        ''' <summary>
        ''' The readonly property of type String that represents the case file category
        ''' </summary>
        Public ReadOnly Property Category() As String
            Get
                Return GetProperty(_categoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _categoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Category)


        ''' <summary>
        ''' The readonly property of type String that represents the case file sub category
        ''' </summary>
        Public ReadOnly Property SubCategory() As String
            Get
                Return GetProperty(_subCategoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _subCategoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SubCategory)

        ''' <summary>
        ''' The readonly property of type String that represents the priority of Case file
        ''' </summary>
        Public ReadOnly Property Priority() As String
            Get
                Return GetProperty(_priorityProperty)
            End Get
        End Property
        Private Shared ReadOnly _priorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Priority)

        ''' <summary>
        ''' The readonly property of type Int32 that represents the sort order of priority of Case file
        ''' </summary>
        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return GetProperty(_prioritySortOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly _prioritySortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.PrioritySortOrder)

        ''' <summary>
        ''' The readonly property of type String that represents the status of Case file
        ''' </summary>
        Public ReadOnly Property Status() As String
            Get
                Return GetProperty(_statusProperty)
            End Get
        End Property
        Private Shared ReadOnly _statusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Status)

        ''' <summary>
        ''' The readonly property of type String that represents the Case file party
        ''' </summary>
        Public ReadOnly Property Party() As String
            Get
                Return GetProperty(_partyProperty)
            End Get
        End Property
        Private Shared ReadOnly _partyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Party)


        ''' <summary>
        ''' The readonly property of type String that represents the Case file party type
        ''' </summary>
        Public ReadOnly Property PartyType() As String
            Get
                Return GetProperty(_partyTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _partyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyType)

        ''' <summary>
        ''' The readonly property of type Nullable(Of DateTime) that represents the Date and Time when the Case file started
        ''' </summary>
        Public ReadOnly Property StartedOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _StartedOnProperty As _
            PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(p) p.StartedOn)

        ''' <summary>
        ''' The readonly property of type Nullable(Of DateTime) that represents the Date and Time when Case file ETA has passed
        ''' </summary>
        Public ReadOnly Property CompletedOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CompletedOnProperty As _
            PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(p) p.CompletedOn)

        ''' <summary>
        ''' The readonly property of type String that represents the user who created the Case file
        ''' </summary>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)

        ''' <summary>
        ''' The readonly property of type DateTime that represents the Date and Time when the Case file is created
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.CreatedOn)

        ''' <summary>
        ''' The readonly property of type String that represents the user name by whom Case file is last modified
        ''' </summary>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)

        ''' <summary>
        ''' The readonly property of type DateTime that represents the Date and Time of the last time when Case file is modified
        ''' </summary>
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.LastModifiedOn)

        ''' <summary>
        ''' Holds the custom extended properties of the Case file entity.
        ''' </summary>
        ''' 
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled only by Child_Fetch from the same reader row as the other properties, after Id is
        ''' loaded.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ICustomFields) = RegisterProperty(Of ICustomFields)(Function(p) p.ExtendedProperties)

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private so instances are only built through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Builds one item from the row the reader is positioned on. The caller owns the reader and
        ''' moves it forward; this method never calls Read.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CaseFileInfo
            Return DataPortal.FetchChild(Of CaseFileInfo)(edr)
        End Function

#End Region

#Region " DataAccess "

        ''' <summary>
        ''' Maps the current row of the case file result set. Every column name here must match that
        ''' result set exactly as written, or the read fails for the whole list.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("CaseFileId"))
                LoadProperty(_CaseFileNumberProperty, .GetString("CaseFileNumber"))
                LoadProperty(_DescriptionProperty, .GetString("Subject"))
                LoadProperty(_userNameProperty, .GetString("UserName"))
                ' Code and description are merged into one display string, so Priority cannot be
                ' sorted by rank. PrioritySortOrder is loaded separately for ordering.
                LoadProperty(_priorityProperty, CommonCommands.FormatCodeAndDescription(.GetString("PriorityCode"), .GetString("PriorityDescription")))
                LoadProperty(_prioritySortOrderProperty, .GetInteger("PrioritySortOrder"))
                ' The column name is read exactly as the result set spells it.
                LoadProperty(_statusProperty,
                    CommonCommands.FormatCodeAndDescription(.GetString("StatusCode"),
                            .GetString("StatusDecription")))
                LoadProperty(_categoryProperty,
                    CommonCommands.FormatCodeAndDescription(.GetString("CaseFileCategoryCode"),
                            .GetString("CaseFileCategoryDescription")))
                LoadProperty(_subCategoryProperty,
                    CommonCommands.FormatCodeAndDescription(.GetString("CaseFileSubCategoryCode"),
                            .GetString("CaseFileSubCategoryDescription")))
                ' Party type starts as "Company" and is only replaced when a customer or supplier
                ' code is present. With neither code, Party stays unset and the type stays
                ' "Company".
                LoadProperty(_partyTypeProperty, "Company")   'Since we are getting only company related case file info now, so partyType property is defaulting to company
                ' Customer wins over supplier: if both codes are non-null, only the customer is
                ' shown.
                If Not (.IsDBNull("CustomerCode")) Then
                    LoadProperty(_partyProperty, CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName")))
                    LoadProperty(_partyTypeProperty, "Customer")
                ElseIf Not (.IsDBNull("SupplierCode")) Then
                    LoadProperty(_partyProperty, CommonCommands.FormatCodeAndDescription(.GetString("SupplierCode"), .GetString("SupplierName")))
                    LoadProperty(_partyTypeProperty, "Supplier")
                End If
                LoadProperty(_userNameProperty, .GetString("UserName"))
                ' Nullable reads, so a null start or completion date becomes Nothing instead of
                ' failing.
                LoadProperty(_CompletedOnProperty, .GetNullableDateTime("CompletedOn"))
                LoadProperty(_StartedOnProperty, .GetNullableDateTime("StartedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                ' Must stay after the Id load, because the custom fields are keyed by Me.Id. They
                ' read their values from the same reader row.
                LoadProperty(_ExtendedPropertiesProperty, DataPortal.FetchChild(Of CustomFields(Of CaseFileInfo))(Me.Id, edr))
            End With

        End Sub

#End Region

    End Class


End Namespace
