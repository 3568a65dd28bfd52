Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Utilities
Imports Calvefen.Vision.Platform.Extensions
Imports System.Drawing
Imports Calvefen.Vision.Platform.Logging
Imports System.IO

Namespace Admin.Customisation

    ''' <summary>
    ''' A read-only row of [admin].[CustomGrid]. This class owns its two images and frees them in
    ''' Dispose.
    ''' </summary>
    <Serializable()> _
    Public Class CustomGridInfo
        Inherits CalvefenReadOnlyBase(Of CustomGridInfo)
        Implements IDisposable

#Region " Properties "

        ''' <summary>
        ''' Gets the Id of the current <see cref="CustomGridInfo" />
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
        ''' Gets the <b>Description</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Description</b> field value</value>
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        ''' <summary>
        ''' Gets the <b>Tooltip</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Tooltip</b> field value</value>
        Public ReadOnly Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
        End Property
        Private _Tooltip As String

        ''' <summary>
        ''' Gets the <b>Caption</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Caption</b> field value</value>
        Public ReadOnly Property Caption() As String
            Get
                Return _Caption
            End Get
        End Property
        Private _Caption As String

        ''' <summary>
        ''' Gets the <b>Active</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Boolean" /> containing the <b>Active</b> field value</value>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property
        Private _Active As Boolean

        ''' <summary>
        ''' Gets the <b>CustomGridType</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="CustomGridType" /> containing the <b>CustomGridType</b> field value</value>
        Public ReadOnly Property CustomGridType() As CustomGridType
            Get
                Return _CustomGridType
            End Get
        End Property
        Private _CustomGridType As CustomGridType

        ''' <summary>
        ''' Display Name version of <see cref="CustomGridType"/>
        ''' </summary>
        Public ReadOnly Property CustomGridTypeFriendly() As String
            Get
                Return _CustomGridTypeFriendly
            End Get
        End Property
        Private _CustomGridTypeFriendly As String

        ''' <summary>
        ''' Gets the <b>Image</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>Image</b> field value</value>
        Public ReadOnly Property Image() As Image
            Get
                Return _Image
            End Get
        End Property
        Private _Image As Image

        ''' <summary>
        ''' Gets the <b>LargeImage</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>LargeImage</b> field value</value>
        Public ReadOnly Property LargeImage() As Image
            Get
                Return _LargeImage
            End Get
        End Property
        Private _LargeImage As Image

        ''' <summary>
        ''' Gets the <b>SortOrder</b> field value for the current <see cref="CustomGridInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Int32" /> containing the <b>SortOrder</b> field value</value>
        Public ReadOnly Property SortOrder() As Integer
            Get
                Return _SortOrder
            End Get
        End Property
        Private _SortOrder As Integer

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Call this only with the reader on a row. The data portal uses the private constructor
        ''' and the reader overload of DataPortal_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CustomGridInfo
            Return DataPortal.Fetch(Of CustomGridInfo)(edr)
        End Function

        Private Sub New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' Provides the CustomGridInfo DataPortal_Fetch implementation
        ''' - fills the <see cref="CustomGridInfo" /> instance from the current row of the reader.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("CustomGridId")
            ' Description takes the Title column, because the query selects no Description column.
            _Description = edr.GetString("Title")
            _Caption = edr.GetString("Caption")
            _Active = edr.GetBoolean("IsActive")
            ' This reads the CustomGridType column itself, not an ...Id column as for the enquiry
            ' and pivot types.
            _CustomGridType = edr.GetEnum(Of CustomGridType)("CustomGridType")
            ' This text comes from the CustomGridType member name, so renaming a member changes
            ' what is shown.
            _CustomGridTypeFriendly = _CustomGridType.ToString.ToFriendlyName
            _Tooltip = edr.GetString("Tooltip")
            _SortOrder = edr.GetInteger("SortOrder")
            If Not edr.IsDBNull("Icon") Then
                ' This is not wrapped in Using because an image from Image.FromStream needs its
                ' stream for its whole life. A non-byte-array Icon fails the cast, and bytes that
                ' are not an image make FromStream throw.
                Dim _icon = Image.FromStream(New MemoryStream(CType(edr.GetValue("Icon"), Byte())))
                ' Scaling uses the exact size and does not keep the aspect ratio. A 20x10 icon is
                ' stretched into new 32x32 and 16x16 bitmaps, while a 32x32 icon is reused as
                ' LargeImage without a copy.
                _LargeImage = If(_icon.Width = 32 AndAlso _icon.Height = 32, _icon, New Bitmap(_icon, 32, 32))
                _Image = If(_icon.Width = 16 AndAlso _icon.Height = 16, _icon, New Bitmap(_icon, 16, 16))
                If _icon IsNot _LargeImage AndAlso _icon IsNot _Image Then _icon.Dispose()
            Else
                ' When Icon is NULL, the built-in ReportsAnalytics pictures are used, so both
                ' images are always set after a fetch. Dispose frees these defaults too.
                _LargeImage = My.Resources.ReportsAnalytics32
                _Image = My.Resources.ReportsAnalytics16
            End If
        End Sub

#End Region

#Region "IDisposabe"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' A repeated Dispose call skips this block. After the first call, Image and LargeImage
            ' return Nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If Image IsNot Nothing Then
                        Image.Dispose()
                        _Image = Nothing
                    End If
                    If LargeImage IsNot Nothing Then
                        LargeImage.Dispose()
                        _LargeImage = Nothing
                    End If
                End If
            End If
            ' This is set outside the check, so a call with disposing False still marks the object
            ' disposed, and a later Dispose() then leaves the images in place.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class CustomGridInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomGridInfoList, CustomGridInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory method
        End Sub

        ''' <summary>
        ''' Loads a <see cref="CustomGridInfoList"/> collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' A read-only list refuses Add, so it is opened for loading and closed at the end.
            ' Events are off to spare bound controls one notification per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CompanyManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' This loads every grid, active or not, by SortOrder only, so ties have no
                    ' fixed order. {7} and {9} are both SortOrder: one is selected and the other
                    ' orders the rows.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, " & _
                                                    "{2}, {3}, " & _
                                                    "{4}, {5}, " & _
                                                    "{6}, {7} " & _
                                                    "FROM {8} " & _
                                                    "ORDER BY {9}", "CustomGridId", _
                                                                    "Title", _
                                                                    "Caption", _
                                                                    "IsActive", _
                                                                    "CustomGridType", _
                                                                    "Tooltip", _
                                                                    "Icon", _
                                                                    "SortOrder", _
                                                                    "[admin].[CustomGrid]", _
                                                                    "SortOrder")

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(CustomGridInfo.GetObject(edr))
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
