Imports Csla
Imports Csla.Data
Imports Csla.Serialization

Imports System.Data.SqlClient

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class AssemblyInfo
        Inherits CalvefenReadOnlyBase(Of AssemblyInfo)
        Implements ICustomViewData

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return Me.ProductDetails.Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me.ProductDetails.Description
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return String.Format("{0} ({1})", Me.ProductDetails.Description, Me.ProductDetails.Code)
            End Get
        End Property

        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return Me.ProductDetails.SortCode.Description
            End Get
        End Property

        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
        Public ReadOnly Property GroupDescription() As String

            Get

                Return Me.ProductDetails.Group.Description

            End Get

        End Property

        Public ReadOnly Property IsActive() As Boolean

            Get

                Return Me.ProductDetails.Active

            End Get

        End Property

        Public ReadOnly Property IsDiminishedStock() As Boolean

            Get

                Return Me.ProductDetails.IsDiminishingStock

            End Get

        End Property

        Public ReadOnly Property IsSerialTracked() As Boolean

            Get

                Return Me.ProductDetails.IsSerialTracked

            End Get

        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        ''' <summary>
        ''' Gets the created on.
        ''' </summary>
        ''' <value>The created on.</value>
        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Gets the last modified on.
        ''' </summary>
        ''' <value>The last modified on.</value>
        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of Enumerations.ComponentItemType) = RegisterProperty(Of Enumerations.ComponentItemType)(Function(c) c.ItemType)
        Public ReadOnly Property ItemType() As Enumerations.ComponentItemType
            Get
                Return GetProperty(_ItemTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LeadTimeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
        Public ReadOnly Property LeadTime() As Decimal
            Get
                Return GetProperty(_LeadTimeProperty)
            End Get
        End Property

        Private Shared WastagePercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WastagePercentage)
        Public ReadOnly Property WastagePercentage() As Decimal
            Get
                Return GetProperty(WastagePercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanManufactureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufacture)
        Public ReadOnly Property CanManufacture() As Boolean
            Get
                Return GetProperty(_CanManufactureProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanManufactureOnTheFlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnTheFly)
        Public ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                Return GetProperty(_CanManufactureOnTheFlyProperty)
            End Get
        End Property

        Private Shared ReadOnly _CanManufactureOnDeliveryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnDelivery)
        Public ReadOnly Property CanManufactureOnDelivery() As Boolean
            Get
                Return GetProperty(_CanManufactureOnDeliveryProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsExplodableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsExplodable)
        Public ReadOnly Property IsExplodable() As Boolean
            Get
                Return GetProperty(_IsExplodableProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of ProductDetailInfo) = RegisterProperty(Of ProductDetailInfo)(Function(c) c.ProductDetails)
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                If Not FieldManager.FieldExists(_ProductDetailsProperty) Then

                    LoadProperty(_ProductDetailsProperty, ProductDetailInfo.GetObject(Me.ProductId))

                End If
                Return GetProperty(_ProductDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ShowComponentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowComponents)
        Public ReadOnly Property ShowComponents() As Boolean
            Get
                Return GetProperty(_ShowComponentsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ComponentProperty As PropertyInfo(Of AssemblyComponentInfoList) = RegisterProperty(Of AssemblyComponentInfoList)(Function(c) c.Components)
        Public ReadOnly Property Components() As AssemblyComponentInfoList
            Get
                If Not FieldManager.FieldExists(_ComponentProperty) Then
                    LoadProperty(_ComponentProperty, AssemblyComponentInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ComponentProperty)
            End Get
        End Property

        Private Shared ReadOnly _ComponentWhereUsedProperty As PropertyInfo(Of ComponentWhereUsedInfoList) = RegisterProperty(Of ComponentWhereUsedInfoList)(Function(c) c.ComponentWhereUsed)
        Public ReadOnly Property ComponentWhereUsed() As ComponentWhereUsedInfoList
            Get
                If Not FieldManager.FieldExists(_ComponentWhereUsedProperty) Then
                    LoadProperty(_ComponentWhereUsedProperty, ComponentWhereUsedInfoList.GetList(Me.ProductId))
                End If
                Return GetProperty(_ComponentWhereUsedProperty)
            End Get
        End Property

#End Region

#Region " Authorization Rules "

        Public Shared Function CanAccess() As Boolean

            Return Principal.CurrentPrincipal.CanAccessObject(GetType(AssemblyInfo).FullName)

        End Function

#End Region

#Region " Factory Methods "

        Private _customViewData As New Dictionary(Of String, System.Data.DataSet)

        Private Sub New()
            ' require use of factory method 
        End Sub

        Public Shared Function GetObject(ByVal ProductId As Integer) As AssemblyInfo

            Return Csla.DataPortal.FetchChild(Of AssemblyInfo)(New SingleCriteria(Of AssemblyInfo, Integer)(ProductId))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetches the specified criteria.
        ''' </summary>
        ''' <param name="criteria">The criteria.</param>
        Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of AssemblyInfo, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = cm.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT ba.*, p.{0} " & vbCrLf & _
                                                        "FROM {1} as ba " & vbCrLf & _
                                                        "INNER JOIN {2} as p on p.{3} = ba.{4} " & vbCrLf & _
                                                        "WHERE ba.{5} = @ProductId AND ba.{6} = @TrueValue", _
                                                        "Description", "[ic].[Assembly]", "[ic].[Product]", "ProductId", "ProductId", "ProductId", "CurrentVersion")
                    command.Parameters.AddWithValue("@ProductId", criteria.Value)
                    command.Parameters.AddWithValue("@TrueValue", True)

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                        If reader.Read Then

                            With reader

                                LoadProperty(_IdProperty, .GetInteger("AssemblyId"))
                                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                                LoadProperty(_LeadTimeProperty, .GetDecimal("LeadTime"))
                                LoadProperty(_CanManufactureProperty, .GetBoolean("CanManufacture"))
                                LoadProperty(_CanManufactureOnTheFlyProperty, .GetBoolean("CanManufactureOnTheFly"))
                                LoadProperty(_CanManufactureOnDeliveryProperty, .GetBoolean("CanManufactureOnDelivery"))
                                LoadProperty(_IsExplodableProperty, .GetBoolean("IsExplodable"))
                                LoadProperty(_ShowComponentsProperty, .GetBoolean("ShowComponents"))
                                'load the created and last modified fields
                                LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                                LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))

                            End With

                        Else

                            LoadProperty(_IdProperty, 0)
                            LoadProperty(_ProductIdProperty, criteria.Value)
                            LoadProperty(_CanManufactureProperty, False)

                        End If

                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region "ICustomViewData"

        Public Function GetCustomViewData(ByVal info As ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData

            If Not _customViewData.ContainsKey(info.Name) Then

                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Me.Id))

            End If

            Return _customViewData(info.Name)

        End Function

#End Region

    End Class

End Namespace
