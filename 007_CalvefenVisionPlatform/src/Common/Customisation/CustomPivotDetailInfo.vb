' Loads one saved pivot-report customisation through the CSLA data portal and exposes it
' read-only, both directly and through ICustomisableGridInfo. GetObject sends the id to
' DataPortal_Fetch, which reads one row from the [admin].[getCustomPivot] stored procedure into
' the private fields and builds 16 and 32 pixel icons. When no row comes back, the fetch fills in
' placeholder text and a small query definition instead. The interface members mostly forward to
' the public properties, and the item permission checks look up object types in ObjectTypeInfoList
' and ask the current principal. Dispose releases the two images held by the object.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Drawing
Imports System.Xml.Linq

Namespace Common.Customisation

''' <summary>
''' DetailInfo object for Customised Reports
''' </summary>
<Serializable()> _
Public Class CustomPivotDetailInfo
	Inherits ReadOnlyBase(Of CustomPivotDetailInfo)
	Implements IDisposable
	Implements ICustomisableGridInfo

#Region " Declarations "

	Private _Id As Integer
	Private _Title As String
	Private _Caption As String
	Private _Tooltip As String
	Private _AllowExport As Boolean
	''' <summary>
	''' _Image and _LargeImage hold the 16 and 32 pixel icons built in DataPortal_Fetch and are
	''' released in Dispose.
	''' </summary>
	Private _Image As Image
	Private _LargeImage As Image
	Private _RibbonPage As ApplicationRibbonPage
	''' <summary>
	''' Query definition parsed from the QueryXML column, or the fixed placeholder definition when
	''' no record is found.
	''' </summary>
	Private _DataSourceXML As XElement
	Private _BusinessObjectTypeFullName As String
	''' <summary>
	''' Layout bytes are stored as read from the row; only the grid layout is handed out through
	''' ICustomisableGridInfo.DefaultLayout.
	''' </summary>
	Private _DefaultPivotLayout As Byte()
	Private _DefaultGridLayout As Byte()
	''' <summary>
	''' Column names read from the row and passed through the interface unchanged.
	''' </summary>
	Private _ObjectTypeFieldName As String
	Private _ObjectIdFieldName As String
	Private _TransactionTypeFieldName As String
	Private _TransactionIdFieldName As String

#End Region

#Region " Properties "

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

	Public ReadOnly Property AllowExport() As Boolean
		Get
			Return _AllowExport
		End Get
	End Property

	Public ReadOnly Property Image() As Image
		Get
			Return _Image
		End Get
	End Property

	Public ReadOnly Property LargeImage() As Image
		Get
			Return _LargeImage
		End Get
	End Property

	Public ReadOnly Property RibbonPage() As ApplicationRibbonPage
		Get
			Return _RibbonPage
		End Get
	End Property

	Public ReadOnly Property DataSourceXML() As XElement
		Get
			Return _DataSourceXML
		End Get
	End Property

	Public ReadOnly Property BusinessObjectTypeFullName() As String
		Get
			Return _BusinessObjectTypeFullName
		End Get
	End Property

	Public ReadOnly Property DefaultPivotLayout() As Byte()
		Get
			Return _DefaultPivotLayout
		End Get
	End Property

	Public ReadOnly Property DefaultGridLayout() As Byte()
		Get
			Return _DefaultGridLayout
		End Get
	End Property

	Public ReadOnly Property ObjectTypeFieldName() As String
		Get
			Return _ObjectTypeFieldName
		End Get
	End Property

	Public ReadOnly Property ObjectIdFieldName() As String
		Get
			Return _ObjectIdFieldName
		End Get
	End Property

	Public ReadOnly Property TransactionTypeFieldName() As String
		Get
			Return _TransactionTypeFieldName
		End Get
	End Property

	Public ReadOnly Property TransactionIdFieldName() As String
		Get
			Return _TransactionIdFieldName
		End Get
	End Property

#End Region

#Region " Authorisation Rules "

	''' <summary>
	''' Builds a permission key from the type's full name, a dot and the id, so id 7 gives the full
	''' name followed by ".7", and asks the current principal whether that object may be accessed.
	''' </summary>
	Public Shared Function CanAccess(ByVal Id As Integer) As Boolean
		Return Security.Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(CustomPivotDetailInfo).FullName, Id))
	End Function


	Public Shared Function CanAccess() As Boolean
		' Always throws; access is decided per customisation, so the overload taking an id must be
		' used.
		Throw New ArgumentOutOfRangeException("CanAccess must be called with a unique identifier value")
	End Function

#End Region

