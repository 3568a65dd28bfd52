' Loads one saved custom grid definition and exposes it as a read-only object that a grid view can
' use to build itself: its query XML, saved default layout, captions, icons and the field names
' that identify objects and transactions in each row. The shared factory methods check the current
' principal's access to a grid id before fetching it. The fetch goes through the CSLA data portal,
' which runs the private DataPortal_Fetch to fill every field from one row of a stored procedure.
' The remaining methods turn object and transaction types into permission checks against the
' current principal. The two icon images are created during the fetch and released by Dispose.
Imports System.IO
Imports System.Xml.Linq
Imports System.ComponentModel.DataAnnotations
Imports System.Drawing
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Csla
Imports Csla.Rules
Imports v = Calvefen.Vision.Platform.My.Resources

Namespace Common.Customisation

    ''' <summary>
    ''' Instances are filled only by DataPortal_Fetch, so every property keeps the values read at
    ''' fetch time; a missing grid row still yields an object, filled with placeholder values
    ''' instead of being rejected.
    ''' </summary>
    <Serializable()>
    Public Class CustomGridDetailInfo
        Inherits CalvefenReadOnlyBase(Of CustomGridDetailInfo)
        Implements ICustomisableGridInfo, IDisposable

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer Implements ICustomisableGridInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Title As String
        Public ReadOnly Property Title As String Implements ICustomisableGridInfo.Title
            Get
                Return _Title
            End Get
        End Property

        Private _Caption As String
        Public ReadOnly Property Caption As String Implements ICustomisableGridInfo.Caption
            Get
                Return _Caption
            End Get
        End Property

        Private _Tooltip As String
        Public ReadOnly Property Tooltip As String
            Get
                Return _Tooltip
            End Get
        End Property

        ''' <summary>
        ''' Set to the icon itself when it is already 16 by 16, otherwise to a scaled copy, or to
        ''' the built-in 16 pixel resource when the row has no icon; Dispose releases it.
        ''' </summary>
        Private _Image As Drawing.Image
        Public ReadOnly Property Image As Drawing.Image Implements ICustomisableGridInfo.Image
            Get
                Return _Image
            End Get
        End Property

        ''' <summary>
        ''' The 32 pixel counterpart of _Image, chosen the same way and also released by Dispose.
        ''' </summary>
        Private _LargeImage As Drawing.Image
        Public ReadOnly Property LargeImage As Drawing.Image Implements ICustomisableGridInfo.LargeImage
            Get
                Return _LargeImage
            End Get
        End Property

        Private _Ledger As LedgerType
        Public ReadOnly Property Ledger As LedgerType
            Get
                Return _Ledger
            End Get
        End Property

        Private _CustomGridType As CustomGridType
        Public ReadOnly Property CustomGridType As CustomGridType
            Get
                Return _CustomGridType
            End Get
        End Property

        ''' <summary>
        ''' Parsed from the row's QueryXML column, or set to a small fixed query when the grid row
        ''' no longer exists, so a consumer always receives an element.
        ''' </summary>
        Private _DataSourceXML As XElement
        Public ReadOnly Property DataSourceXML As XElement Implements ICustomisableGridInfo.DataSourceXML
            Get
                Return _DataSourceXML
            End Get
        End Property

        Private _BusinessObjectTypeFullName As String
        Public ReadOnly Property BusinessObjectTypeFullName As String
            Get
                Return _BusinessObjectTypeFullName
            End Get
        End Property

        ''' <summary>
        ''' The raw bytes of the DefaultLayout column, cast straight from the reader value without
        ''' being copied or checked.
        ''' </summary>
        Private _DefaultLayout() As Byte
        Public ReadOnly Property DefaultLayout As Byte() Implements ICustomisableGridInfo.DefaultLayout
            Get
                Return _DefaultLayout
            End Get
        End Property

        Private _AllowExport As Boolean
        Public ReadOnly Property AllowExport As Boolean Implements ICustomisableGridInfo.AllowExport
            Get
                Return _AllowExport
            End Get
        End Property

        Private _DefaultObjectType As ObjectType
        Public ReadOnly Property DefaultObjectType As ObjectType Implements ICustomisableGridInfo.DefaultObjectType
            Get
                Return _DefaultObjectType
            End Get
        End Property

        Private _ObjectTypeFieldName As String
        Public ReadOnly Property ObjectTypeFieldName As String Implements ICustomisableGridInfo.ObjectTypeFieldName
            Get
                Return _ObjectTypeFieldName
            End Get
        End Property

        Private _ObjectIdFieldName As String
        Public ReadOnly Property ObjectIdFieldName As String Implements ICustomisableGridInfo.ObjectIdFieldName
            Get
                Return _ObjectIdFieldName
            End Get
        End Property

        Private _TransactionTypeFieldName As String
        Public ReadOnly Property TransactionTypeFieldName As String Implements ICustomisableGridInfo.TransactionTypeFieldName
            Get
                Return _TransactionTypeFieldName
            End Get
        End Property

        Private _TransactionIdFieldName As String
        Public ReadOnly Property TransactionIdFieldName As String Implements ICustomisableGridInfo.TransactionIdFieldName
            Get
                Return _TransactionIdFieldName
            End Get
        End Property

        ''' <summary>
        ''' ObjectType.None always yields False; otherwise the type is looked up in
        ''' ObjectTypeInfoList and the matching entry's Value goes to the principal's add check, or
        ''' Nothing when no entry has that key.
        ''' </summary>
        Public Function CanAddItem(ObjectType As Core.Enumerations.ObjectType) As Boolean Implements ICustomisableGridInfo.CanAddItem

                If ObjectType <> ObjectType.None Then
                    Return Security.Principal.CurrentPrincipal.CanAddObject(ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = ObjectType)?.Value)
                End If

                Return False

        End Function

        ''' <summary>
        ''' Same lookup as CanAddItem, asking the principal's edit check.
        ''' </summary>
        Public Function CanEditItem(ObjectType As Core.Enumerations.ObjectType) As Boolean Implements ICustomisableGridInfo.CanEditItem

                If ObjectType <> ObjectType.None Then
                    Return Security.Principal.CurrentPrincipal.CanEditObject(ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = ObjectType)?.Value)
                End If

                Return False

        End Function

        ''' <summary>
        ''' Same lookup as CanAddItem, asking the principal's delete check.
        ''' </summary>
        Public Function CanDeleteItem(ObjectType As Core.Enumerations.ObjectType) As Boolean Implements ICustomisableGridInfo.CanDeleteItem

                If ObjectType <> ObjectType.None Then
                    Return Security.Principal.CurrentPrincipal.CanDeleteObject(ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = ObjectType)?.Value)
                End If

                Return False

        End Function

        ''' <summary>
        ''' Same lookup as CanAddItem, asking the principal's access check.
        ''' </summary>
        Public Function CanAccessItem(ObjectType As Core.Enumerations.ObjectType) As Boolean Implements ICustomisableGridInfo.CanAccessItem

                If ObjectType <> ObjectType.None Then
                    Return Security.Principal.CurrentPrincipal.CanAccessObject(ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = ObjectType)?.Value)
                End If

                Return False

        End Function

        ''' <summary>
        ''' A parameterised property rather than an interface method; it looks the type up in
        ''' TransactionTypeInfoList and passes Nothing to the add check when no entry matches.
        ''' </summary>
        Public ReadOnly Property CanAddTransaction(TransactionType As Core.Enumerations.TransactionType) As Boolean
            Get
                Return Security.Principal.CurrentPrincipal.CanAddObject(TransactionTypeInfoList.GetList().FirstOrDefault(Function(obj) obj.Key = TransactionType)?.Value)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the item checks there is no None guard, so every transaction type, None included,
        ''' goes through the lookup and the principal's check.
        ''' </summary>
        Public Function CanEditTransaction(TransactionType As Core.Enumerations.TransactionType) As Boolean Implements ICustomisableGridInfo.CanEditTransaction
                Return Security.Principal.CurrentPrincipal.CanEditObject(TransactionTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = TransactionType)?.Value)
        End Function

        Public Function CanDeleteTransaction(TransactionType As Core.Enumerations.TransactionType) As Boolean Implements ICustomisableGridInfo.CanDeleteTransaction
                Return Security.Principal.CurrentPrincipal.CanDeleteObject(TransactionTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = TransactionType)?.Value)
        End Function

        Public Function CanAccessTransaction(TransactionType As Core.Enumerations.TransactionType) As Boolean Implements ICustomisableGridInfo.CanAccessTransaction
                Return Security.Principal.CurrentPrincipal.CanAccessObject(TransactionTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = TransactionType)?.Value)
        End Function

