' Represents one read-only project export row, loaded from the current reader row through the CSLA
' child data portal. When the caller may access them, the project's extended custom fields are
' attached as well. ProjectExportInfoList calls GetObject for each row of a joined query.
' FetchChild then runs Child_Fetch, which copies the base columns into registered properties and
' passes the same reader to CustomFields(Of ProjectInfo) for the extended columns. The
' TypeDescriptionProvider attribute makes the component model ask CalvefenTypeDescriptionProvider
' for this type's property descriptors.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.GeneralLedger.Enquiry
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger


Namespace Export

<Serializable(), ComponentModel.TypeDescriptionProviderAttribute(GetType(CalvefenTypeDescriptionProvider(Of ProjectExportInfo)))> _
Public Class ProjectExportInfo
    Inherits CalvefenReadOnlyBase(Of ProjectExportInfo)
    Implements IExtendedPropertyInfoList

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property Code As String
        Get
            Return ReadProperty(_codeProperty)
        End Get
    End Property
    Private Shared ReadOnly _codeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Name As String
        Get
            Return ReadProperty(_nameProperty)
        End Get
    End Property
    Private Shared ReadOnly _nameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

    Public ReadOnly Property Description As String
        Get
            Return ReadProperty(_DescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property Active As Boolean
        Get
            Return ReadProperty(_ActiveProperty)
        End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public ReadOnly Property ParentCode As String
        Get
            Return ReadProperty(_parentCodeProperty)
        End Get
    End Property
    Private Shared ReadOnly _parentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentCode)

    Public ReadOnly Property ParentDescription As String
        Get
            Return ReadProperty(_parentDescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _parentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentDescription)

    ''' <summary>
    ''' The attribute tags this property with the Project object name. The getter returns Nothing
    ''' whenever Child_Fetch skipped the custom-field fetch because access was denied.
    ''' </summary>
    <ExtendedPropertyObject("Project")> _
    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
        Get
            Return _extendedProperties
        End Get
    End Property
    ''' <summary>
    ''' A plain field rather than a registered property, so ReadProperty and LoadProperty never
    ''' touch it. It is assigned only in Child_Fetch.
    ''' </summary>
    Private _extendedProperties As CustomFields(Of ProjectInfo)

    Public ReadOnly Property Notes As String
        Get
            Return ReadProperty(_notesProperty)
        End Get
    End Property
    Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

#Region " Constructors "

    Public Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend factory used by the list's read loop. The reader must already be positioned on a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProjectExportInfo

        Return DataPortal.FetchChild(Of ProjectExportInfo)(dr)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' Id must be loaded before the custom-field fetch below, which reads the Id property
            ' as the owning object key.
            LoadProperty(_IdProperty, .GetInteger("ProjectId"))
            LoadProperty(_codeProperty, .GetString("Code"))
            LoadProperty(_nameProperty, .GetString("Name"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            LoadProperty(_parentCodeProperty, .GetString("ParentCode"))
            LoadProperty(_parentDescriptionProperty, .GetString("ParentDescription"))

            LoadProperty(_notesProperty, .GetString("Notes"))


            ' Extended fields are fetched only when the extended property list is accessible;
            ' otherwise _extendedProperties stays Nothing. The same reader row is passed along, so
            ' the extended values come from the columns joined in by the list query.
            If GeneralLedger.Enquiry.ExtendedPropertyInfoList.CanAccess Then
                _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProjectInfo))(Id, edr)
            End If

        End With
    End Sub

#End Region

End Class
End Namespace