#Region " Factory Methods "

	Public Shared Function GetObject(ByVal id As Integer) As CustomPivotDetailInfo
		' Wraps the id in single-value criteria; the data portal then creates the object and runs
		' DataPortal_Fetch on it with those criteria.
		Return DataPortal.Fetch(Of CustomPivotDetailInfo)(New SingleCriteria(Of CustomPivotDetailInfo, Integer)(id))
	End Function

	Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomPivotDetailInfo, Integer))

		' Opens the platform database connection through the company connection manager; the
		' nested Using blocks dispose the reader, command and manager in reverse order.
		Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
			Using cmd As SqlCommand = mgr.Connection.CreateCommand
				cmd.CommandType = CommandType.StoredProcedure
				cmd.CommandText = "[admin].[getCustomPivot]"

				cmd.Parameters.AddWithValue("@CustomPivotId", criteria.Value)

				' Only the first row is read; any further rows are ignored.
				Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
					If dr.Read Then
						With dr
							_Id = .GetInteger("CustomPivotId")
							_RibbonPage = .GetEnum(Of ApplicationRibbonPage)("RibbonPageId")
							' XElement.Parse throws on text that is not well-formed XML, and this
							' line lies outside the icon Try block, so that error propagates out
							' of the fetch.
							_DataSourceXML = XElement.Parse(dr.GetString("QueryXML"))
							_Title = dr.GetString("Title")
							_Caption = dr.GetString("Caption")
							_Tooltip = dr.GetString("Tooltip")
							_AllowExport = dr.GetBoolean("AllowExport")
							' Both layouts are taken as raw bytes with no conversion.
							_DefaultPivotLayout = CType(.GetValue("DefaultPivotLayout"), Byte())
							_DefaultGridLayout = CType(.GetValue("DefaultGridLayout"), Byte())
							_ObjectIdFieldName = dr.GetString("ObjectIdFieldName")
							_ObjectTypeFieldName = dr.GetString("ObjectTypeFieldName")
							_TransactionIdFieldName = dr.GetString("TransactionIdFieldName")
							_TransactionTypeFieldName = dr.GetString("TransactionTypeFieldName")
							' Any exception while decoding or resizing the icon is caught and
							' ignored, so the images keep whatever was assigned before it,
							' possibly Nothing.
							Try
								' With no stored icon, the built-in 32 and 16 pixel report
								' resources are used.
								If .IsDBNull("Icon") Then

									_LargeImage = My.Resources.ReportsAnalytics32
									_Image = My.Resources.ReportsAnalytics16

								Else

									' Decodes the stored icon bytes into an image.
									Dim iconImage As Image = Image.FromStream(New IO.MemoryStream(CType(.GetValue("Icon"), Byte())))

									' Reuses the decoded image when it already has the target size
									' and otherwise scales a copy. For example, a 32x32 icon
									' becomes _LargeImage itself and a new 16x16 Bitmap becomes
									' _Image, while a 48x48 icon yields two new bitmaps.
									_LargeImage = If(iconImage.Width = 32 AndAlso iconImage.Height = 32, iconImage, New Bitmap(iconImage, 32, 32))
									_Image = If(iconImage.Width = 16 AndAlso iconImage.Height = 16, iconImage, New Bitmap(iconImage, 16, 16))
									' The decoded image is disposed only when neither field holds
									' it. In the 48x48 case it is freed; in the 32x32 case it
									' stays alive as _LargeImage.
									If _LargeImage IsNot iconImage AndAlso _Image IsNot iconImage Then iconImage.Dispose()

								End If

							Catch ex As Exception
							End Try
						End With
					Else
						' When no row matches, the object is still returned, with placeholder
						' text, the default icons, and AllowExport, layouts and field names left
						' at their defaults.
						_Caption = "Customisation has been deleted"
						_Tooltip = "Customisation has been deleted"
						_Title = "Customisation has been deleted"
						_LargeImage = My.Resources.ReportsAnalytics32
						_Image = My.Resources.ReportsAnalytics16
						' The XML literal is converted to a string and parsed again. Its query
						' selects only its own Id, UserId and SystemDate parameters back as one
						' row, and its ResultSchema declares those three fields.
						_DataSourceXML = XElement.Parse(<SqlDataSource>
																	<Name>CustomQuerySource</Name>
																	<Connection Name="Application" FromAppConfig="True"/>
																	<Query Type="CustomSqlQuery" Name="Data">
																		<Parameter Name="Id" Type="System.Int32">1</Parameter>
																		<Parameter Name="UserId" Type="System.Int32">1</Parameter>
																		<Parameter Name="SystemDate" Type="System.DateTime">634976928000000000</Parameter>
																		<Sql>SELECT @Id AS Id, @UserId AS UserId, @SystemDate AS SystemDate</Sql>
																	</Query>
																	<ResultSchema>
																		<DataSet Name="CustomQuerySource">
																			<View Name="Data">
																				<Field Name="Id" Type="Int32"/>
																				<Field Name="UserId" Type="Int32"/>
																				<Field Name="SystemDate" Type="DateTime"/>
																			</View>
																		</DataSet>
																	</ResultSchema>
																</SqlDataSource>.ToString)

					End If
				End Using
			End Using
		End Using

	End Sub

#End Region

