' Holds the editable rows of a suggest-orders wizard. Each row pairs a product and a location with
' a suggested order quantity and, when one is known, a supplier.
' SuggestOrdersWizardInfoList.GetList sends the wizard's filter collections as table parameters
' and its options as scalar parameters to a stored procedure. It then turns each result row into a
' new child item through GetObject and Child_Create. Rows loaded with supplier 0 let the user
' choose a supplier. Include can be set only while a supplier is present, and a rule flags
' included rows that have lost their supplier.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    <Serializable()>
    Public Class SuggestOrdersWizardInfo
        Inherits Core.CalvefenGeneralBusinessBase(Of SuggestOrdersWizardInfo)

#Region " Business Methods and Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' True only for rows loaded with SupplierId 0, and never changed afterwards. For example,
        ''' a loaded 0 keeps Supplier writable even after the user picks 42, while a row loaded with
        ''' 42 stays locked.
        ''' </summary>
        Private CanEditSupplier As Boolean
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Public Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Public ReadOnly Property Product As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Public ReadOnly Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the procedure may return no priority. A database null loads as Nothing
        ''' rather than zero.
        ''' </summary>
        Private Shared ReadOnly _SupplierPriorityProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.SupplierPriority)
        Public ReadOnly Property SupplierPriority As Integer?
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        <Validation.PositiveRange()>
        Public Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        ''' <summary>
        ''' Starts False for every row and can become True only on rows that have a supplier.
        ''' </summary>
        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                ' On a row with Supplier 0, an assignment is silently ignored and Include keeps
                ' its current value.
                If Supplier > 0 Then
                    SetProperty(_IncludeProperty, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Supplier is writable only on rows loaded without one, and Include is writable only while
        ''' Supplier &gt; 0. Every other property defers to the base. Names are compared with a
        ''' case-sensitive Equals.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_SupplierProperty.Name) Then
                Return CanEditSupplier
            ElseIf propertyName.Equals(_IncludeProperty.Name) Then
                Return Supplier > 0
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Attaches the supplier check to Include. Because Supplier is registered as a source
            ' for Include, changing Supplier re-runs that rule.
            ValidationRules.AddRule(AddressOf ValidateSupplier, _IncludeProperty)
            ValidationRules.AddDependentProperty(_SupplierProperty, _IncludeProperty)
        End Sub

        Private Shared Function ValidateSupplier(target As SuggestOrdersWizardInfo, e As Csla.Validation.RuleArgs) As Boolean
            ' Catches the case the Include setter cannot prevent. For example, a row loaded with 0
            ' is given supplier 42, Include is ticked, and the supplier is then set back to 0,
            ' which breaks this rule.
            If target.CanEditSupplier AndAlso target.Supplier = 0 AndAlso target.Include Then
                e.Description = "Record cannot be included without a supplier."
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            CanEditSupplier = False
        End Sub

#End Region

#Region " Data Access "

#Region " Shared Methods "

        ''' <summary>
        ''' Uses CreateChild rather than FetchChild, so each row starts as a new child built from
        ''' the reader's current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SuggestOrdersWizardInfo
            Return DataPortal.CreateChild(Of SuggestOrdersWizardInfo)(edr)
        End Function

#End Region

#Region " Data Portal "
        Private Sub Child_Create(ByVal edr As ExtendedSafeDataReader)
            ' The Id is not read from the result row; GetNextId supplies it.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_SupplierProperty, edr.GetInteger("SupplierId"))
            ' Must follow the supplier load. SupplierId 0 gives True and any other value gives
            ' False.
            CanEditSupplier = Supplier = 0
            LoadProperty(_ProductProperty, edr.GetInteger("ProductId"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_SupplierPriorityProperty, edr.GetNullableInteger("SupplierPriority"))
            ' The quantity comes from the procedure's SuggestOrder column.
            LoadProperty(_QuantityProperty, edr.GetDecimal("SuggestOrder"))
            ' Every row starts excluded, whatever the query returned, so the user must opt rows
            ' in.
            LoadProperty(_IncludeProperty, False)
            MyBase.Child_Create()
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Editable list of wizard rows. Unlike the read-only enquiry lists, it has no IsReadOnly lock
    ''' to lift while loading.
    ''' </summary>
    <Serializable()>
    Public Class SuggestOrdersWizardInfoList
        Inherits Core.CalvefenBusinessListBase(Of SuggestOrdersWizardInfoList, SuggestOrdersWizardInfo)


#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Public entry point. It passes the whole wizard object to Child_Fetch, which reads all
        ''' filters and options from it.
        ''' </summary>
        Public Shared Function GetList(data As SuggestOrdersWizard) As SuggestOrdersWizardInfoList
            Return DataPortal.FetchChild(Of SuggestOrdersWizardInfoList)(data)
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        Private Sub Child_Fetch(ByVal data As SuggestOrdersWizard)

            ' Only notifications are suspended during loading; the list itself stays editable
            ' throughout.
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSuggestOrdersWizard]"
                    ' Each filter collection travels as a table-valued parameter through the
                    ' AddTableParameter extension. The remaining options follow as plain scalar
                    ' values.
                    cmd.Parameters.AddTableParameter("@SupplierId", data.Suppliers)
                    cmd.Parameters.AddTableParameter("@SupplierGroupId", data.SupplierGroups)
                    cmd.Parameters.AddTableParameter("@SupplierSortCodeId", data.SupplierSortCodes)
                    cmd.Parameters.AddTableParameter("@ProductId", data.Products)
                    cmd.Parameters.AddTableParameter("@ProductGroupId", data.ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", data.ProductSortCodes)
                    cmd.Parameters.AddTableParameter("@LocationId", data.Locations)
                    cmd.Parameters.AddWithValue("@UseOrderEntry", data.UseOrderEntry)
                    cmd.Parameters.AddWithValue("@OrderEntryForwardDate", data.OrderEntryForwardDate)
                    cmd.Parameters.AddWithValue("@UseTransactionHistory", data.UseTransactionHistory)
                    cmd.Parameters.AddWithValue("@TransactionHistoryStartDate", data.TransactionHistoryStartDate)
                    cmd.Parameters.AddWithValue("@TransactionHistoryEndDate", data.TransactionHistoryEndDate)
                    cmd.Parameters.AddWithValue("@TransactionHistoryFrequencyInDays", data.TransactionHistoryFrequencyInDays)
                    cmd.Parameters.AddWithValue("@ShowAllSupplierProducts", data.ShowAllSupplierProducts)
                    cmd.Parameters.AddWithValue("@ShowHighestPrioritySuppliers", data.ShowHighestPrioritySuppliers)

                    ' The result set must supply SupplierId, ProductId, LocationId,
                    ' SupplierPriority and SuggestOrder for each row, since Child_Create reads
                    ' those columns.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(SuggestOrdersWizardInfo.GetObject(dr))
                        Loop
                    End Using

                End Using

            End Using

            ' Turns notifications back on once every row has been added.
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

End Namespace
