Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Utilities
Imports System.IO
Imports System.Drawing
Imports Calvefen.Vision.Platform.Logging
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Customisation

    ''' <summary>
    ''' A read-only row of [admin].[CustomPivot]. This class owns its two images and releases them
    ''' in Dispose.
    ''' </summary>
    <Serializable()> _
    Public Class CustomPivotInfo
        Inherits CalvefenReadOnlyBase(Of CustomPivotInfo)
        Implements IDisposable

#Region " Properties "

        ''' <summary>
        ''' Gets the Id of the current <see cref="CustomPivotInfo" />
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
        ''' Gets the <b>Description</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Description</b> field value</value>
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        ''' <summary>
        ''' Gets the <b>Caption</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Caption</b> field value</value>
        Public ReadOnly Property Caption() As String
            Get
                Return _Caption
            End Get
        End Property
        Private _Caption As String

        ''' <summary>
        ''' Gets the <b>Active</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Boolean" /> containing the <b>Active</b> field value</value>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property
        Private _Active As Boolean

        ''' <summary>
        ''' Gets the <b>RibbonPage</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="ApplicationRibbonPage" /> containing the <b>RibbonPage</b> field value</value>
        Public ReadOnly Property RibbonPage() As ApplicationRibbonPage
            Get
                Return _RibbonPage
            End Get
        End Property
        Private _RibbonPage As ApplicationRibbonPage

        ''' <summary>
        ''' Display Name version of RibbonPage
        ''' </summary>
        Public ReadOnly Property RibbonPageFriendly() As String
            Get
                Return _RibbonPageFriendly
            End Get
        End Property
        Private _RibbonPageFriendly As String

        ''' <summary>
        ''' Gets the <b>Tooltip</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.String" /> containing the <b>Tooltip</b> field value</value>
        Public ReadOnly Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
        End Property
        Private _Tooltip As String

        ''' <summary>
        ''' Gets the <b>Image</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>Image</b> field value</value>
        Public ReadOnly Property Image() As Image
            Get
                Return _Image
            End Get
        End Property
        Private _Image As Image

        ''' <summary>
        ''' Gets the <b>LargeImage</b> field value for the current <see cref="CustomPivotInfo" />
        ''' </summary>
        ''' <value>An <see cref="System.Drawing.Image" /> containing the <b>LargeImage</b> field value</value>
        Public ReadOnly Property LargeImage() As Image
            Get
                Return _LargeImage
            End Get
        End Property
        Private _LargeImage As Image

        ''' <summary>
        ''' Gets the <b>SortOrder</b> field value for the current <see cref="CustomPivotInfo" />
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
        ''' The reader must be on a row. The data portal builds the object through the private
        ''' constructor and the reader overload of DataPortal_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CustomPivotInfo
            Return DataPortal.Fetch(Of CustomPivotInfo)(edr)
        End Function

        Private Sub New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' Provides the CustomPivotInfo DataPortal_Fetch implementation
        ''' - fills the <see cref="CustomPivotInfo" /> instance from the current row of the reader.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("CustomPivotId")
            ' Description is filled from the Title column, because the query selects no
            ' Description column.
            _Description = edr.GetString("Title")
            _Caption = edr.GetString("Caption")
            _Active = edr.GetBoolean("IsActive")
            _RibbonPage = edr.GetEnum(Of ApplicationRibbonPage)("RibbonPageId")
            ' This text comes from the ApplicationRibbonPage member name, so renaming a member
            ' changes what is shown.
            _RibbonPageFriendly = _RibbonPage.ToString.ToFriendlyName
            _Tooltip = edr.GetString("Tooltip")
            _SortOrder = edr.GetInteger("SortOrder")
            If Not edr.IsDBNull("Icon") Then
                ' There is no Using block here because an image from Image.FromStream keeps
                ' needing its stream. An Icon value that is not a byte array fails the cast, and
                ' unreadable bytes make FromStream throw.
                Dim _icon = Image.FromStream(New MemoryStream(CType(edr.GetValue("Icon"), Byte())))
                ' As an example, a 48x48 icon gives two scaled bitmaps, one 32x32 and one 16x16,
                ' and neither property keeps the original. A 16x16 icon is used directly as Image
                ' and is also scaled up to 32x32 for LargeImage.
                _LargeImage = If(_icon.Width = 32 AndAlso _icon.Height = 32, _icon, New Bitmap(_icon, 32, 32))
                _Image = If(_icon.Width = 16 AndAlso _icon.Height = 16, _icon, New Bitmap(_icon, 16, 16))
                If _icon IsNot _LargeImage AndAlso _icon IsNot _Image Then _icon.Dispose()
            Else
                ' When Icon is NULL, the built-in ReportsAnalytics pictures are used. Dispose
                ' disposes these as well, because it frees whatever the two properties hold.
                _LargeImage = My.Resources.ReportsAnalytics32
                _Image = My.Resources.ReportsAnalytics16
            End If
        End Sub

#End Region

#Region "IDisposabe"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' After the first call, disposedValue is set and later calls do nothing. Once the
            ' images are disposed, both properties return Nothing.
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
    Public NotInheritable Class CustomPivotInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomPivotInfoList, CustomPivotInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory method
        End Sub

        ''' <summary>
        ''' Loads a <see cref="CustomPivotInfoList"/> collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' Add is refused while the list is read-only, so it is opened for loading. Events stay
            ' off so bound controls get no per-row notifications, and both settings are restored
            ' after the last row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CompanyManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' This loads all pivots, active or not, ordered by SortOrder and then Title
                    ' through {6} and {1}. The index numbers must stay in step with the argument
                    ' list that follows.
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5},{6},{7} " & _
                                                    "FROM {8} " & _
                                                    "ORDER BY {6},{1}", "CustomPivotId", _
                                                                        "Title", _
                                                                        "Caption", _
                                                                        "IsActive", _
                                                                        "RibbonPageId", _
                                                                        "Tooltip", _
                                                                        "SortOrder", _
                                                                        "Icon", _
                                                                        "[admin].[CustomPivot]")

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(CustomPivotInfo.GetObject(edr))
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
