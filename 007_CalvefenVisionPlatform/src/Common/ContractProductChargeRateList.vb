' Holds a contract's product charge rates and moves them to and from a flat five-column DataTable
' for file import and export. Child_Fetch loads the rates for one contract id. ExportData turns
' each stored numeric id into an upper-cased code using lookup lists. ImportLines checks the
' table's columns, parses each row against lookup dictionaries, then updates the rate with the
' same ProductType and Account or adds a new one. Rows that import are removed from the caller's
' table, so only failing rows remain, each with a message in an Error column; the parent
' Contract's ApplyEdit runs at the end.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Commands
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient

Namespace Common
<Serializable()> _
Public NotInheritable Class ContractProductChargeRateList
  Inherits CalvefenBusinessListBase(Of ContractProductChargeRateList, ContractProductChargeRate)
  Implements IImportableList

#Region " Business Methods "

  ''' <summary>
  ''' Returns Nothing when the parent is not a Contract; ImportLines calls ApplyEdit on it, so the
  ''' list must be attached to a Contract before importing.
  ''' </summary>
  Friend ReadOnly Property RootParent As Contract
    Get
      Return TryCast(MyBase.Parent, Contract)
    End Get
  End Property

  ''' <summary>
  ''' ImportLines reaches this through AddNew, so a new rate is already in the list before any field
  ''' is set; that is why rows that fail must remove it again.
  ''' </summary>
  Protected Overrides Function AddNewCore() As Object
    Dim item As ContractProductChargeRate = ContractProductChargeRate.NewObject()
    Me.Add(item)
    Return item
  End Function

  Protected Overrides Sub InsertItem(index As Integer, item As ContractProductChargeRate)
    MyBase.InsertItem(index, item)
  End Sub

#End Region

