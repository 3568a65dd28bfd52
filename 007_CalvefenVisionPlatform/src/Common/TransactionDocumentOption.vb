' Holds one per-transaction-type document output setting, made up of an output method and report
' data, as an editable child of either a customer or a supplier. Each parent type has its own
' overloads of the fetch, insert, update and delete handlers. These differ only in the id column,
' the parent parameter and the schema: customer rows go through the dr objects and supplier rows
' through the cr objects. Objects are built from a reader row that TransactionDocumentOptionList
' supplies. They are saved through a merge stored procedure that hands back the stored id.
' Deletion is refused, and CloneAsNew turns an existing option into an unsaved one with a new id.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common
  
  <Serializable()> _
  Public Class TransactionDocumentOption
    Inherits CalvefenGeneralBusinessBase(Of TransactionDocumentOption)
    Implements ICloneAsNew

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionTypeId)
    ''' <summary>
    ''' The transaction type is set only while loading from a row, and the property has no setter.
    ''' It cannot change after fetch, so DoInsertUpdate always saves the option under the type it
    ''' was read with.
    ''' </summary>
    <Validation.Required()> _
    Public ReadOnly Property TransactionTypeId As TransactionType
      Get
        Return GetProperty(_TransactionTypeIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _OutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(c) c.OutputMethod)
    <Validation.Required()> _
    Public Property OutputMethod As DocumentOutputMethod
      Get
        Return GetProperty(_OutputMethodProperty)
      End Get
      Set(ByVal value As DocumentOutputMethod)
        SetProperty(_OutputMethodProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ReportDataProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportData)
    Public Property ReportData As String
      Get
        Return GetProperty(_ReportDataProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ReportDataProperty, value)
      End Set
    End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Properties and Methods "

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The list calls this for each reader row. The parent argument selects which Child_Fetch
    ''' overload the data portal runs, so the reader must carry the customer-side column names.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, _
                          ByVal parent As Debtors.Customer) As TransactionDocumentOption

      Return DataPortal.FetchChild(Of TransactionDocumentOption)(edr, parent)

    End Function

    ''' <summary>
    ''' This is the supplier counterpart, and its reader must carry SupplierDocumentOptionId instead
    ''' of the customer column.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, _
                          ByVal parent As Creditors.Supplier) As TransactionDocumentOption

      Return DataPortal.FetchChild(Of TransactionDocumentOption)(edr, parent)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal parent As Debtors.Customer)
      With edr
        If .IsDBNull("CustomerDocumentOptionId") Then
          ' A NULL option id means no option is stored for this transaction type yet. The row
          ' still becomes an item, with a fresh Id taken from GetNextId.
          LoadProperty(_IdProperty, GetNextId)
        Else
          LoadProperty(_IdProperty, .GetInteger("CustomerDocumentOptionId"))
        End If
        LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))

        LoadProperty(_OutputMethodProperty, .GetEnum(Of DocumentOutputMethod)("OutputMethodId"))
        LoadProperty(_ReportDataProperty, .GetString("ReportData"))
      End With

    End Sub
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal parent As Creditors.Supplier)
      With edr
        If .IsDBNull("SupplierDocumentOptionId") Then
          LoadProperty(_IdProperty, GetNextId)
        Else
          LoadProperty(_IdProperty, .GetInteger("SupplierDocumentOptionId"))
        End If
        LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
        LoadProperty(_OutputMethodProperty, .GetEnum(Of DocumentOutputMethod)("OutputMethodId"))
        LoadProperty(_ReportDataProperty, .GetString("ReportData"))
      End With
    End Sub

    ''' <summary>
    ''' A save that reaches a removed option fails with this exception. Options can therefore be
    ''' edited, but not taken out of a list that is then saved.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal parent As Debtors.Customer)
      Throw New NotSupportedException("Cannot delete transaction document options")
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As Creditors.Supplier)
      Throw New NotSupportedException("Cannot delete transaction document options")
    End Sub

    ''' <summary>
    ''' Insert and update both run DoInsertUpdate, so a new option and an existing one send the same
    ''' parameters to the same merge procedure.
    ''' </summary>
    Private Sub Child_Update(ByVal parent As Debtors.Customer)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Insert(ByVal parent As Debtors.Customer)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As Creditors.Supplier)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Insert(ByVal parent As Creditors.Supplier)
      DoInsertUpdate(parent)
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Debtors.Customer)
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[mergeTransactionDocumentOption]"

          With cmd.Parameters
            ' The current Id goes in as an InputOutput parameter, and whatever the procedure
            ' writes back replaces it. An id that came from GetNextId or CloneAsNew is therefore
            ' overwritten by the value the procedure returns.
            Dim param = .AddWithValue("@CustomerDocumentOptionId", Id)
            param.Direction = ParameterDirection.InputOutput
            With cmd.Parameters
              .AddWithValue("@CustomerId", parent.Id)
              .AddWithValue("@TransactionTypeId", TransactionTypeId)
              .AddWithValue("@OutputMethodId", OutputMethod)
              .AddWithValue("@ReportData", ReportData)
            End With
            cmd.ExecuteNonQuery()
            LoadProperty(_IdProperty, CType(param.Value, Integer))
            ' IsNew is still True during Child_Insert because the child data portal marks the
            ' object old only after the handler returns. Inserts therefore log Create, and updates
            ' log Update, against the returned Id.
            Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
          End With
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Creditors.Supplier)
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cr].[mergeTransactionDocumentOption]"

          With cmd.Parameters
            ' The supplier path mirrors the customer one, but it sends SupplierDocumentOptionId
            ' and SupplierId to the cr procedure.
            Dim param = .AddWithValue("@SupplierDocumentOptionId", Id)
            param.Direction = ParameterDirection.InputOutput
            With cmd.Parameters
              .AddWithValue("@SupplierId", parent.Id)
              .AddWithValue("@TransactionTypeId", TransactionTypeId)
              .AddWithValue("@OutputMethodId", OutputMethod)
              .AddWithValue("@ReportData", ReportData)
            End With
            cmd.ExecuteNonQuery()
            LoadProperty(_IdProperty, CType(param.Value, Integer))
            Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
          End With
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' MarkNew makes the next save run Child_Insert, and a fresh Id from GetNextId replaces the
    ''' copied one. The transaction type, output method and report data are kept.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      MarkNew()
      LoadProperty(_IdProperty, GetNextId)
    End Sub

#End Region


  End Class

End Namespace
