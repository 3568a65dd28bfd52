' Read-only purchase transaction header that carries the common header fields plus a parent object
' id and type, which are generated rather than read from the row. Child_Fetch loads the header
' columns from one reader row. It then seeds a Random with the transaction id, so the same id gets
' the same generated parent on every fetch. ParentName turns that parent type and id into a
' display name by fetching the matching account, customer, supplier or product detail object each
' time it is read.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry

    <Serializable()>
    Public NotInheritable Class TestDataHeaderInfo
        Inherits PurchaseTransactionHeaderInfo(Of TestDataHeaderInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Registered CSLA properties behind ParentObjectId and ParentObjectType; in this class
        ''' they are set only by Child_Fetch through LoadProperty.
        ''' </summary>
        Protected Shared ReadOnly _ParentObjectIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ParentObjectId)
        Protected Shared ReadOnly _ParentObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(c) c.ParentObjectType)

        Public ReadOnly Property ParentObjectId As Int32
            Get
                Return GetProperty(Of Int32)(_ParentObjectIdProperty)
            End Get
        End Property

        Public ReadOnly Property ParentObjectType As Enumerations.ObjectType
            Get
                Return GetProperty(Of Enumerations.ObjectType)(_ParentObjectTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Builds a display name from the enum member's name text using the ToFriendlyName
        ''' extension.
        ''' </summary>
        Public ReadOnly Property ParentObjectTypeName As String
            Get
                Return ParentObjectType.ToString.ToFriendlyName()
            End Get
        End Property


        ''' <summary>
        ''' Each read calls the matching detail type's GetObject for the current parent id, so
        ''' ParentObjectId must be a valid id of that kind. Any object type outside the four cases
        ''' gives an empty string.
        ''' </summary>
        Public ReadOnly Property ParentName() As String
            Get
                Select Case Me.ParentObjectType

                    Case Enumerations.ObjectType.Account
                        Return GeneralLedger.AccountDetailInfo.GetObject(ParentObjectId).Description

                    Case Enumerations.ObjectType.Customer
                        Return Debtors.CustomerDetailInfo.GetObject(ParentObjectId).Name

                    Case Enumerations.ObjectType.Supplier
                        Return SupplierDetailInfo.GetObject(ParentObjectId).Name

                    Case Enumerations.ObjectType.Product
                        Return Inventory.ProductDetailInfo.GetObject(ParentObjectId).Description

                    Case Else
                        Return String.Empty

                End Select

            End Get
        End Property

#End Region

#Region " Common "

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private constructor, so callers cannot create instances directly; the list obtains them
        ''' through the base class's GetObject.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads one header from the reader's current row. The row's TransactionType must be one of
        ''' the nine purchase or job types tested below; otherwise an InvalidOperationException is
        ''' thrown before any property is loaded.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                If .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseRequisition OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseOrder OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseDelivery OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseReturn OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseInvoice OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.PurchaseCredit OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.JobCostedInvoice OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.JobCredit OrElse
                    .GetEnum(Of Enumerations.TransactionType)("TransactionType") = Enumerations.TransactionType.JobPreInvoice Then

                    LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionType"))
                    LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                    ' Seeding with Id makes the generated parent repeatable for each transaction.
                    ' The seed must be taken after the Id is loaded, or every row would be seeded
                    ' with the same unloaded value.
                    Dim rnd = New Random(Id)
                    LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    LoadProperty(_TotalProperty, .GetDecimal("Total"))
                    LoadProperty(_NoteProperty, .GetString("Notes"))

                    LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                    LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                    LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

                    LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                    LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                    LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                    LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                    LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                    LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))

                    ' Next(10) returns 0 to 9, so the parent id falls between 1 and 10: a draw of
                    ' 0 gives 1 and a draw of 9 gives 10. This is the first draw from the seeded
                    ' sequence, so it must stay before the type draw to keep each Id's results
                    ' unchanged.
                    LoadProperty(_ParentObjectIdProperty, rnd.Next(10) + 1)

                    ' Next(4) returns 0 to 3, so the second draw picks one of the four object
                    ' types that ParentName can resolve.
                    Select Case rnd.Next(4)
                        Case 0
                            LoadProperty(_ParentObjectTypeProperty, Enumerations.ObjectType.Account)
                        Case 1
                            LoadProperty(_ParentObjectTypeProperty, Enumerations.ObjectType.Customer)
                        Case 2
                            LoadProperty(_ParentObjectTypeProperty, Enumerations.ObjectType.Supplier)
                        Case 3
                            LoadProperty(_ParentObjectTypeProperty, Enumerations.ObjectType.Product)

                        Case Else
                    End Select

                Else
                    Throw New InvalidOperationException("Transaction Type must be a Purchase invoice, Purchase credit, costed invoice or preinvoice.")
                End If
            End With
        End Sub

#End Region

    End Class


End Namespace