#Region " Factory Methods "

  Private Sub New()
  End Sub

  ''' <summary>
  ''' The data portal routes this child fetch to Child_Fetch with the same contract id.
  ''' </summary>
  Friend Shared Function GetList(ContractId As Integer) As ContractProductChargeRateList
    Return DataPortal.FetchChild(Of ContractProductChargeRateList)(ContractId)
  End Function

  Friend Shared Function NewList() As ContractProductChargeRateList
    Return DataPortal.CreateChild(Of ContractProductChargeRateList)()
  End Function

#End Region

#Region " Data Access "

  ''' <summary>
  ''' Builds one rate per matching row through GetObject. Only the id is a parameter; the table and
  ''' column names are fixed text formatted into the query.
  ''' </summary>
  Private Sub Child_Fetch(ContractId As Integer)

    Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd = CM.Connection.CreateCommand
        cmd.CommandType = CommandType.Text
        cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[ContractProductChargeRate]", "ContractId")
        cmd.Parameters.AddWithValue("@Id", ContractId)
        Using SDR As New ExtendedSafeDataReader(cmd.ExecuteReader)
          Do While SDR.Read
            Me.Add(ContractProductChargeRate.GetObject(SDR))
          Loop
        End Using
      End Using
    End Using

  End Sub

#End Region

  Public ReadOnly Property CanImportLines As Boolean Implements IImportableList.CanImportLines
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property ImportLinesLayout As DataTable Implements IImportableList.ImportLinesLayout
    Get
      Return GetTemplate()
    End Get
  End Property

  ''' <summary>
  ''' Column order matters because ExportData adds values by position. ValidateDataTable checks the
  ''' same names, and ImportFormat repeats them as constants.
  ''' </summary>
  Private Function GetTemplate() As DataTable

    Dim Dt As New DataTable
    With Dt.Columns
      .Add(New DataColumn("ProductType", GetType(String)))
      .Add(New DataColumn("Account", GetType(String)))
      .Add(New DataColumn("ChargeType", GetType(String)))
      .Add(New DataColumn("ChargeRate", GetType(Decimal)))
      .Add(New DataColumn("PriceScale", GetType(String)))
    End With

    Return Dt

  End Function

  Public Function ExportData() As DataTable Implements IImportableList.ExportData

    Dim dt As DataTable = GetTemplate()
    'create sortcode lookup dictionary
    Dim lSC = SortCodeLookupInfoList.GetList.Cast(Of ILookupInfo).ToList
    ' ToDictionary throws if a lookup list holds the same Id twice.
    Dim dSC = lSC.ToDictionary(Function(e) e.Id, Function(k) k.Code.ToUpper)

    Dim lPG = ProductGrouplookupInfoList.GetList.Cast(Of ILookupInfo).ToList
    Dim dPG = lPG.ToDictionary(Function(e) e.Id, Function(k) k.Code.ToUpper)

    Dim lP = ProductLookupInfoList.GetList.Cast(Of ILookupInfo).ToList
    Dim dP = lP.ToDictionary(Function(e) e.Id, Function(k) k.Code.ToUpper)

    Dim lPS = PriceScaleLookupInfoList.GetList.Cast(Of ILookupInfo).ToList
    Dim dPS = lPS.ToDictionary(Function(e) e.Id, Function(k) k.Code.ToUpper)

    ' A stored Account number means a product, a group or a sort code depending on ProductType. If
    ' the type matches no case, the account is exported as an empty string; if the id is not
    ' found, TryGetValue sets it to Nothing.
    For Each rate As ContractProductChargeRate In Me
      Dim Account As String = ""
      Select Case rate.ProductType
        Case Enumerations.ContractProductType.Product
          dP.TryGetValue(rate.Account, Account)
        Case Enumerations.ContractProductType.Group
          dPG.TryGetValue(rate.Account, Account)
        Case Enumerations.ContractProductType.SortCode
          dSC.TryGetValue(rate.Account, Account)
      End Select
      Dim PriceScale As String = ""
      dPS.TryGetValue(rate.PriceScale, PriceScale)

      ' Values follow the template column order, and the enums are written as their names.
      dt.Rows.Add(rate.ProductType.ToString, Account, rate.ChargeType.ToString, rate.ChargeRate, PriceScale)
    Next


    Return dt
  End Function

  ''' <summary>
  ''' Lists every missing column, not just the first, and checks names only, not column types. Each
  ''' name gets a trailing comma, and Substring drops the last one: missing Account and PriceScale
  ''' builds "Account,PriceScale," and the message ends "Account,PriceScale".
  ''' </summary>
  Private Sub ValidateDataTable(lines As DataTable)
    Dim columns = lines.Columns

    Dim errors As String = ""

    If Not columns.Contains("ProductType") Then
      errors = String.Format("{0}{1},", errors, "ProductType")
    End If
    If Not columns.Contains("Account") Then
      errors = String.Format("{0}{1},", errors, "Account")
    End If
    If Not columns.Contains("ChargeType") Then
      errors = String.Format("{0}{1},", errors, "ChargeType")
    End If
    If Not columns.Contains("ChargeRate") Then
      errors = String.Format("{0}{1},", errors, "ChargeRate")
    End If
    If Not columns.Contains("PriceScale") Then
      errors = String.Format("{0}{1},", errors, "PriceScale")
    End If
    If Not String.IsNullOrWhiteSpace(errors) Then
      Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}", Environment.NewLine, errors.Substring(0, errors.Length - 1)))
    End If

  End Sub

  Public Sub ImportLines(ImportLines As DataTable) Implements IImportableList.ImportLines
    If Not CanImportLines Then
      Return
    End If

    ValidateDataTable(ImportLines)
    Dim scl = SortCodeLookupInfoList.GetDictionary
    Dim pgl = ProductGrouplookupInfoList.GetDictionary
    Dim pl = ProductLookupInfoList.GetDictionary
    Dim psl = PriceScaleLookupInfoList.GetDictionary


    ' The Error column is added to the caller's table, so that table must not already have an
    ' Error column; Columns.Add throws on a duplicate name.
    Dim ErrorColumn As New DataColumn("Error", GetType(String))
    ImportLines.Columns.Add(ErrorColumn)
    ' Row is the index of the current row in the table. A row that imports is removed, so the next
    ' row moves into the same index and Row stays put; a failing row stays and Row moves on.
    ' Example: rows A ok, B fail, C ok gives A removed at 0, B's error written at 0 with Row set
    ' to 1, and C removed at 1.
    Dim Row As Integer = 0

    Dim oldRaiseListChangedEvents = Me.RaiseListChangedEvents
    Try
      ' Stops list-changed notifications while many rows change; the Finally restores the old
      ' setting even when an exception escapes.
      Me.RaiseListChangedEvents = False
      Dim o As ContractProductChargeRate = Nothing

      Using sdr As New ExtendedSafeDataReader(ImportLines.CreateDataReader)

        Do While sdr.Read
          Dim sbErrorMessage As New Text.StringBuilder()
          sbErrorMessage.Clear()
          Try

            Dim productTypeValue As String = ""
            ' sbErrorMessage gathers every problem in this row; any text in it stops the row from
            ' being applied.
            Dim type = sdr.ParseEnum(Of Enumerations.ContractProductType?)("ProductType", sbErrorMessage, productTypeValue, True, Nothing, "", "")

            Dim accountValue As String = ""
            Dim Account As Integer?
            ' If the type could not be parsed, the account is not read at all, and the type error
            ' already blocks the row.
            If type.HasValue Then
              Select Case type.Value
                Case Enumerations.ContractProductType.Product
                  ' The account is resolved with the lookup dictionary for that product type.
                  Account = sdr.ParseInteger("Account", sbErrorMessage, pl, accountValue, True, Nothing, "", "")
                Case Enumerations.ContractProductType.Group
                  Account = sdr.ParseInteger("Account", sbErrorMessage, pgl, accountValue, True, Nothing, "", "")
                Case Enumerations.ContractProductType.SortCode
                  Account = sdr.ParseInteger("Account", sbErrorMessage, scl, accountValue, True, Nothing, "", "")
              End Select
            End If
            Dim chargeTypeValue As String = ""
            Dim chargeType = sdr.ParseEnum(Of Enumerations.ContractChargeType?)("ChargeType", sbErrorMessage, chargeTypeValue, True, Nothing, "", "")
            Dim chargeRate = sdr.ParseDecimal("ChargeRate", sbErrorMessage, False, Nothing, "", "")
            Dim priceScaleValue As String = ""
            ' PriceScale is required only when ChargeType is PriceScale; a price scale given with
            ' any other charge type is reported below as an error.
            Dim isPriceScale As Boolean = chargeType.HasValue AndAlso chargeType.Value = Enumerations.ContractChargeType.PriceScale
            Dim priceScale = sdr.ParseInteger("PriceScale", sbErrorMessage, psl, priceScaleValue, isPriceScale, Nothing, "", "")
            If Not isPriceScale AndAlso priceScale.HasValue Then
              sbErrorMessage.AppendLine(String.Format("Price Scale {0} provided but Charge Type is not PriceScale", priceScaleValue))
            End If

            If sbErrorMessage.Length > 0 Then
              'error cant add line
            Else
              Dim addedNew As Boolean = False
              Try

                ' Matching on ProductType plus Account means a re-import updates an existing rate
                ' instead of adding a duplicate pair.
                o = Me.FirstOrDefault(Function(x) x.ProductType = type.Value AndAlso x.Account = Account.Value)
                If o Is Nothing Then
                  o = AddNew()
                  addedNew = True
                End If
                ' Each field is set only if CheckReadOnly allows it; any message it adds makes the
                ' row fail below.
                If CommonCommands.CheckReadOnly(sbErrorMessage, "ProductType", o, type, productTypeValue, "") Then
                  o.ProductType = type.Value
                End If
                If CommonCommands.CheckReadOnly(sbErrorMessage, "Account", o, Account, accountValue, "") Then
                  o.Account = Account.Value
                End If
                If CommonCommands.CheckReadOnly(sbErrorMessage, "ChargeType", o, chargeType, chargeTypeValue, "") Then
                  o.ChargeType = chargeType.Value
                End If
                ' ChargeRate is applied only for charge types other than PriceScale; for
                ' PriceScale the rate column is ignored.
                If chargeType.HasValue AndAlso chargeType.Value <> Enumerations.ContractChargeType.PriceScale AndAlso CommonCommands.CheckReadOnly(sbErrorMessage, "ChargeRate", o, chargeRate, "", "") Then
                  o.ChargeRate = chargeRate.Value
                End If
                If CommonCommands.CheckReadOnly(sbErrorMessage, "PriceScale", o, priceScaleValue, "", "") Then
                  o.PriceScale = priceScale.Value
                End If

                ' On failure only a newly added rate is removed; an existing rate keeps any fields
                ' already assigned above.
                If sbErrorMessage.Length = 0 Then
                  ImportLines.Rows.RemoveAt(Row)
                Else
                  If addedNew Then
                    Me.Remove(o)
                  End If
                End If

              Catch ex As System.Exception
                ' An exception while applying fields is recorded as the row's error instead of
                ' ending the import.
                If addedNew Then
                  Me.Remove(o)
                End If
                sbErrorMessage.AppendLine(ex.Message)
              End Try

            End If

          Catch ex As System.Exception
            sbErrorMessage.AppendLine(ex.Message)
          End Try

          ' The error text stays on the failed row and Row moves past it.
          If sbErrorMessage.Length > 0 Then
            ImportLines.Rows(Row)(ErrorColumn) = sbErrorMessage.ToString
            Row += 1
          End If

        Loop

      End Using

    Finally
      Me.RaiseListChangedEvents = oldRaiseListChangedEvents
    End Try

    ' Commits the parent Contract's edit level after all rows have been processed, including when
    ' some rows failed.
    Me.RootParent.ApplyEdit()

  End Sub


  ''' <summary>
  ''' Names match the columns built by GetTemplate and checked by ValidateDataTable.
  ''' </summary>
  Public Class ImportFormat
    Public Const PRODUCT_TYPE As String = "ProductType"
    Public Const ACCOUNT As String = "Account"
    Public Const CHARGE_TYPE As String = "ChargeType"
    Public Const CHARGE_RATE As String = "ChargeRate"
    Public Const PRICE_SCALE As String = "PriceScale"
  End Class

End Class
End Namespace
