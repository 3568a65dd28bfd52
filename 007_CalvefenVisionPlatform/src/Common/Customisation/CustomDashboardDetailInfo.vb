' Two read-only business objects load the display details of a custom dashboard and of an external
' application by their id. GetObject wraps the id in a single-value criteria and passes it to the
' CSLA data portal, which calls the matching private DataPortal_Fetch. That method opens a
' platform connection, reads at most one row into the fields, and builds 16 and 32 pixel images
' from the stored icon bytes or from bundled resources. CanAccess asks the current principal about
' a key made from the type's full name and the id. The dashboard object owns its images and
' releases them through Dispose.
Imports System.IO
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient

Namespace Common.Customisation

    ''' <summary>
    ''' Holds one custom dashboard's ribbon placement, texts, refresh settings, layout bytes and
    ''' icons, filled by a stored procedure. When no row is found it still returns an object with
    ''' placeholder texts. It is disposable so the caller can release the two images it keeps.
    ''' </summary>
    <Serializable()> _
    Public Class CustomDashboardDetailInfo
        Inherits Csla.ReadOnlyBase(Of CustomDashboardDetailInfo)
        Implements IDisposable

#Region " Member Variables... "

        Private _Id As Integer

        Private _Title As String
        Private _Caption As String
        Private _Tooltip As String
        Private _Image As Drawing.Image
        Private _LargeImage As Drawing.Image
        Private _RibbonPage As Enumerations.ApplicationRibbonPage

        Private _AutoRefresh As Boolean
        ''' <summary>
        ''' After a fetch that finds a row this is never below 5. It stays 0 when no row is found.
        ''' </summary>
        Private _AutoRefreshInMinutes As Integer

        ''' <summary>
        ''' Whatever the DashboardLayout column holds, passed through unchanged.
        ''' </summary>
        Private _DashboardLayout() As Byte

#End Region


#Region " Properties... "

        Public ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property Caption() As String
            Get
                Return _Caption
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
        End Property

        Public ReadOnly Property Image() As Drawing.Image
            Get
                Return _Image
            End Get
        End Property

        Public ReadOnly Property LargeImage() As Drawing.Image
            Get
                Return _LargeImage
            End Get
        End Property

        Public ReadOnly Property RibbonPage() As Enumerations.ApplicationRibbonPage
            Get
                Return _RibbonPage
            End Get
        End Property

        Public ReadOnly Property AutoRefresh() As Boolean
            Get
                Return Me._AutoRefresh
            End Get
        End Property

        Public ReadOnly Property AutoRefreshInMinutes() As Integer
            Get
                Return Me._AutoRefreshInMinutes
            End Get
        End Property

        Public ReadOnly Property DashboardLayout() As Byte()
            Get
                Return _DashboardLayout
            End Get
        End Property

#End Region


#Region " Authorisation... "

        ''' <summary>
        ''' The permission key is the full type name, a dot and the id. Id 7 therefore checks the
        ''' type name followed by ".7". No fetch is needed for this check.
        ''' </summary>
        Public Shared Function CanAccess(ByVal Id As Integer) As Boolean

            Return Security.Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(CustomDashboardDetailInfo).FullName, Id))

        End Function

#End Region


#Region " Factory Methods... "

        ''' <summary>
        ''' The data portal creates the instance and picks the DataPortal_Fetch overload whose
        ''' parameter type matches this criteria.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer) As CustomDashboardDetailInfo

            Return Csla.DataPortal.Fetch(Of CustomDashboardDetailInfo)(New Csla.SingleCriteria(Of CustomDashboardDetailInfo, Integer)(id))

        End Function


#End Region


