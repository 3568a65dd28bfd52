' Loads one service item as a read-only object through the data portal, either by id or by a code
' that is first resolved to an id with a scalar query. The fetch copies one row's text, flag and
' address fields into registered properties and keeps six related-entity ids as plain integers.
' Properties for the related entities look those ids up in DetailInfoCache on each read. The
' contracts, meters and counter-meters lists stay unloaded until first read, then are fetched by
' Id and kept. IsValid tells callers whether the fetch found a row.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' Serializable lets the data portal move the object between client and server as a whole.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemDetailInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Id has no setter; it only gets a value from LoadProperty in DataPortal_Fetch, so it
        ''' stays 0 when no row is found. The lazy lists below use it as their key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)
        Public ReadOnly Property ContactName() As String
            Get
                Return GetProperty(_ContactNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
        Public ReadOnly Property Street() As String
            Get
                Return GetProperty(_StreetProperty)
            End Get
        End Property

        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
        Public ReadOnly Property Suburb() As String
            Get
                Return GetProperty(_SuburbProperty)
            End Get
        End Property

        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
        Public ReadOnly Property PostCode() As String
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
        Public ReadOnly Property State() As String
            Get
                Return GetProperty(_StateProperty)
            End Get
        End Property

        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
        Public ReadOnly Property Country() As String
            Get
                Return GetProperty(_CountryProperty)
            End Get
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
        Public ReadOnly Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
        Public ReadOnly Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
        End Property

        ''' <summary>
        ''' The backing field is named for the EmailAddress column it is loaded from, not for the
        ''' Email property it serves.
        ''' </summary>
        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' The six integer ids below are filled only by DataPortal_Fetch and hold the keys used for
        ''' cache lookups.
        ''' </summary>
        Private _ProductId As Integer
        Private Shared ReadOnly _Product As PropertyInfo(Of Inventory.ProductDetailInfo) = RegisterProperty(Of Inventory.ProductDetailInfo)(Function(c) c.Product)
        Public ReadOnly Property Product() As Inventory.ProductDetailInfo
            Get
                ' Each read asks the shared DetailInfoCache for the product with the stored id, so
                ' this object keeps no reference of its own, and two reads can return different
                ' instances if the cache changes in between.
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(_ProductId)
            End Get
        End Property

        Private _FixedAssetId As Integer
        Private Shared ReadOnly _FixedAsset As PropertyInfo(Of FixedAssets.FixedAssetDetailInfo) = RegisterProperty(Of FixedAssets.FixedAssetDetailInfo)(Function(c) c.FixedAsset)
        Public ReadOnly Property FixedAsset() As FixedAssets.FixedAssetDetailInfo
            Get
                ' Same cache-backed lookup as Product, keyed by the fixed asset id from the fetch.
                Return DetailInfoCache.GetCache().GetObject(Of FixedAssets.FixedAssetDetailInfo)(_FixedAssetId)
            End Get
        End Property

        Private _ServiceGroupId As Integer
        Private Shared ReadOnly _ServiceGroup As PropertyInfo(Of ServiceGroupDetailInfo) = RegisterProperty(Of ServiceGroupDetailInfo)(Function(c) c.ServiceGroup)
        Public ReadOnly Property ServiceGroup() As ServiceGroupDetailInfo
            Get
                ' Same cache-backed lookup, keyed by the service group id.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceGroupDetailInfo)(_ServiceGroupId)
            End Get
        End Property

        Private _ServiceModelId As Integer
        ''' <summary>
        ''' ServiceModel has only the id field and the cache lookup, with no registered property.
        ''' </summary>
        Public ReadOnly Property ServiceModel() As ServiceModelDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ServiceModelDetailInfo)(_ServiceModelId)
            End Get
        End Property

        Private _CustomerId As Integer
        ''' <summary>
        ''' Customer and InvoiceCustomer are both customer objects but come from separate columns,
        ''' so they can name different customers.
        ''' </summary>
        Public ReadOnly Property Customer() As Debtors.CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Debtors.CustomerDetailInfo)(_CustomerId)
            End Get
        End Property

        Private _InvoiceCustomerId As Integer
        Public ReadOnly Property InvoiceCustomer() As Debtors.CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Debtors.CustomerDetailInfo)(_InvoiceCustomerId)
            End Get
        End Property

        Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of ServiceItemContractDetailInfoList) = RegisterProperty(Of ServiceItemContractDetailInfoList)(Function(c) c.Contracts)
        Public ReadOnly Property Contracts() As ServiceItemContractDetailInfoList
            Get
                ' FieldExists is false until LoadProperty first stores the list. The first read
                ' therefore queries the list for the current Id, and later reads return that same
                ' list without another query. If no row was fetched, the query runs for Id 0.
                If Not FieldManager.FieldExists(_ContractsProperty) Then
                    LoadProperty(_ContractsProperty, ServiceItemContractDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ContractsProperty)
            End Get
        End Property

        Private Shared ReadOnly _MetersProperty As PropertyInfo(Of ServiceItemMeterDetailInfoList) = RegisterProperty(Of ServiceItemMeterDetailInfoList)(Function(c) c.Meters)
        Public ReadOnly Property Meters() As ServiceItemMeterDetailInfoList
            Get
                ' Same load-once pattern as Contracts, keyed by Id.
                If Not FieldManager.FieldExists(_MetersProperty) Then
                    LoadProperty(_MetersProperty, ServiceItemMeterDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_MetersProperty)
            End Get
        End Property

        Private Shared ReadOnly _CounterMetersProperty As PropertyInfo(Of MeterLookupInfoList) = RegisterProperty(Of MeterLookupInfoList)(Function(c) c.CounterMeters)
        Public ReadOnly Property CounterMeters() As MeterLookupInfoList
            Get
                If Not FieldManager.FieldExists(_CounterMetersProperty) Then
                    ' Same load-once pattern, using the counter-meter query for this item's Id.
                    LoadProperty(_CounterMetersProperty, MeterLookupInfoList.GetCounterMeterList(Id))
                End If
                Return GetProperty(_CounterMetersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Starts False and becomes True only when the reader returns a row. This lets callers tell
        ''' a found item from an empty object whose properties are all defaults.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                IsValid = _isValid
            End Get
        End Property

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' A private constructor forces creation through the GetObject factories and the data
        ''' portal.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation

        End Sub

#End Region

#Region " Factory Methods "
        Public Overloads Shared Function GetObject(ByVal Id As Integer) As ServiceItemDetailInfo
            ' The data portal matches SingleCriteria of Integer to DataPortal_Fetch below.
            Return DataPortal.Fetch(Of ServiceItemDetailInfo)(New SingleCriteria(Of ServiceItemDetailInfo, Integer)(Id))
        End Function

        Public Overloads Shared Function GetObject(ByVal code As String) As ServiceItemDetailInfo

            ' Only fixed table and column names go into the format string; the code value is bound
            ' as @Code. If no row matches, the scalar comes back as Nothing and GetValueOrDefault
            ' turns it into 0, so GetObject(0) runs instead of an exception. For example, an
            ' unknown code "X" leads to GetObject(0).
            Return GetObject(ScalarCommand.Execute(Of Integer?)( _
                             String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                    "                                                    WHERE {2} = @Code", _
                                                    "ServiceItemId", _
                                                    "[sv].[ServiceItem]", _
                                                    "Code"), _
                                "@Code", code).GetValueOrDefault(0))


        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the data portal with the id wrapped in SingleCriteria.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceItemDetailInfo, Integer))

            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' manager, even if a read throws.
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = manager.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' The command runs the stored procedure named below, with the criteria id as
                    ' its only parameter.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItem]"

                    cmd.Parameters.AddWithValue("@ServiceItemId", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            ' Only the first row is read; any extra rows are ignored. When there
                            ' is no row, nothing is loaded and _isValid stays False.
                            If .Read Then
                                ' mark this object as valid
                                _isValid = True
                                ' load the original stuff
                                LoadProperty(_IdProperty, .GetInteger("ServiceItemId"))
                                ' Each value goes through LoadProperty, not a setter, so the
                                ' read-only properties can be filled here.
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))
                                LoadProperty(_ContactNameProperty, .GetString("ContactName"))
                                LoadProperty(_StreetProperty, .GetString("Street"))
                                LoadProperty(_SuburbProperty, .GetString("Suburb"))
                                LoadProperty(_StateProperty, .GetString("State"))
                                LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                                LoadProperty(_CountryProperty, .GetString("Country"))
                                LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                                LoadProperty(_MobileProperty, .GetString("Mobile"))
                                LoadProperty(_EmailAddressProperty, .GetString("EmailAddress"))

                                ' The related ids are kept as plain fields instead of loading the
                                ' related objects now. The cache-backed properties above resolve
                                ' them only when they are read.
                                _ProductId = .GetInteger("ProductId")
                                _FixedAssetId = .GetInteger("FixedAssetId")
                                _ServiceGroupId = .GetInteger("ServiceGroupId")
                                _ServiceModelId = .GetInteger("ServiceModelId")
                                _CustomerId = .GetInteger("CustomerId")
                                ' The invoice customer id is read separately from CustomerId,
                                ' which keeps the two customers independent.
                                _InvoiceCustomerId = .GetInteger("InvoiceCustomerId")
                            End If
                        End With
                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
