' Holds the inventory module's single record of settings as a CSLA business object. GetObject
' checks permissions, then DataPortal_Fetch reads one row from a view and parses each column into
' a registered property. Validation rules run when ProjectLevel or PostByMethod changes, and they
' query product, location and product-group tables. DataPortal_Update writes each changed field as
' a key/value pair through a merge stored procedure, all inside one transaction scope.
' ProjectLevel and ForceProject are linked: while ProjectLevel is None, ForceProject cannot be
' written and is reset to False both during validation and before saving.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports System.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations

Namespace Inventory

  ''' <summary>
  ''' Only one instance of these settings exists, so the object is never created or deleted through
  ''' the data portal. It only implements ILockableObject so the settings can be locked while they
  ''' are being edited.
  ''' </summary>
  <Serializable()> Public Class Defaults : Inherits CalvefenGeneralBusinessBase(Of Defaults) : Implements ILockableObject

 
#Region "Business Properties and Methods"

#Region "Business Properties"

    ''' <summary>
    ''' The value is fixed at 1 because there is a single settings record. The application log entry
    ''' written on save uses this value.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return 1
      End Get
    End Property

    ''' <summary>
    ''' Each setting follows the same pattern: a registered PropertyInfo that backs a managed field,
    ''' with GetProperty and SetProperty doing the authorisation and change tracking. The
    ''' PropertyInfo is also the handle that SaveDefault uses to find dirty fields.
    ''' </summary>
    Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
    Public Property ShowAutoPostingScreen As Boolean
      Get
        Return GetProperty(_ShowAutoPostingScreenProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ShowAutoPostingScreenProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Stored under the key SHOW_INACTIVE_PRODUCTS_ON_TRANSACTION. Like every Boolean here, it is
    ''' saved as the text of the value and parsed back with Boolean.TryParse.
    ''' </summary>
    Private Shared ReadOnly _ShowInactiveProductsOnTransactionProperty As PropertyInfo(Of Boolean) _
                      = RegisterProperty(Of Boolean)(Function(c) c.ShowInactiveProductsOnTransaction)
    Public Property ShowInactiveProductsOnTransaction As Boolean
      Get
        Return GetProperty(_ShowInactiveProductsOnTransactionProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ShowInactiveProductsOnTransactionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Validation rules hang off this property, and it also gates whether ForceProject can be
    ''' written. Setting it to None makes ValidateProjectLevel clear ForceProject.
    ''' </summary>
    Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = _
                                      RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
    Public Property ProjectLevel As TransactionLevelMethod
      Get
        Return GetProperty(_ProjectLevelProperty)
      End Get
      Set(ByVal value As TransactionLevelMethod)
        SetProperty(_ProjectLevelProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' This field cannot be written while ProjectLevel is None; see CanWriteProperty. Because it is
    ''' force-saved on every update, its stored value always matches the loaded value.
    ''' </summary>
    Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = _
                               RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
    Public Property ForceProject As Boolean
      Get
        Return GetProperty(_ForceProjectProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ForceProjectProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The value is treated as flags: ProductGroup, Location, or both combined.
    ''' ValidatePostByMethod rejects any other value.
    ''' </summary>
    Private Shared ReadOnly _PostByMethodProperty As PropertyInfo(Of InventoryPostByMethod) = _
                                    RegisterProperty(Of InventoryPostByMethod)(Function(c) c.PostByMethod)

    Public Property PostByMethod As InventoryPostByMethod
      Get
        Return GetProperty(_PostByMethodProperty)
      End Get
      Set(ByVal value As InventoryPostByMethod)
        SetProperty(_PostByMethodProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The auto-number objects are built during fetch from a type name, a table and a column.
    ''' DataPortal_Update does not pass them to SaveDefault.
    ''' </summary>
    Private Shared ReadOnly _TransferNumberProperty As PropertyInfo(Of TransactionAutoNumber) _
                      = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.TransferNumber)
    Public Property TransferNumber As TransactionAutoNumber
      Get
        Return GetProperty(_TransferNumberProperty)
      End Get
      Set(ByVal value As TransactionAutoNumber)
        SetProperty(_TransferNumberProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _StocktakeNumberProperty As PropertyInfo(Of TransactionAutoNumber) _
                      = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.StocktakeNumber)
    Public Property StocktakeNumber As TransactionAutoNumber
      Get
        Return GetProperty(_StocktakeNumberProperty)
      End Get
      Set(ByVal value As TransactionAutoNumber)
        SetProperty(_StocktakeNumberProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Kept as raw text, with no parsing on load, and saved exactly as it is.
    ''' </summary>
    Private Shared ReadOnly _PriceScalesProperty As PropertyInfo(Of String) = _
                              RegisterProperty(Of String)(Function(c) c.PriceScales)
    Public Property PriceScales As String
      Get
        Return GetProperty(_PriceScalesProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_PriceScalesProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _SalesPricePrecisionProperty As PropertyInfo(Of Integer) = _
                          RegisterProperty(Of Integer)(Function(c) c.SalesPricePrecision)
    ''' <summary>
    ''' The precision is declared to lie in the range 0 through 4. On load, a value that cannot be
    ''' parsed becomes 0.
    ''' </summary>
    <Range(0, 4)> Public Property SalesPricePrecision As Integer
      Get
        Return GetProperty(_SalesPricePrecisionProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SalesPricePrecisionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _MassUnitProperty As PropertyInfo(Of MassUnit) = _
                                     RegisterProperty(Of MassUnit)(Function(c) c.MassUnit)
    Public Property MassUnit As MassUnit
      Get
        Return GetProperty(_MassUnitProperty)
      End Get
      Set(ByVal Value As MassUnit)
        SetProperty(_MassUnitProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly _VolumeUnitProperty As PropertyInfo(Of VolumeUnit) = _
                                 RegisterProperty(Of VolumeUnit)(Function(c) c.VolumeUnit)
    Public Property VolumeUnit As VolumeUnit
      Get
        Return GetProperty(_VolumeUnitProperty)
      End Get
      Set(ByVal Value As VolumeUnit)
        SetProperty(_VolumeUnitProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Saved under the key INCLUDED_PICTURES and loaded from the IncludedPictures column by
    ''' converting an integer to the enum.
    ''' </summary>
    Private Shared ReadOnly _IncludedPictures As PropertyInfo(Of IncludedPictureType) = _
                                  RegisterProperty(Of IncludedPictureType)(Function(c) c.IncludedPictures)
    Public Property IncludedPictures As IncludedPictureType
      Get
        Return GetProperty(_IncludedPictures)
      End Get
      Set(ByVal Value As IncludedPictureType)
        SetProperty(_IncludedPictures, Value)
      End Set
    End Property

    Private Shared ReadOnly _WarnOnNegativeStockMovementProperty As PropertyInfo(Of Boolean) _
             = RegisterProperty(Of Boolean)(Function(c) c.WarnOnNegativeStockMovement)
    Public Property WarnOnNegativeStockMovement As Boolean
      Get
        Return GetProperty(_WarnOnNegativeStockMovementProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_WarnOnNegativeStockMovementProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _WarnOnNegativeSalesOrdersProperty As PropertyInfo(Of Boolean) _
               = RegisterProperty(Of Boolean)(Function(c) c.WarnOnNegativeSalesOrders)
    Public Property WarnOnNegativeSalesOrders As Boolean
      Get
        Return GetProperty(_WarnOnNegativeSalesOrdersProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_WarnOnNegativeSalesOrdersProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ShowProductPictureOnTransactionsProperty As PropertyInfo(Of Boolean) _
               = RegisterProperty(Of Boolean)(Function(c) c.ShowProductPictureOnTransactions)
    Public Property ShowProductPictureOnTransactions As Boolean
      Get
        Return GetProperty(_ShowProductPictureOnTransactionsProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ShowProductPictureOnTransactionsProperty, value)
      End Set
    End Property

    Private Shared _UseProductSearchProperty As PropertyInfo(Of Boolean) = _
                                   RegisterProperty(Of Boolean)(Function(c) c.UseProductSearch)
    Public Property UseProductSearch As Boolean
      Get
        Return GetProperty(_UseProductSearchProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_UseProductSearchProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Unlike the other settings, this one is not read in DataPortal_Fetch and is not written by
    ''' SaveDefault.
    ''' </summary>
    Private Shared ReadOnly _DefaultSearchProperty As PropertyInfo(Of SearchDefaultList) = _
                                     RegisterProperty(Of SearchDefaultList)(Function(c) c.DefaultSearch)

    ''' <summary>
    ''' The list is loaded lazily on first access. LoadProperty sets the field without the property
    ''' checks that SetProperty applies, so fetching the list does not mark it as a change.
    ''' </summary>
    Public ReadOnly Property DefaultSearch As SearchDefaultList
      Get
        If Not FieldManager.FieldExists(_DefaultSearchProperty) Then
          LoadProperty(_DefaultSearchProperty, SearchDefaultList.GetList)
        End If
        Return GetProperty(_DefaultSearchProperty)
      End Get
    End Property

    ''' <summary>
    ''' This holds the numbering setup for the product Code column, built from the Product type name
    ''' and its table.
    ''' </summary>
    Private Shared ReadOnly _ProductNumberProperty As PropertyInfo(Of TransactionAutoNumber) _
                 = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ProductNumber)
    Public Property ProductNumber As TransactionAutoNumber
      Get
        Return GetProperty(_ProductNumberProperty)
      End Get
      Set(ByVal Value As TransactionAutoNumber)
        SetProperty(_ProductNumberProperty, Value)
      End Set
    End Property

#End Region

#Region "Business Methods"

    ''' <summary>
    ''' Reads a single stored value by key straight from the defaults table, without fetching the
    ''' whole object. The column and table names are fixed literals formatted into the SQL, and only
    ''' the key is passed as a parameter. The keys are the same ones SaveDefault writes, for example
    ''' "PROJECT_LEVEL".
    ''' </summary>
    Public Shared Function GetSetting(Of T)(ByVal Key As String) As T
      Dim SqlQuery As String = String.Format("SELECT {0} 
                                           FROM {1} 
                                           WHERE {2} = @OptionKey",
                                             "OptionValue",
                                             "[ic].[Defaults]",
                                             "OptionKey")
      Dim params As New Dictionary(Of String, Object)
      params.Add("@OptionKey", Key)
      Return ScalarCommand.Execute(Of T)(SqlQuery, params)
    End Function

    ''' <summary>
    ''' Convenience overload that returns the raw stored text.
    ''' </summary>
    Public Shared Function GetSetting(ByVal Key As String) As String
      Return GetSetting(Of String)(Key)
    End Function

    ''' <summary>
    ''' Blocks writing ForceProject while ProjectLevel is None. For example, with ProjectLevel =
    ''' None, CanWriteProperty("ForceProject") returns False. Every other property falls through to
    ''' the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = TransactionLevelMethod.None Then
          Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function


#End Region
#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' ValidateProjectLevel is registered before the licensing rule on the same property, so
    ''' ForceProject is already cleared when ProjectLevel becomes None.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of Defaults)(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
      ValidationRules.AddRule(AddressOf CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)
      ValidationRules.AddRule(Of Defaults)(AddressOf ValidatePostByMethod, _PostByMethodProperty)
    End Sub

    ''' <summary>
    ''' When both flags are set, the product checks are skipped. Otherwise exactly one method must
    ''' be chosen, no product or structured product may still use the method being dropped, and the
    ''' active rows of the chosen kind must have all four posting accounts.
    ''' </summary>
    Private Shared Function ValidatePostByMethod(ByVal target As Defaults, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' ProductGroup Or Location is the combined value. Any other value means a single method, or
      ' an invalid one.
      If (target.PostByMethod <> (InventoryPostByMethod.ProductGroup Or InventoryPostByMethod.Location)) Then
        ' Every failure inside this block is an error. Only the account check at the end
        ' downgrades to a warning.
        e.Severity = Csla.Validation.RuleSeverity.Error
        ' Having reached this point, the value is neither the combined flags nor a single method.
        ' Zero, for instance, lands here.
        If (target.PostByMethod <> InventoryPostByMethod.ProductGroup) AndAlso _
           (target.PostByMethod <> InventoryPostByMethod.Location) Then
          e.Description = "At least one posting method must be selected"
          Return False
        End If

        ' IIf picks the method that is not selected. For example, if PostByMethod = Location, the
        ' query looks for products whose InventoryPostByMethodId equals ProductGroup, because
        ' those products would lose their posting method.
        If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @PostingMethodId",
                                                  "[ic].[Product]", "InventoryPostByMethodId"),
                                      "@PostingMethodId",
                                      IIf(target.PostByMethod = InventoryPostByMethod.ProductGroup,
                                      InventoryPostByMethod.Location,
                                      InventoryPostByMethod.ProductGroup)) Then

          e.Description = "Unable to change posting method due to product definitions"
          Return False
        End If

        ' Runs the same opposite-method test against structured products.
        If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @PostingMethodId",
                                                  "[ic].[StructuredProduct]", "InventoryPostByMethodId"),
                                      "@PostingMethodId",
                                      IIf(target.PostByMethod = InventoryPostByMethod.ProductGroup,
                                      InventoryPostByMethod.Location,
                                      InventoryPostByMethod.ProductGroup)) Then

          e.Description = "Unable to change posting method due to structured product definitions"
          Return False
        End If
      End If

      ' Check posting accounts
      Dim SqlCheckAccounts As String
      Dim ErrorMessage As String
      ' Only the exact value Location checks the locations table. ProductGroup and the combined
      ' value both fall into the Else branch and check product groups only.
      If target.PostByMethod = InventoryPostByMethod.Location Then
        ErrorMessage = "Locations"
        SqlCheckAccounts = String.Format("SELECT TOP 1 'a' 
                       FROM {0}
                      WHERE {1} = 1
                        AND ({2} IS NULL
                             OR {3} IS NULL
                             OR {4} IS NULL
                             OR {5} IS NULL)",
                                "[ic].[Location]", "IsActive", _
                                "SalesAccountId",
                                "PurchasesAccountId", _
                                "ClosingInventoryAccountId",
                                "InventoryAccountId")
      Else
        ErrorMessage = "Product Groups"
        SqlCheckAccounts = String.Format("SELECT TOP 1 'a' 
                       FROM {0}
                      WHERE {1} = 1
                        AND ({2} IS NULL
                             OR {3} IS NULL
                             OR {4} IS NULL
                             OR {5} IS NULL)",
                                "[ic].[ProductGroup]", "IsActive", _
                                "SalesAccountId",
                                "PurchasesAccountId", _
                                "ClosingInventoryAccountId",
                                "InventoryAccountId")
      End If

      ' The description is set before the query, but it is only shown when the rule returns False.
      ' Missing accounts are reported as a warning, so they do not block the save.
      e.Severity = Csla.Validation.RuleSeverity.Warning
      e.Description = String.Format("Mandatory postings accounts for one or more active {0} are missing.", ErrorMessage)
      ' Returns True when no active row is missing any of the sales, purchases, closing inventory
      ' or inventory account ids.
      Return Not ScalarCommand.RecordExists(SqlCheckAccounts)
    End Function

    ''' <summary>
    ''' Always returns True. It exists to clear ForceProject when ProjectLevel is None.
    ''' </summary>
    Private Shared Function ValidateProjectLevel(target As Defaults, _
                                                 e As Csla.Validation.RuleArgs) As Boolean
      If target.ProjectLevel = TransactionLevelMethod.None Then
        ' The bypass is needed because CanWriteProperty refuses ForceProject in exactly this
        ' state, so a plain assignment would be rejected.
        Using (target.BypassPropertyChecks)
          target.ForceProject = False
        End Using
      End If
      Return True
    End Function
#End Region

#Region "Data Access"

    ''' <summary>
    ''' Throws only when the user can neither edit nor access the object. Either permission on its
    ''' own is enough to fetch it.
    ''' </summary>
    Public Shared Function GetObject() As Defaults
      If Not CalvefenGeneralBusinessBase(Of Defaults).CanEdit AndAlso _
         Not CalvefenGeneralBusinessBase(Of Defaults).CanAccess Then
        Throw New SecurityException( _
            String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
      End If
      Return DataPortal.Fetch(Of Defaults)()
    End Function
    ''' <summary>
    ''' There is no new-object path. The settings row must already exist and can only be fetched.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      Throw New NotImplementedException("Cannot create this object")
    End Sub
    ''' <summary>
    ''' Reads the first row of the expanded defaults view. If the view returns no row,
    ''' DoesNotExistException is raised.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      Using cnPlatform = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmPlatform = cnPlatform.Connection.CreateCommand
          cmPlatform.CommandType = CommandType.Text
          cmPlatform.CommandText = String.Format("SELECT * FROM {0}", "[ic].[DefaultsExpanded]")
          Using dr As New ExtendedSafeDataReader(cmPlatform.ExecuteReader)
            If Not dr.Read Then
              Throw New DoesNotExistException(GetType(Defaults))
            End If
            ' The temporaries are reused for every column. TryParse writes False or 0 when parsing
            ' fails, so a missing or bad value loads as the default rather than as the previous
            ' column's value.
            Dim tmp As Integer
            Dim tmpBool As Boolean
            With dr
              Boolean.TryParse(.GetString("ShowAutoPostingScreen"), tmpBool)
              LoadProperty(_ShowAutoPostingScreenProperty, tmpBool)
              Boolean.TryParse(.GetString("ShowInactiveProductsOnTransaction"), tmpBool)
              LoadProperty(_ShowInactiveProductsOnTransactionProperty, tmpBool)
              Boolean.TryParse(.GetString("WarnOnNegativeStockMovement"), tmpBool)
              LoadProperty(_WarnOnNegativeStockMovementProperty, tmpBool)
              Boolean.TryParse(.GetString("WarnOnNegativeSalesOrders"), tmpBool)
              LoadProperty(_WarnOnNegativeSalesOrdersProperty, tmpBool)
              Integer.TryParse(.GetString("PostByMethod"), tmp)
              ' LoadPropertyConvert turns the parsed integer into the enum type of the property.
              LoadPropertyConvert(Of InventoryPostByMethod, Integer)(_PostByMethodProperty, tmp)
              Integer.TryParse(.GetString("ProjectLevel"), tmp)
              LoadPropertyConvert(Of TransactionLevelMethod, Integer)(_ProjectLevelProperty, tmp)
              Integer.TryParse(.GetString("MassUnit"), tmp)
              LoadPropertyConvert(Of MassUnit, Integer)(_MassUnitProperty, tmp)
              Integer.TryParse(.GetString("VolumeUnit"), tmp)
              LoadPropertyConvert(Of VolumeUnit, Integer)(_VolumeUnitProperty, tmp)
              Boolean.TryParse(.GetString("ForceProject"), tmpBool)
              LoadProperty(_ForceProjectProperty, tmpBool)
              Boolean.TryParse(.GetString("ShowProductPictureOnTransactions"), tmpBool)
              LoadProperty(_ShowProductPictureOnTransactionsProperty, tmpBool)
              LoadProperty(_PriceScalesProperty, .GetString("PriceScales"))
              Integer.TryParse(.GetString("SalesPricePrecision"), tmp)
              LoadProperty(_SalesPricePrecisionProperty, tmp)
              Boolean.TryParse(.GetString("UseProductSearch"), tmpBool)
              LoadProperty(_UseProductSearchProperty, tmpBool)
              Integer.TryParse(.GetString("IncludedPictures"), tmp)
              LoadPropertyConvert(Of IncludedPictureType, Integer)(_IncludedPictures, tmp)

              ' Each auto-number object is looked up by the transaction type's name together with
              ' the table and column it numbers.
              LoadProperty(_TransferNumberProperty, _
                          TransactionAutoNumber.GetTransactionAutoNumber( _
                           GetType(Transaction.StockTransfer).Name, "[ic].[Transfer]",
                           "TransferNumber"))
              LoadProperty(_StocktakeNumberProperty, _
                            TransactionAutoNumber.GetTransactionAutoNumber( _
                               GetType(Transaction.Stocktake).Name, "[ic].[Stocktake]",
                               "StocktakeNumber"))

              LoadProperty(_ProductNumberProperty, _
                           TransactionAutoNumber.GetTransactionAutoNumber( _
                               GetType(Product).Name, "[ic].[Product]",
                               "Code"))
            End With
          End Using
        End Using
      End Using
    End Sub
    ''' <summary>
    ''' The transaction scope makes every merge call, the child updates and the log entry commit or
    ''' roll back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[ic].[mergeDefault]"

          ' This repeats the validation reset in case the rule did not run. LoadProperty skips the
          ' write check that would otherwise block it.
          If ReadProperty(_ProjectLevelProperty) = TransactionLevelMethod.None _
                AndAlso ReadProperty(_ForceProjectProperty) Then
            LoadProperty(_ForceProjectProperty, False)
          End If

          SaveDefault(cm, "SHOW_AUTO_POSTING_SCREEN", _ShowAutoPostingScreenProperty)
          SaveDefault(cm, "SHOW_INACTIVE_PRODUCTS_ON_TRANSACTION", _ShowInactiveProductsOnTransactionProperty)
          SaveDefault(cm, "WARN_ON_NEGATIVE_STOCK_MOVEMENT", _WarnOnNegativeStockMovementProperty)
          SaveDefault(cm, "WARN_ON_NEGATIVE_SALES_ORDERS", _WarnOnNegativeSalesOrdersProperty)
          SaveDefault(cm, "POST_BY_METHOD", _PostByMethodProperty)
          SaveDefault(cm, "PROJECT_LEVEL", _ProjectLevelProperty)
          ' ForceProject is always saved so that a reset done through LoadProperty above is
          ' written even when the field is not flagged as dirty.
          SaveDefault(cm, "FORCE_PROJECT", _ForceProjectProperty, True)
          SaveDefault(cm, "SALES_PRICE_PRECISION", _SalesPricePrecisionProperty)
          SaveDefault(cm, "PRICE_SCALES", _PriceScalesProperty)
          SaveDefault(cm, "VOLUME_UNIT", _VolumeUnitProperty)
          SaveDefault(cm, "MASS_UNIT", _MassUnitProperty)
          SaveDefault(cm, "INCLUDED_PICTURES", _IncludedPictures)
          SaveDefault(cm, "SHOW_PRODUCT_PICTURE_ON_TRANSACTIONS", _ShowProductPictureOnTransactionsProperty)
          SaveDefault(cm, "USE_PRODUCT_SEARCH", _UseProductSearchProperty)
          ' Saves any child objects held in managed fields, inside the same command scope and
          ' transaction.
          FieldManager.UpdateChildren()
          ' The log entry uses Id, which is always 1, to identify the edited settings.
          Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)
        End Using
      End Using
    End Sub
    ''' <summary>
    ''' Each call reuses the same stored-procedure command. The parameters are cleared first so the
    ''' key and value of the previous setting don't accumulate. Fields that are unchanged and not
    ''' forced are skipped, so a save with no edits issues only the ForceProject merge.
    ''' </summary>
    Private Sub SaveDefault(ByRef cm As SqlCommand, ByVal OptionKey As String, _
                            ByVal optionValue As Csla.Core.IPropertyInfo, _
                            Optional ByVal ForceSave As Boolean = False)
      If FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
        With cm
          .Parameters.Clear()
          .Parameters.AddWithValue("@OptionKey", OptionKey)
          ' Booleans are sent as their text ("True" or "False"), which matches the
          ' Boolean.TryParse used on fetch. Other values, enums included, are passed as they are.
          .Parameters.AddWithValue("@OptionValue", _
                                  If(optionValue.Type Is GetType(Boolean), _
                                      ReadProperty(optionValue).ToString(), _
                                      ReadProperty(optionValue)))
          .ExecuteNonQuery()
        End With

      End If
    End Sub
    ''' <summary>
    ''' The settings record cannot be deleted through the data portal.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete()
      Throw New NotImplementedException("Cannot delete this object")
    End Sub

#End Region

#Region "ILockableObject"

    ''' <summary>
    ''' A readable label for the lock, shown wherever the locked object is described.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return "Inventory Defaults"
      End Get
    End Property

    ''' <summary>
    ''' Matches the public Id, so the lock always refers to the single settings record.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return 1
      End Get
    End Property

#End Region

  End Class

End Namespace