#End Region

#Region " Authorisation Rules "

        Public Shared Function CanAccess(Id As Integer) As Boolean

            ' The permission key is the type's full name, a dot, then the id. Id 12 checks
            ' "Calvefen.Vision.Platform.Common.Customisation.CustomGridDetailInfo.12".
            Return Security.Principal.CurrentPrincipal.CanAccessObject($"{GetType(CustomGridDetailInfo).FullName}.{Id}")

        End Function

        ''' <summary>
        ''' This overload cannot succeed: it throws on every call, so callers must use
        ''' CanAccess(Id).
        ''' </summary>
        Public Shared Function CanAccess() As Boolean

            Throw New ArgumentOutOfRangeException("CanAccess must be called with a unique identifier value")

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The data portal runs DataPortal_Fetch with this single-integer criteria. A deleted or
        ''' missing id still returns an object, holding the placeholder values set there.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer) As CustomGridDetailInfo
            Return DataPortal.Fetch(Of CustomGridDetailInfo)(New SingleCriteria(Of CustomGridDetailInfo, Integer)(id))
        End Function

        ''' <summary>
        ''' Finds the grid flagged as the F6 replacement for an object type. It returns Nothing when
        ''' the query gives zero or less, or when the principal may not access that grid id;
        ''' otherwise it fetches the full grid.
        ''' </summary>
        Public Shared Function GetF6Replacement(value As ObjectType) As CustomGridDetailInfo

            Dim sql As String = "SELECT CustomGridId FROM [admin].[CustomGrid] WHERE ObjectTypeId = @objectType AND F6Replacement = 1"

            Dim gridId As Integer = ScalarCommand.Execute(Of Integer)(sql, "@objectType", value)
            Dim obj As CustomGridDetailInfo

            ' The access check runs before the fetch, so no database read happens for a grid the
            ' user cannot open.
            If gridId > 0 AndAlso CanAccess(gridId) Then

                obj = CustomGridDetailInfo.GetObject(gridId)

            Else

                obj = Nothing

            End If

            Return obj

        End Function

        ''' <summary>
        ''' Gives the same selection as GetF6Replacement but returns only the id. The flag is bound
        ''' as a parameter here rather than written as a literal.
        ''' </summary>
        Public Shared Function GetF6ReplacmentGridId(value As ObjectType) As Integer

            Dim sql As String = "SELECT CustomGridId FROM [admin].[CustomGrid] WHERE ObjectTypeId = @ObjectType AND F6Replacement = @TrueValue"

            ' The parameter names must match the placeholders in the SQL text exactly, @ObjectType
            ' and @TrueValue.
            Dim parmaters As New Dictionary(Of String, Object) From {{"@ObjectType", value}, {"@TrueValue", True}}

            Dim gridId As Integer = ScalarCommand.Execute(Of Integer)(sql, parmaters)

            If gridId > 0 AndAlso CanAccess(gridId) Then

                Return gridId

            Else

                ' Nothing in a function returning Integer gives 0, so callers get 0 both when no
                ' grid is flagged and when access is denied.
                Return Nothing

            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fills every field from the first row returned by [admin].[getCustomGrid]; with no row it
        ''' sets placeholder values so the object can still be shown.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomGridDetailInfo, Integer))

            ' The connection, command and reader are each in a Using block, so all three are
            ' closed even if parsing or reading throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomGrid]"

                    cmd.Parameters.AddWithValue("@CustomGridId", criteria.Value)

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Only the first row is read; any further rows are ignored.
                        If sdr.Read Then

                            _Id = sdr.GetInteger("CustomGridId")
                            _CustomGridType = sdr.GetEnum(Of CustomGridType)("CustomGridType")
                            ' XElement.Parse throws on text that is not well-formed XML, and this
                            ' line sits outside the Try below, so such an error ends the fetch.
                            _DataSourceXML = XElement.Parse(sdr.GetString("QueryXML"))
                            _Title = sdr.GetString("Title")
                            _Caption = sdr.GetString("Caption")
                            _Tooltip = sdr.GetString("Tooltip")
                            _AllowExport = sdr.GetBoolean("AllowExport")
                            _DefaultLayout = CType(sdr.GetValue("DefaultLayout"), Byte())
                            _DefaultObjectType = sdr.GetEnum(Of ObjectType)("ObjectTypeId")
                            _ObjectIdFieldName = sdr.GetString("ObjectIdFieldName")
                            _ObjectTypeFieldName = sdr.GetString("ObjectTypeFieldName")
                            _TransactionIdFieldName = sdr.GetString("TransactionIdFieldName")
                            _TransactionTypeFieldName = sdr.GetString("TransactionTypeFieldName")

                            ' The Try covers only the icon handling, so a bad icon cannot stop the
                            ' grid loading: the exception is swallowed and both images stay
                            ' Nothing, or hold whatever was set before the failure.
                            Try

                                If Not sdr.IsDBNull("Icon") Then

                                    ' The stream is left open because the decoded image may still
                                    ' read from it later.
                                    Dim img As Drawing.Image = Drawing.Image.FromStream(New MemoryStream(CType(sdr.GetValue("Icon"), Byte())))

                                    ' A 32 by 32 icon is used as it is; any other size is scaled.
                                    ' A 48 by 48 icon, for example, gets a new 32 by 32 bitmap
                                    ' here and a new 16 by 16 bitmap on the next statement.
                                    _LargeImage = If(img.Width = 32 AndAlso img.Height = 32,
                                                     img,
                                                     New Bitmap(img, 32, 32))

                                    _Image = If(img.Width = 16 AndAlso img.Height = 16,
                                                img,
                                                New Bitmap(img, 16, 16))

                                    ' The decoded image is disposed only when neither field kept
                                    ' it. For a 48 by 48 icon both fields hold new bitmaps, so it
                                    ' is disposed. For a 32 by 32 icon _LargeImage is the decoded
                                    ' image itself, so it is kept.
                                    If _LargeImage IsNot img AndAlso _Image IsNot img Then img.Dispose()

                                Else

                                    ' Rows with a null Icon use the built-in report images at both
                                    ' sizes.
                                    _LargeImage = v.Resources.ReportsAnalytics32
                                    _Image = v.Resources.ReportsAnalytics16

                                End If

                            Catch ex As System.Exception
                                ' Do nothing
                            End Try

                        Else

                            ' No object to fetch, display a message telling the user the Customisation has been deleted
                            _Caption = "Customisation has been deleted"
                            ' _Id is not assigned in this branch, so the placeholder object
                            ' reports an Id of zero.
                            _Tooltip = "Customisation has been deleted"
                            _Title = "Customisation has been deleted"

                            ' Default to the largeImage for this gridViews ImageOptions property and default image
                            _LargeImage = v.Resources.ReportsAnalytics32
                            ' The object types and field names are left unset here, so the type
                            ' stays at its default until the next statement and the field names
                            ' stay Nothing.
                            _Image = v.Resources.ReportsAnalytics16

                            ' Not parsed to any specific type object through the dynamic typing system
                            _DefaultObjectType = ObjectType.None

                            ' no access to export from this grid
                            _AllowExport = False

                            ' Quick query otherwise VisionGridView will fall over
                            _DataSourceXML = XElement.Parse(
                            "<SqlDataSource>
									<Name>CustomQuerySource</Name>
									<Connection Name=""Application"" FromAppConfig=""True""/>
									<Query Type=""CustomSqlQuery"" Name=""Data"">
										<Parameter Name=""Id"" Type=""System.Int32"">1</Parameter>
										<Parameter Name=""UserId"" Type=""System.Int32"">1</Parameter>
										<Parameter Name=""SystemDate"" Type=""System.DateTime"">634976928000000000</Parameter>
										<Sql>SELECT @Id AS Id, @UserId AS UserId, @SystemDate AS SystemDate</Sql>
									</Query>
									<ResultSchema>
										<DataSet Name=""CustomQuerySource"">
											<View Name=""Data"">
												<Field Name=""Id"" Type=""Int32""/>
												<Field Name=""UserId"" Type=""Int32""/>
												<Field Name=""SystemDate"" Type=""DateTime""/>
											</View>
										</DataSet>
									</ResultSchema>
								</SqlDataSource>")

                        End If

                    End Using

                End Using

            End Using

        End Sub

#End Region

#Region " Field Manager "

#End Region

#Region " SDM Methods "

#End Region

#Region " Glyph Methods "

#End Region

#Region "  IDisposable Support "
        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag makes a second Dispose call do nothing, so an image is never disposed twice
            ' by this object.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Each field is cleared after disposal, so the Image and LargeImage properties
                    ' return Nothing afterwards rather than a disposed image.
                    If Me.Image IsNot Nothing Then
                        Me.Image.Dispose()
                        _Image = Nothing
                    End If

                    If Me.LargeImage IsNot Nothing Then
                        Me.LargeImage.Dispose()
                        _LargeImage = Nothing
                    End If
                End If

            End If
            ' The flag is set even when disposing is False, and in that case neither image is
            ' touched.
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Disposal is only reached through this call, so images from a fetched grid are released
        ''' only when the owner calls Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

#End Region

    End Class

End Namespace
