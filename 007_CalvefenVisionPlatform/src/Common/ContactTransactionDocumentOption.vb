' Keeps the per-contact list of transaction types that a customer or supplier has document options
' for, and supplies the set of transaction types a user may choose from.
' ContactTransactionDocumentOptionList loads its ContactTransactionDocumentOption children from
' the customer or supplier table, builds new ones from transaction type ids, and merges in another
' list. On save, each child writes itself through a merge or delete stored procedure in the schema
' that matches the contact type. TransactionDocumentLookupInfoList reads the allowed transaction
' types for a contact type into read-only TransactionDocumentLookupInfo items.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Common

#Region "Business Base"

    ''' <summary>
    ''' A child object holding a row id and a transaction type. The same class serves both customers
    ''' and suppliers, and the contact type passed to each save method picks the database schema.
    ''' </summary>
    <Serializable()> _
    Public Class ContactTransactionDocumentOption
        Inherits CalvefenGeneralBusinessBase(Of ContactTransactionDocumentOption)
        Implements ICloneAsNew

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionTypeId)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Validation.Required()>
        Public ReadOnly Property TransactionTypeId As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

#Region " Constructor "

        ''' <summary>
        ''' Disabling IEditableObject means bound controls don't trigger CSLA's BeginEdit/CancelEdit
        ''' undo on this child.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

        ''' <summary>
        ''' Builds a child from the current reader row through the CSLA child data portal, which
        ''' calls Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ContactTransactionDocumentOption
            Return DataPortal.FetchChild(Of ContactTransactionDocumentOption)(edr)
        End Function
        ''' <summary>
        ''' Builds a new, unsaved child for one transaction type through the child data portal,
        ''' which calls Child_Create.
        ''' </summary>
        Friend Shared Function GetObject(ByVal transactionTypeId As Integer) As ContactTransactionDocumentOption
            Return DataPortal.CreateChild(Of ContactTransactionDocumentOption)(transactionTypeId)
        End Function

        Private Overloads Sub Child_Create(ByVal transactionTypeId As Integer)
            ' Gives the new child an id from GetNextId until the merge procedure returns the
            ' stored id.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionTypeIdProperty, transactionTypeId)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' The id comes from the ContactDocumentOptionId column, not a column named Id.
                LoadProperty(_IdProperty, .GetInteger("ContactDocumentOptionId"))
                LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            End With
        End Sub
        ''' <summary>
        ''' The contact type picks the schema: customers use [dr] and suppliers use [cr]. The row is
        ''' deleted by its ContactDocumentOptionId.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As Contact, contactType As ContactList.ContactType)
            Using MyConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command As SqlClient.SqlCommand = MyConnection.Connection.CreateCommand
                    Command.CommandType = CommandType.StoredProcedure
                    If contactType = ContactList.ContactType.Customer Then
                        Command.CommandText = "[dr].[deleteContactDocumentOption]"
                        Command.Parameters.AddWithValue("@ContactDocumentOptionId", Id)
                    ElseIf contactType = ContactList.ContactType.Supplier Then
                        Command.CommandText = "[cr].[deleteContactDocumentOption]"
                        Command.Parameters.AddWithValue("@ContactDocumentOptionId", Id)

                    End If
                    Command.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update share one path because the stored procedure merges the row on its id.
        ''' </summary>
        Private Overloads Sub Child_Update(ByVal parent As Contact, contactType As ContactList.ContactType)
            DoInsertUpdate(parent, contactType)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As Contact, contactType As ContactList.ContactType)
            DoInsertUpdate(parent, contactType)
        End Sub

        ''' <summary>
        ''' The id is sent as an InputOutput parameter, and after execution its returned value is
        ''' loaded back, so the child then carries the id the database holds. The customer and
        ''' supplier branches differ only in the procedure's schema.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal parent As Contact, contactType As ContactList.ContactType)
            Using MyConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command As SqlClient.SqlCommand = MyConnection.Connection.CreateCommand
                    Command.CommandType = CommandType.StoredProcedure
                    If contactType = ContactList.ContactType.Customer Then
                        Command.CommandText = "[dr].[mergeContactDocumentOption]"
                        Dim localIdParam As SqlClient.SqlParameter = Command.Parameters.AddWithValue("@ContactDocumentOptionId", Id)
                        localIdParam.Direction = ParameterDirection.InputOutput
                        With Command.Parameters
                            .AddWithValue("@ContactId", parent.Id)
                            .AddWithValue("@TransactionTypeId", TransactionTypeId)
                        End With
                        Command.ExecuteNonQuery()

                        LoadProperty(_IdProperty, CInt(localIdParam.Value))
                    ElseIf contactType = ContactList.ContactType.Supplier Then
                        Command.CommandText = "[cr].[mergeContactDocumentOption]"
                        Dim localIdParam As SqlClient.SqlParameter = Command.Parameters.AddWithValue("@ContactDocumentOptionId", Id)
                        localIdParam.Direction = ParameterDirection.InputOutput
                        With Command.Parameters
                            .AddWithValue("@ContactId", parent.Id)
                            .AddWithValue("@TransactionTypeId", TransactionTypeId)
                        End With
                        Command.ExecuteNonQuery()

                        LoadProperty(_IdProperty, CInt(localIdParam.Value))
                    End If

                    ' IsNew is read inside the insert or update call, so the log records Add for a
                    ' child being inserted and Updated otherwise.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Updated))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Marks the object as new and gives it a fresh id, so a later save inserts it as another
        ''' row instead of updating the original.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
        End Sub

    End Class

    <Serializable()> _
    Public Class ContactTransactionDocumentOptionList
        Inherits CalvefenBusinessListBase(Of ContactTransactionDocumentOptionList, ContactTransactionDocumentOption)

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Makes this list's set of transaction types match range without replacing the items that
        ''' already match. For example, if this list holds types A and B and range holds B and C, A
        ''' is removed, this list's existing B is kept, and range's C is added.
        ''' </summary>
        Public Sub AddRange(range As ContactTransactionDocumentOptionList)
            'Remove items not required
            Me.Where(Function(t) Not range.Any(Function(r) r.TransactionTypeId.Equals(t.TransactionTypeId))).ToList.ForEach(Sub(t) Remove(t))

            ' This check runs after the removals, so it only compares against the items that are
            ' kept.
            MyBase.AddRange(range.Where(Function(t) Not Me.Any(Function(r) r.TransactionTypeId.Equals(t.TransactionTypeId))))
        End Sub

        ''' <summary>
        ''' For a parent that is not saved yet, returns an empty new list without querying.
        ''' Otherwise loads the saved options for the parent's id.
        ''' </summary>
        Public Shared Function GetList(ByVal parent As Contact, ByVal contactType As ContactList.ContactType) As ContactTransactionDocumentOptionList
            If parent.IsNew Then
                Return DataPortal.CreateChild(Of ContactTransactionDocumentOptionList)()
            Else
                Return DataPortal.FetchChild(Of ContactTransactionDocumentOptionList)(parent, contactType)
            End If
        End Function

        ''' <summary>
        ''' Each id passed becomes one new child, so repeated ids give repeated items, and calling
        ''' with no ids gives an empty list.
        ''' </summary>
        Public Shared Function GetList(ParamArray transactionTypeId() As Integer) As ContactTransactionDocumentOptionList
            Dim transactionTypeIds As List(Of Integer) = transactionTypeId.ToList
            Return DataPortal.CreateChild(Of ContactTransactionDocumentOptionList)(transactionTypeIds)
        End Function

        Private Overloads Sub Child_Create(ByVal transactionTypeIds As List(Of Integer))
            ' List-changed events are turned off while items are added in bulk and turned back on
            ' at the end.
            RaiseListChangedEvents = False
            For Each i As Integer In transactionTypeIds
                Add(ContactTransactionDocumentOption.GetObject(i))
            Next
            RaiseListChangedEvents = True
        End Sub


        ''' <summary>
        ''' Loads the parent contact's rows from the schema for its contact type. The supplier query
        ''' leaves out transaction type 207 and the customer query leaves out 108, the same ids the
        ''' lookup list excludes.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal parent As Contact, contactType As ContactList.ContactType)
            RaiseListChangedEvents = False
            Using MyConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command As SqlClient.SqlCommand = MyConnection.Connection.CreateCommand
                    Command.CommandType = CommandType.Text

                    If contactType = ContactList.ContactType.Supplier Then
                        Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ContactId AND {2} <> {3}", "[cr].[ContactDocumentOption]", "ContactId", "TransactionTypeId", System.Convert.ToInt32(207))
                        Command.Parameters.AddWithValue("@ContactId", parent.Id)
                    ElseIf contactType = ContactList.ContactType.Customer Then
                        Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ContactId AND {2} <> {3}", "[dr].[ContactDocumentOption]", "ContactId", "TransactionTypeId", System.Convert.ToInt32(108))
                        Command.Parameters.AddWithValue("@ContactId", parent.Id)
                    End If

                    ' For any contact type other than Customer or Supplier, no command text is
                    ' set, so no query runs and the list stays empty.
                    If contactType = ContactList.ContactType.Customer OrElse contactType = ContactList.ContactType.Supplier Then
                        Using edr As New ExtendedSafeDataReader(Command.ExecuteReader)
                            While (edr.Read())
                                Add(ContactTransactionDocumentOption.GetObject(edr))
                            End While
                        End Using
                    End If

                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " Read Only List "

    ''' <summary>
    ''' A read-only list of transaction types for a contact type, filtered by fixed id ranges. Its
    ''' items give id and description for a checked combo.
    ''' </summary>
    <Serializable()> _
    Public Class TransactionDocumentLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionDocumentLookupInfoList, TransactionDocumentLookupInfo)