#Region " Data Access Methods... "

        ''' <summary>
        ''' Only the first row returned by the procedure is read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of CustomDashboardDetailInfo, Integer))

            Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomDashboard]"
                    cmd.Parameters.AddWithValue("@CustomDashboardId", criteria.Value)
                    Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then

                            With dr
                                _Id = .GetInteger("CustomDashboardId")

                                _RibbonPage = .GetEnum(Of Enumerations.ApplicationRibbonPage)("RibbonPageId")

                                _Title = dr.GetString("Title")
                                _Caption = dr.GetString("Caption")
                                _Tooltip = dr.GetString("Tooltip")

                                _AutoRefresh = dr.GetBoolean("AutoRefresh")
                                _AutoRefreshInMinutes = dr.GetInteger("AutoRefreshInMinutes")

                                'Default the refresh to 5 minutes
                                If AutoRefreshInMinutes < 5 Then
                                    ' A stored 0 or 3 becomes 5, and 10 is kept. The check goes
                                    ' through the property, which returns the field assigned just
                                    ' above, so these two steps must stay in this order.
                                    _AutoRefreshInMinutes = 5
                                End If

                                _DashboardLayout = dr.GetValue("DashboardLayout")

                                ' Any exception while reading or decoding the icon is caught. The
                                ' fetch then still succeeds, and the images stay unset if the
                                ' failure came before they were assigned.
                                Try
                                    If Not .IsDBNull("Icon") Then

                                        Dim img As Drawing.Image = Drawing.Bitmap.FromStream(New MemoryStream(CType(.GetValue("Icon"), Byte())))

                                        ' A source already at the exact size is reused, and any
                                        ' other size gets a scaled copy. A 16x16 icon, for
                                        ' example, yields a new 32x32 LargeImage and keeps the
                                        ' original as Image.
                                        _LargeImage = If(img.Width = 32 AndAlso img.Height = 32, img, New Drawing.Bitmap(img, 32, 32))
                                        _Image = If(img.Width = 16 AndAlso img.Height = 16, img, New Drawing.Bitmap(img, 16, 16))
                                        ' The decoded original is released only when neither field
                                        ' holds it. A 48x48 source produces two new bitmaps and is
                                        ' disposed, while a 16x16 source survives because Image
                                        ' still uses it.
                                        If img IsNot _LargeImage AndAlso img IsNot _Image Then img.Dispose()

                                    Else
                                        ' With no stored icon, the bundled dashboard images are
                                        ' used.
                                        _LargeImage = My.Resources.Dashboard32
                                        _Image = My.Resources.Dashboard16
                                    End If
                                Catch ex As System.Exception
                                    'Ignore
                                End Try
                            End With

                        Else
                            'Default the title/caption/tooltip
                            _Caption = "Customisation has been deleted"
                            ' With no matching row, only the texts and images are set. Id,
                            ' RibbonPage, AutoRefresh and AutoRefreshInMinutes keep their
                            ' defaults, and DashboardLayout stays Nothing.
                            _Tooltip = "Customisation has been deleted"
                            _Title = "Customisation has been deleted"
                            _LargeImage = My.Resources.Dashboard32
                            _Image = My.Resources.Dashboard16

                        End If
                    End Using
                End Using
            End Using

        End Sub

#End Region


