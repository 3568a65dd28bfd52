Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Logging
Imports Calvefen.Vision.Platform.Utilities
Imports System.IO
Imports System.Drawing
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Customisation

    ''' <summary>
    ''' A read-only row of [admin].[CustomEnquiry]. It is built only through GetObject, and each
    ''' field is set once in DataPortal_Fetch and not changed afterwards.
    ''' </summary>
    <Serializable()> _
    Public Class CustomEnquiryInfo
        Inherits CalvefenReadOnlyBase(Of CustomEnquiryInfo)

#Region " Properties "

        ''' <summary>
        ''' Gets the Id of the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Int32" /> representing the Id.</value>
        ''' <remarks>
        ''' This property overrides the base Id object found in CalvefenReadOnlyBase
        ''' </remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        ''' <summary>
        ''' Gets the <b>Title</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Title</b> field value</value>
        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property
        Private _Title As String

        ''' <summary>
        ''' Gets the <b>Caption</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Caption</b> field value</value>
        Public ReadOnly Property Caption() As String
            Get
                Return _Caption
            End Get
        End Property
        Private _Caption As String

        ''' <summary>
        ''' Gets the <b>Active</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Boolean" /> containing the <b>Active</b> field value</value>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property
        Private _Active As Boolean

        ''' <summary>
        ''' Gets the <b>ObjectType</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="ObjectType" /> containing the <b>ObjectType</b> field value</value>
        Public ReadOnly Property ObjectType() As ObjectType
            Get
                Return _ObjectType
            End Get
        End Property
        Private _ObjectType As ObjectType

        ''' <summary>
        ''' Display Name version of <see cref="ObjectType"/>
        ''' </summary>
        Public ReadOnly Property ObjectTypeFriendly() As String
            Get
                Return _ObjectTypeFriendly
            End Get
        End Property
        Private _ObjectTypeFriendly As String

        ''' <summary>
        ''' Gets the <b>PanelType</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="CustomEnquiry.EnquiryPanelType" /> containing the <b>PanelType</b> field value</value>
        Public ReadOnly Property PanelType() As CustomEnquiry.EnquiryPanelType
            Get
                Return _PanelType
            End Get
        End Property
        Private _PanelType As CustomEnquiry.EnquiryPanelType

        ''' <summary>
        ''' Gets the <b>Tooltip</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Tooltip</b> field value</value>
        Public ReadOnly Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
        End Property
        Private _Tooltip As String

        ''' <summary>
        ''' Gets the <b>Image</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>Image</b> field value</value>
        Public ReadOnly Property Image() As Image
            Get
                Return _Image
            End Get
        End Property
        Private _Image As Image

        ''' <summary>
        ''' Gets the <b>LargeImage</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>LargeImage</b> field value</value>
        Public ReadOnly Property LargeImage() As Image
            Get
                Return _LargeImage
            End Get
        End Property
        Private _LargeImage As Image

        ''' <summary>
        ''' Gets the <b>SortOrder</b> field value for the current <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Int32" /> containing the <b>SortOrder</b> field value</value>
        Public ReadOnly Property SortOrder() As Integer
            Get
                Return _SortOrder
            End Get
        End Property
        Private _SortOrder As Integer

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The data portal builds the object through the private constructor and runs the
        ''' DataPortal_Fetch overload that takes the reader. Call this only after Read has returned
        ''' True, so that there is a current row to copy.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CustomEnquiryInfo
            Return DataPortal.Fetch(Of CustomEnquiryInfo)(edr)
        End Function

        Private Sub New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' Provides the CustomEnquiryInfo DataPortal_Fetch implementation
        ''' - fills the <see cref="CustomEnquiryInfo" /> instance from the current row of the reader.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Columns are read by name, so their order in the list's SELECT does not matter. Every
            ' name read here must appear in that SELECT.
            _Id = edr.GetInteger("CustomEnquiryId")
            _Title = edr.GetString("Title")
            _Caption = edr.GetString("Caption")
            _Active = edr.GetBoolean("IsActive")
            _ObjectType = edr.GetEnum(Of ObjectType)("ObjectTypeId")
            ' This text comes from the ObjectType member name, so renaming a member changes what
            ' is shown.
            _ObjectTypeFriendly = _ObjectType.ToString.ToFriendlyName
            _PanelType = edr.GetEnum(Of CustomEnquiry.EnquiryPanelType)("EnquiryPanelTypeId")
            _Tooltip = edr.GetString("Tooltip")
            _SortOrder = edr.GetInteger("SortOrder")
            ' When Icon is NULL, the built-in ReportsAnalytics pictures are used at both sizes, so
            ' Image and LargeImage are never Nothing after a fetch.
            If Not edr.IsDBNull("Icon") Then
                ' The MemoryStream is not put in a Using block because an image made by
                ' Image.FromStream needs its stream open for as long as the image is used. If the
                ' Icon value is not a byte array, the cast throws. If the bytes are not a readable
                ' image, FromStream throws and this row never reaches the list.
                Dim _icon = Image.FromStream(New MemoryStream(CType(edr.GetValue("Icon"), Byte())))
                ' An icon already at the target size is used as it is, and any other size is
                ' scaled into a new bitmap. A 32x32 icon becomes LargeImage itself and gives a
                ' scaled 16x16 copy for Image. A 24x24 icon gives two new bitmaps, and neither
                ' property holds the original.
                _LargeImage = If(_icon.Width = 32 AndAlso _icon.Height = 32, _icon, New Bitmap(_icon, 32, 32))
                _Image = If(_icon.Width = 16 AndAlso _icon.Height = 16, _icon, New Bitmap(_icon, 16, 16))
                If _icon IsNot _LargeImage AndAlso _icon IsNot _Image Then _icon.Dispose()
            Else
                _LargeImage = My.Resources.ReportsAnalytics32
                _Image = My.Resources.ReportsAnalytics16
            End If
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class CustomEnquiryInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomEnquiryInfoList, CustomEnquiryInfo)

#Region " Business Methods "

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory method
        End Sub

        ''' <summary>
        ''' Gets the a list of <see cref="CustomEnquiryInfo" />
        ''' </summary>
        ''' <param name="type">Object Type to retrieve child enquiries</param>
        ''' <returns>A <see cref="CustomEnquiryInfoList" /> containing a list of <see cref="CustomEnquiryInfo"/> objects.</returns>
        Public Shared Function GetList(type As ObjectType) As CustomEnquiryInfoList
            ' The SingleCriteria argument makes the data portal choose the DataPortal_Fetch
            ' overload that takes it. The list therefore holds only active enquiries of this type.
            Return DataPortal.Fetch(Of CustomEnquiryInfoList)(New SingleCriteria(Of CustomEnquiryInfoList, ObjectType)(type))
        End Function

        ''' <summary>
        ''' Loads a <see cref="CustomEnquiryInfoList"/> collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' A read-only list refuses Add, so it is opened while rows load and closed again at
            ' the end. Change events stay off so that bound controls get one finished list rather
            ' than one notification per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CompanyManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' This returns every enquiry of every object type, whether active or not. With
                    ' no ORDER BY, the row order is whatever the database returns.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8} " & _
                                                    "FROM {9}", "CustomEnquiryId", _
                                                                "ObjectTypeId", _
                                                                "EnquiryPanelTypeId", _
                                                                "Tooltip", _
                                                                "Icon", _
                                                                "Title", _
                                                                "Caption", _
                                                                "SortOrder", _
                                                                "IsActive", _
                                                                "[admin].[CustomEnquiry]")

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(CustomEnquiryInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Loads a <see cref="CustomEnquiryInfoList"/> collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomEnquiryInfoList, ObjectType))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CompanyManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' This returns only active rows of the given type, lowest SortOrder first.
                    ' Rows with equal SortOrder have no fixed order between them.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8} " & _
                                                    "FROM {9} " & _
                                                    "WHERE {10} = @ObjectTypeId " & _
                                                    "AND {11} = 1 " & _
                                                    "ORDER BY {12} ASC", "CustomEnquiryId", _
                                                                         "ObjectTypeId", _
                                                                         "EnquiryPanelTypeId", _
                                                                         "Tooltip", _
                                                                         "Icon", _
                                                                         "Title", _
                                                                         "Caption", _
                                                                         "SortOrder", _
                                                                         "IsActive", _
                                                                         "[admin].[CustomEnquiry]", _
                                                                         "ObjectTypeId", _
                                                                         "IsActive", _
                                                                         "SortOrder")
                    ' The enum is sent as its Int32 value to match ObjectTypeId. It goes in as a
                    ' parameter and never into the SQL text.
                    cmd.Parameters.AddWithValue("@ObjectTypeId", Convert.ToInt32(criteria.Value))

                    ' Each row becomes one CustomEnquiryInfo. When no rows match, the result is an
                    ' empty list, not Nothing.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(CustomEnquiryInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
