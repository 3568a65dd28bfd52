' Read-only summary of one service model, built from the current row of a reader owned by its
' parent list. Child_Fetch copies the columns into plain fields rather than registered properties.
' When the caller may access the model extended-property list, it also loads the row's custom
' field values into ExtendedProperties through a CustomFields(Of ServiceModelInfo) child fetch.
Imports System.Text
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace Service

    ''' <summary>
    ''' Service Model Info
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _ExtendedDescription As String
        Private _Active As Boolean
        Private _Make As String
        Private _Year As System.Nullable(Of Integer)
        ''' <summary>
        ''' Stays Nothing when the access check in Child_Fetch fails, so callers must handle a
        ''' missing ExtendedProperties.
        ''' </summary>
        Private _ExtendedProperties As ICustomFields
        ''' <summary>
        ''' Get Identity
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Get Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        ''' <summary>
        ''' Get Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Get Extended Description
        ''' </summary>
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return _ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Get Is Active
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property
        ''' <summary>
        ''' Get Make
        ''' </summary>
        Public ReadOnly Property Make() As String
            Get
                Return _Make
            End Get
        End Property
        ''' <summary>
        ''' Get Year
        ''' </summary>
        Public ReadOnly Property Year() As System.Nullable(Of Integer)
            Get
                Return _Year
            End Get
        End Property
        ''' <summary>
        ''' Extended Properties
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelInfo
            ' Does not move the reader. The parent list calls Read before each item, and
            ' Child_Fetch reads the columns of that row.
            Return DataPortal.FetchChild(Of ServiceModelInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceModelId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _ExtendedDescription = .GetString("ExtendedDescription")
                _Active = .GetBoolean("IsActive")
                _Make = .GetString("Make")
                ' Read as a nullable so that a NULL year stays Nothing instead of becoming 0.
                _Year = .GetNullableInteger("Year")
                ' The permission test uses the CanAccess of ModelExtendedPropertyInfoList, not of
                ' this class. Custom fields are therefore skipped for users without that right,
                ' while the base columns are still loaded.
                If CalvefenReadOnlyListBase(Of Enquiry.ModelExtendedPropertyInfoList, ExtendedPropertyInfo).CanAccess Then
                    ' Passes the model id and the same reader, still positioned on this row, so
                    ' the custom values are read from that row. ServiceModelInfoList initialises
                    ' CustomFields(Of ServiceModelInfo) from its first result set before any rows
                    ' are read.
                    _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ServiceModelInfo))(_Id, edr)
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
