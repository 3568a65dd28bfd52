' Loads one insurance policy record as a read-only object, by numeric id or by code, and exposes
' its columns as CSLA-managed properties. GetObject(code) turns the code into an id with a scalar
' query and then calls GetObject(id), which runs DataPortal_Fetch through the data portal.
' DataPortal_Fetch reads the single matching row from [fa].[Insurance] and sets IsValid only when
' a row was found. The insurance type and the supplier are not loaded with the row. The fetch
' keeps only their ids in plain fields, and the InsuranceType and InsuranceSupplier properties
' fetch the related lookup objects on first access and cache them in the field manager.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    ''' <summary>
    ''' Read-only root object containing the
    ''' most common fields for an Insurance.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class InsuranceDetailInfo
        Inherits CalvefenReadOnlyBase(Of InsuranceDetailInfo)


#Region " Business Methods "

        ''' <summary>
        ''' Registered property info objects like this one let the base class store and read each
        ''' value through its field manager; the lambda names the public property the info belongs
        ''' to.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base class Id so this can be handled like other objects of the same base;
        ''' the value comes from the InsuranceId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the IsActive column, not from a column named Active.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key copied from the InsuranceTypeId column during fetch; it is a plain field
        ''' rather than a managed property, and only InsuranceType reads it.
        ''' </summary>
        Private _insuranceTypeId As Int32

        Private Shared ReadOnly _InsuranceTypeProperty As Csla.PropertyInfo(Of InsuranceTypeDetailInfo) = RegisterProperty(Of InsuranceTypeDetailInfo)(Function(c) c.InsuranceType)
        Public ReadOnly Property InsuranceType() As InsuranceTypeDetailInfo
            Get
                ' Lazy load: the first read pulls the type lookup through its own GetObject and
                ' stores it, so later reads return the cached object without another query. The id
                ' is set only at fetch time, so the cached object never has to be refreshed.
                If Not FieldManager.FieldExists(_InsuranceTypeProperty) Then
                    LoadProperty(_InsuranceTypeProperty, InsuranceTypeDetailInfo.GetObject(_insuranceTypeId))
                End If
                Return GetProperty(_InsuranceTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _PolicyNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PolicyNumber)
        Public ReadOnly Property PolicyNumber() As String
            Get
                Return GetProperty(_PolicyNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _PolicyStartDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.PolicyStartDate)
        Public ReadOnly Property PolicyStartDate() As Date
            Get
                Return GetProperty(_PolicyStartDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the expiry column is read with GetNullableDateTime, while the start
        ''' date is read as a plain Date.
        ''' </summary>
        Private Shared ReadOnly _PolicyExpiryDateProperty As Csla.PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.PolicyExpiryDate)
        Public ReadOnly Property PolicyExpiryDate() As Date?
            Get
                Return GetProperty(_PolicyExpiryDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnnualPremiumProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AnnualPremium)
        Public ReadOnly Property AnnualPremium() As Decimal
            Get
                Return GetProperty(_AnnualPremiumProperty)
            End Get
        End Property

        Private Shared ReadOnly _InsuredAmountProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InsuredAmount)
        Public ReadOnly Property InsuredAmount() As Decimal
            Get
                Return GetProperty(_InsuredAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReplacementCostProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReplacementCost)
        Public ReadOnly Property ReplacementCost() As Decimal
            Get
                Return GetProperty(_ReplacementCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _InsuredAtFairMarketValueProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.InsuredAtFairMarketValue)
        Public ReadOnly Property InsuredAtFairMarketValue() As Boolean
            Get
                Return GetProperty(_InsuredAtFairMarketValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Supplier foreign key from the InsuranceSupplierId column, held only for the lazy
        ''' InsuranceSupplier lookup below.
        ''' </summary>
        Private _InsuredSupplierId As Int32
        Private Shared ReadOnly _InsuranceSupplierProperty As Csla.PropertyInfo(Of Creditors.SupplierDetailInfo) = RegisterProperty(Of Creditors.SupplierDetailInfo)(Function(c) c.InsuranceSupplier)
        Public ReadOnly Property InsuranceSupplier() As Creditors.SupplierDetailInfo
            Get
                ' Same lazy pattern as InsuranceType: the supplier is fetched once from the
                ' Creditors lookup and then served from the field manager.
                If Not FieldManager.FieldExists(_InsuranceSupplierProperty) Then
                    LoadProperty(_InsuranceSupplierProperty, Creditors.SupplierDetailInfo.GetObject(Me._InsuredSupplierId))
                End If
                Return GetProperty(_InsuranceSupplierProperty)
            End Get
        End Property
        ''' <summary>
        ''' Stays False unless DataPortal_Fetch found a row. A lookup by an unknown id or code
        ''' therefore returns an object with IsValid False and default property values rather than
        ''' failing, and callers test this flag to tell the two cases apart.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Me._isValid
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Private, so instances come only from the GetObject factories by way of the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " Data Access "
        ''' <summary>
        '''     Retrieves the details of an insurance from the 
        '''     database by its code.
        ''' </summary>
        ''' <param name="code">code of the insurance to be retrieved.</param>
        ''' <returns>The InsuranceDetailInfo object requested.</returns>
        Public Shared Function GetObject(code As String) As InsuranceDetailInfo
            ' Finds the id for the code with a parameterised scalar query. GetValueOrDefault(0)
            ' turns a no-match NULL into 0, so an unknown code is fetched as id 0 and, when no row
            ' has that id, comes back with IsValid False. Table and column names are fixed
            ' literals placed by String.Format; only the code is a parameter.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "InsuranceId", "[fa].[Insurance]", "Code"),
                                                    "@Code", code
                                                    ).GetValueOrDefault(0)
                   )
        End Function

        ''' <summary>
        '''     Retrieves the details of an insurance from the 
        '''     database by its ID.
        ''' </summary>
        ''' <param name="Id">ID of the insurance to be retrieved.</param>
        ''' <returns>The InsuranceDetailInfo object requested.</returns>
        Public Shared Function GetObject(Id As Int32) As InsuranceDetailInfo
            ' The CSLA data portal constructs the object and calls DataPortal_Fetch with this
            ' criteria.
            Return Csla.DataPortal.Fetch(Of InsuranceDetailInfo)(New Csla.SingleCriteria(Of InsuranceDetailInfo, Int32)(Id))
        End Function

        ''' <summary>
        '''     Loads a InsuranceDetailInfo object from the database based on the given
        '''     InsuranceDetailInfo criteria.
        ''' </summary>
        ''' <param name="criteria">The fetch criteria.</param>
        Private Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of InsuranceDetailInfo, Int32))
            ' Opens the Platform connection from ConnectionManager. The nested Using blocks
            ' dispose the reader, the command and the manager in reverse order, even if a read
            ' throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' SELECT * is read by column name below, so column order does not matter, but
                    ' every column named in the reads must exist.
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id",
                              "[fa].[Insurance]", "InsuranceId")
                    ' Only the id is sent as a parameter; the table and key column come from the
                    ' fixed literals above.
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' At most one row is read, and any further rows are ignored. With no
                            ' row, every property keeps its default and IsValid stays False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("InsuranceId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' Only the id is kept here; InsuranceType loads the type object
                                ' later.
                                _insuranceTypeId = .GetInteger("InsuranceTypeId")
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_PolicyNumberProperty, .GetString("PolicyNumber"))
                                LoadProperty(_PolicyStartDateProperty, .GetDateTime("PolicyStartDate"))
                                LoadProperty(_PolicyExpiryDateProperty, .GetNullableDateTime("PolicyExpiryDate"))
                                LoadProperty(_AnnualPremiumProperty, .GetDecimal("AnnualPremium"))
                                LoadProperty(_InsuredAmountProperty, .GetDecimal("InsuredAmount"))
                                LoadProperty(_ReplacementCostProperty, .GetDecimal("ReplacementCost"))
                                LoadProperty(_InsuredAtFairMarketValueProperty, .GetBoolean("InsuredAtFairMarketValue"))
                                Me._InsuredSupplierId = .GetInteger("InsuranceSupplierId")
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub
#End Region

    End Class

End Namespace