#Region " Constructor "

        Private Sub New()
            ' prevent direct creation

        End Sub


#End Region

#Region " Factory Methods "

        Public Shared Function GetList(ByVal contactType As ContactList.ContactType) As TransactionDocumentLookupInfoList
            Return DataPortal.Fetch(Of TransactionDocumentLookupInfoList)(contactType)
        End Function

        ''' <summary>
        ''' The list is briefly made writable so Add works while loading, then locked again.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal contactType As ContactList.ContactType)
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using MyConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command As SqlClient.SqlCommand = MyConnection.Connection.CreateCommand
                    Command.CommandType = CommandType.Text
                    If contactType = ContactList.ContactType.Customer Then
                        ' Customers get ids 100 to 199 plus the listed ids, minus 106, 107 and
                        ' 108. For example, 150 and 400 are included and 107 is not.
                        Command.CommandText = String.Format("SELECT * FROM {0} WHERE (({1} >= 100 AND {1} <=199) OR {1} IN (400,403,404,408,501,502,705)) AND {1} NOT IN (106,107,108)",
                                                                "[core].[TransactionType]", "TransactionTypeId")
                    ElseIf contactType = ContactList.ContactType.Supplier Then
                        ' Suppliers get ids 200 to 299 plus 501 and 502, minus 206 and 207.
                        Command.CommandText = String.Format("SELECT * FROM {0} WHERE (({1} >= 200 AND {1} <=299) OR {1} IN (501,502)) AND {1} NOT IN (206,207)",
                                                                "[core].[TransactionType]", "TransactionTypeId")
                    Else
                        ' Unlike the option list's fetch, which just returns empty, any other
                        ' contact type is rejected here.
                        Throw New ArgumentOutOfRangeException
                    End If

                    Using edr As New ExtendedSafeDataReader(Command.ExecuteReader)
                        While edr.Read
                            Add(TransactionDocumentLookupInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class TransactionDocumentLookupInfo
        Inherits CalvefenReadOnlyBase(Of TransactionDocumentLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _description As String

        Public Overrides Overloads ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property
        ''' <summary>
        ''' Always true, so every type in the lookup is shown as active.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods

        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TransactionDocumentLookupInfo

            Return DataPortal.FetchChild(Of TransactionDocumentLookupInfo)(edr)

        End Function

        ''' <summary>
        ''' The id is the TransactionTypeId column, and the description is the TransactionType
        ''' column passed through ToFriendlyName.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("TransactionTypeId")
                _description = .GetString("TransactionType").ToFriendlyName
            End With
        End Sub

#End Region


        ''' <summary>
        ''' Always returns an empty string, because these items have no code.
        ''' </summary>
        Private ReadOnly Property ICode As String Implements IComboCheckedList.Code
            Get
                Return String.Empty
            End Get
        End Property


    End Class

#End Region

End Namespace