#Region " IDisposable Support "

        ''' <summary>
        ''' Set after the first Dispose call, so later calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean ' This prevents multiple calls to dispose

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only a call with disposing True releases the images and clears both fields. The flag
            ' is still set after a call with False, so the images are then never released by this
            ' object.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Free managed objects

                    If Not Image Is Nothing Then
                        Me.Image.Dispose()
                        _Image = Nothing
                    End If

                    If Not LargeImage Is Nothing Then
                        Me.LargeImage.Dispose()
                        _LargeImage = Nothing
                    End If


                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds what is needed to launch one external application: its type, title, path, parameters
    ''' and icons. Unlike the dashboard object, it is not disposable. When no row is found, every
    ''' field keeps its default, including Nothing for both images.
    ''' </summary>
    <Serializable()>
    Public Class ExternalApplicationDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of ExternalApplicationDetailInfo)


#Region " Member Variables... "

        Private _Id As Integer
        Private _Type As Enumerations.ExternalApplicationType
        Private _Title As String
        Private _Path As String
        Private _Parameters As String
        Private _IncludeSystemParameters As Boolean
        Private _Image As Drawing.Image
        Private _LargeImage As Drawing.Image

#End Region

#Region " Properties... "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Type() As Enumerations.ExternalApplicationType
            Get
                Return _Type
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return _Path
            End Get
        End Property

        Public ReadOnly Property Parameters() As String
            Get
                Return _Parameters
            End Get
        End Property

        Public ReadOnly Property IncludeSystemParameters() As Boolean
            Get
                Return _IncludeSystemParameters
            End Get
        End Property

        Public ReadOnly Property Image() As Drawing.Image
            Get
                Return _Image
            End Get
        End Property

        Public ReadOnly Property LargeImage() As Drawing.Image
            Get
                Return _LargeImage
            End Get
        End Property

        ''' <summary>
        ''' System parameters only get used when a parameter preset is serialized before being used via the quick launch bar.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property SystemParameters() As String
            Get
                ' When the flag is on, this builds a suffix that begins with a space and can be
                ' appended to Parameters. The suffix carries five switches: /I with the serialized
                ' current identity, and /H, /C, /V and /M in quotes holding the user settings file
                ' path, the company connection, the running assembly's folder and the common
                ' connection. When the flag is off it returns an empty string.
                Return If(_IncludeSystemParameters, String.Format(" /I:{0} /H:""{1}"" /C:""{2}"" /V:""{3}"" /M:""{4}""",
                                            CType(Security.Principal.CurrentPrincipal.Identity, Security.Identity).Serialize,
                                            Data.ConnectionManager.UserSettingFilePath,
                                            Data.ConnectionManager.CompanyConnection,
                                            System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location),
                                            Data.ConnectionManager.CommonConnection),
                          String.Empty)
            End Get
        End Property

#End Region

#Region " Authorisation... "

        Public Shared Function CanAccess(ByVal Id As Integer) As Boolean

            Return Security.Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(ExternalApplicationDetailInfo).FullName, Id))

        End Function

        ''' <summary>
        ''' This overload always throws, so callers must use the overload that takes an id.
        ''' </summary>
        Public Shared Function CanAccess() As Boolean

            Throw New ArgumentOutOfRangeException("CanAccess must be called with a unique identifier value")

        End Function

#End Region

#Region " Factory Methods... "

        Public Shared Function GetObject(id As Integer) As ExternalApplicationDetailInfo

            ' The data portal routes this criteria to the DataPortal_Fetch below.
            Return Csla.DataPortal.Fetch(Of ExternalApplicationDetailInfo)(
                                    New Csla.SingleCriteria(Of ExternalApplicationDetailInfo, Integer)(id))

        End Function

#End Region

#Region " Data Access Methods... "

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of ExternalApplicationDetailInfo, Integer))
            Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The statement is formatted only from fixed column and table names. The id
                    ' enters through the @Id parameter, and the id column is both selected and
                    ' used as the filter.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6} FROM {7} WHERE {8} = @Id",
                                                    "Path",
                                                    "Icon",
                                                    "Title",
                                                    "Type",
                                                    "Parameters",
                                                    "IncludeSystemParameters",
                                                    "ExternalApplicationId",
                                                    "[admin].[ExternalApplication]",
                                                    "ExternalApplicationId")

                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                        If dr.Read Then
                            ' Only the first row is read.
                            _Id = dr.GetInteger("ExternalApplicationId")
                            _Type = dr.GetEnum(Of Enumerations.ExternalApplicationType)("Type")
                            _Title = dr.GetString("Title")
                            _Path = dr.GetString("Path")
                            _Parameters = dr.GetString("Parameters")
                            _IncludeSystemParameters = dr.GetBoolean("IncludeSystemParameters")

                            If Not dr.IsDBNull("Icon") Then

                                ' The icon handling matches the dashboard object but has no Try,
                                ' so a failure to decode the icon propagates out of the fetch.
                                Dim img As Drawing.Image = Drawing.Bitmap.FromStream(New MemoryStream(CType(dr.GetValue("Icon"), Byte())))

                                _LargeImage = If(img.Width = 32 AndAlso img.Height = 32, img, New Drawing.Bitmap(img, 32, 32))
                                _Image = If(img.Width = 16 AndAlso img.Height = 16, img, New Drawing.Bitmap(img, 16, 16))
                                ' The source is disposed only when neither field kept it, as in
                                ' the dashboard fetch.
                                If img IsNot _LargeImage AndAlso img IsNot _Image Then img.Dispose()
                            Else
                                _LargeImage = My.Resources.ExternalApplications32
                                _Image = My.Resources.ExternalApplications16
                            End If
                        End If
                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