#Region " ICustomisableGridInfo "

	''' <summary>
	''' The interface members are private and reachable only through an ICustomisableGridInfo
	''' reference; most of them forward to the public properties.
	''' </summary>
	Private ReadOnly Property ICustomisableGridInfo_Id As Integer Implements ICustomisableGridInfo.Id
		Get
			Return Me.Id
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_Caption As String Implements ICustomisableGridInfo.Caption
		Get
			' Prefixes the caption for grid use, so Caption "Sales" gives "Pivot - Sales".
			Return String.Format("Pivot - {0}", Me.Caption)
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_Title As String Implements ICustomisableGridInfo.Title
		Get
			Return Me.Title
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_Image As Image Implements ICustomisableGridInfo.Image
		Get
			Return Me.Image
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_LargeImage As Image Implements ICustomisableGridInfo.LargeImage
		Get
			Return Me.LargeImage
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_DataSourceXML As XElement Implements ICustomisableGridInfo.DataSourceXML
		Get
			Return DataSourceXML
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_DefaultLayout As Byte() Implements ICustomisableGridInfo.DefaultLayout
		Get
			' Supplies the grid layout, not DefaultPivotLayout, as the interface's default layout.
			Return DefaultGridLayout
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_DefaultObjectType As ObjectType Implements ICustomisableGridInfo.DefaultObjectType
		Get
			' No default object type is tied to a pivot customisation.
			Return ObjectType.None
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_ObjectTypeFieldName As String Implements ICustomisableGridInfo.ObjectTypeFieldName
		Get
			Return ObjectTypeFieldName
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_ObjectIdFieldName As String Implements ICustomisableGridInfo.ObjectIdFieldName
		Get
			Return ObjectIdFieldName
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_TransactionTypeFieldName As String Implements ICustomisableGridInfo.TransactionTypeFieldName
		Get
			Return TransactionTypeFieldName
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_TransactionIdFieldName As String Implements ICustomisableGridInfo.TransactionIdFieldName
		Get
			Return TransactionIdFieldName
		End Get
	End Property

	Private ReadOnly Property ICustomisableGridInfo_AllowExport As Boolean Implements ICustomisableGridInfo.AllowExport
		Get
			Return AllowExport
		End Get
	End Property

	''' <summary>
	''' Looks up the object type's entry in ObjectTypeInfoList and asks the current principal using
	''' that entry's Value. ObjectType.None, or a type not in the list, gives False. The edit,
	''' delete and access checks below follow the same pattern.
	''' </summary>
	Public Function CanAddItem(ByVal value As ObjectType) As Boolean Implements ICustomisableGridInfo.CanAddItem
		If value <> ObjectType.None Then
			Dim nvp = ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = value)
			If nvp IsNot Nothing Then
				Return Security.Principal.CurrentPrincipal.CanAddObject(nvp.Value)
			End If
		End If
		Return False
	End Function

	Public Function CanEditItem(ByVal value As ObjectType) As Boolean Implements ICustomisableGridInfo.CanEditItem
		If value <> ObjectType.None Then
			Dim nvp = ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = value)
			If nvp IsNot Nothing Then
				Return Security.Principal.CurrentPrincipal.CanEditObject(nvp.Value)
			End If
		End If
		Return False
	End Function

	Public Function CanDeleteItem(ByVal value As ObjectType) As Boolean Implements ICustomisableGridInfo.CanDeleteItem
		If value <> ObjectType.None Then
			Dim nvp = ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = value)
			If nvp IsNot Nothing Then
				Return Security.Principal.CurrentPrincipal.CanDeleteObject(nvp.Value)
			End If
		End If
		Return False
	End Function

	Public Function CanAccessItem(ByVal value As ObjectType) As Boolean Implements ICustomisableGridInfo.CanAccessItem
		If value <> ObjectType.None Then
			Dim nvp = ObjectTypeInfoList.GetList.FirstOrDefault(Function(obj) obj.Key = value)
			If nvp IsNot Nothing Then
				Return Security.Principal.CurrentPrincipal.CanAccessObject(nvp.Value)
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' The transaction edit, delete and access checks return False whatever type is passed.
	''' </summary>
	Public Function CanEditTransaction(ByVal value As TransactionType) As Boolean Implements ICustomisableGridInfo.CanEditTransaction
		Return False
	End Function

	Public Function CanDeleteTransaction(ByVal value As TransactionType) As Boolean Implements ICustomisableGridInfo.CanDeleteTransaction
		Return False
	End Function

	Public Function CanAccessTransaction(ByVal value As TransactionType) As Boolean Implements ICustomisableGridInfo.CanAccessTransaction
		Return False
	End Function

#End Region

#Region " IDisposable "

	''' <summary>
	''' Guards Dispose so the images are released at most once.
	''' </summary>
	Private disposedValue As Boolean

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' Disposes both images and clears the fields, so Image and LargeImage return
				' Nothing afterwards.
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
		' The flag is set even when disposing is False, after which a later Dispose(True) does
		' nothing.
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Public disposal entry point; it runs the core routine with disposing True so that both
		' images are released.
		Dispose(True)
	End Sub

#End Region

End Class

End Namespace
