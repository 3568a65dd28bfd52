' Loads the contacts that belong to one parent record into a read-only list of ContactInfo
' objects. The criteria class is protected, so a derived list supplies the contact type and parent
' id. DataPortal_Fetch opens the platform connection, calls the [cm].[Contact] function with both
' values as parameters, and hands each row to ContactInfo.GetObject. That call goes through
' FetchChild into ContactInfo.Child_Fetch, which copies the row into read-only properties. The
' list is unlocked only while rows are added, then locked again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    ''' <summary>
    ''' Serializable, so the data portal can move fetched contacts between tiers as part of the
    ''' list.
    ''' </summary>
    <Serializable()> _
    Public Class ContactInfo
        Inherits CalvefenReadOnlyBase(Of ContactInfo)

#Region " Properties "

        ''' <summary>
        ''' As with every property here, the value lives in CSLA's field storage, and only
        ''' LoadProperty in Child_Fetch writes it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id of the Contact.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.Salutation)
        ''' <summary>
        ''' Get the Salutation for the Contact.
        ''' </summary>
        Public ReadOnly Property Salutation As String
            Get
                Return GetProperty(_SalutationProperty)
            End Get
        End Property

        Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.FirstName)
        ''' <summary>
        ''' Gets the FirstName of the Contact.
        ''' </summary>
        Public ReadOnly Property FirstName As String
            Get
                Return GetProperty(_FirstNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.LastName)
        ''' <summary>
        ''' Gets the LastName of the Contact.
        ''' </summary>
        Public ReadOnly Property LastName As String
            Get
                Return GetProperty(_LastNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.Telephone)
        ''' <summary>
        ''' Gets the Telephone of the Contact.
        ''' </summary>
        Public ReadOnly Property Telephone As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
        End Property

        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.Fax)
        ''' <summary>
        ''' Gets the Fax of the Contact.
        ''' </summary>
        Public ReadOnly Property Fax As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.Mobile)
        ''' <summary>
        ''' Gets the Mobile of the Contact.
        ''' </summary>
        Public ReadOnly Property Mobile As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
        End Property

        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.Email)
        ''' <summary>
        ''' Gets the Email of the Contact.
        ''' </summary>
        Public ReadOnly Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

        Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) =
          RegisterProperty(Of String)(Function(c) c.Position)
        ''' <summary>
        ''' Gets the Position of the Contact.
        ''' </summary>
        Public ReadOnly Property Position As String
            Get
                Return GetProperty(_PositionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetBoolean from the IsPrimary column; nothing here checks that a list has at
        ''' most one primary contact.
        ''' </summary>
        Private Shared ReadOnly _IsPrimaryProperty As PropertyInfo(Of Boolean) =
         RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)
        ''' <summary>
        ''' Gets whether the Contact is the Primary or not.
        ''' </summary>
        Public ReadOnly Property IsPrimary As Boolean
            Get
                Return GetProperty(_IsPrimaryProperty)
            End Get
        End Property

        Private Shared ReadOnly _SendStatementProperty As PropertyInfo(Of Boolean) =
         RegisterProperty(Of Boolean)(Function(c) c.SendStatement)
        ''' <summary>
        ''' Gets whether the Contact is to be sent Statements and Remittances.
        ''' </summary>
        Public ReadOnly Property SendStatement As Boolean
            Get
                Return GetProperty(_SendStatementProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ContactTransactionTypes column and kept as the raw string; nothing here
        ''' splits or parses it.
        ''' </summary>
        Private Shared ReadOnly _TransactionDocumentsProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(c) c.TransactionDocuments)
        Public ReadOnly Property TransactionDocuments As String
            Get
                Return GetProperty(_TransactionDocumentsProperty)
            End Get
        End Property

#End Region


#Region " Constructors "
        ''' <summary>
        ''' Instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as DataPortal_Fetch below, creates contacts.
        ''' Both arguments pass unchanged to Child_Fetch, and the reader must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal contactType As ContactList.ContactType) As ContactInfo
            Return DataPortal.FetchChild(Of ContactInfo)(edr, contactType)
        End Function

        ''' <summary>
        ''' The Supplier and Customer branches read the same columns into the same properties. Any
        ''' other contact type matches neither branch, so every property keeps its default, for
        ''' example Id 0 and both flags False.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal contactType As ContactList.ContactType)
            With edr
                If contactType = ContactList.ContactType.Supplier Then
                    LoadProperty(_IdProperty, .GetInteger("ContactId"))
                    LoadProperty(_SalutationProperty, .GetString("Salutation"))
                    LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                    LoadProperty(_LastNameProperty, .GetString("LastName"))
                    LoadProperty(_PositionProperty, .GetString("Position"))
                    LoadProperty(_EmailProperty, .GetString("Email"))
                    LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                    LoadProperty(_FaxProperty, .GetString("Fax"))
                    LoadProperty(_MobileProperty, .GetString("Mobile"))
                    LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                    LoadProperty(_TransactionDocumentsProperty, .GetString("ContactTransactionTypes"))
                    LoadProperty(_SendStatementProperty, .GetBoolean("SendStatement"))
                ElseIf contactType = ContactList.ContactType.Customer Then
                    LoadProperty(_IdProperty, .GetInteger("ContactId"))
                    LoadProperty(_SalutationProperty, .GetString("Salutation"))
                    LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                    LoadProperty(_LastNameProperty, .GetString("LastName"))
                    LoadProperty(_PositionProperty, .GetString("Position"))
                    LoadProperty(_EmailProperty, .GetString("Email"))
                    LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                    LoadProperty(_FaxProperty, .GetString("Fax"))
                    LoadProperty(_MobileProperty, .GetString("Mobile"))
                    LoadProperty(_IsPrimaryProperty, .GetBoolean("IsPrimary"))
                    LoadProperty(_TransactionDocumentsProperty, .GetString("ContactTransactionTypes"))
                    LoadProperty(_SendStatementProperty, .GetBoolean("SendStatement"))
                End If

            End With
        End Sub

#End Region


    End Class

    ''' <summary>
    ''' The constraint makes each subclass name itself as T, as CSLA's typed list base expects,
    ''' while the items are always ContactInfo.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ContactInfoList(Of T As ContactInfoList(Of T))
        Inherits CalvefenReadOnlyListBase(Of T, ContactInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Protected, so only derived lists are constructed; the data portal creates them before it
        ''' calls DataPortal_Fetch.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' The data portal calls this for a fetch with ContactCriteria. Items are added in the
        ''' order the reader returns the rows, and no sorting is applied here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ContactCriteria)

            ' A read-only CSLA list refuses Add, so the lock is lifted for the load and set back
            ' at the end; list-changed events are turned off so bound controls do not react to
            ' every added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            ' Opens a manager for the Platform connection type; the Using blocks dispose of the
            ' reader, the command and the manager once reading ends.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' String.Format only joins constant text, giving "SELECT * FROM
                    ' [cm].[Contact](@ContactType,@ParentId)"; the real values go in as
                    ' parameters, never in the SQL text.
                    cmd.CommandText = String.Format("SELECT * FROM {0}({1},{2})", "[cm].[Contact]", "@ContactType", "@ParentId")
                    ' AddWithValue takes the parameter type from the value, so the enum is
                    ' converted to Int32 first, and the parent id goes in as an Integer.
                    cmd.Parameters.AddWithValue("@ContactType", Convert.ToInt32(criteria.ContactType))
                    cmd.Parameters.AddWithValue("@ParentId", criteria.Id)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row before GetObject reads it; an empty
                        ' result leaves the list empty, and the list is still locked again below.
                        While edr.Read
                            Me.Add(ContactInfo.GetObject(edr, criteria.ContactType))
                        End While
                    End Using
                End Using
            End Using
            ' This is not in a Finally block, so it runs only when the load finishes without
            ' throwing.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries the contact type and parent id to DataPortal_Fetch. Serializable lets it cross
        ''' the data portal, and Protected means only this list and its subclasses can build it.
        ''' </summary>
        <Serializable()> _
        Protected Class ContactCriteria
            Inherits CriteriaBase

            Private _ContactType As ContactList.ContactType
            Public Property ContactType() As ContactList.ContactType
                Get
                    Return _ContactType
                End Get
                Set(ByVal value As ContactList.ContactType)
                    _ContactType = value
                End Set
            End Property

            Private _Id As Integer
            Public Property Id() As Integer
                Get
                    Return _Id
                End Get
                Set(ByVal value As Integer)
                    _Id = value
                End Set
            End Property

            ''' <summary>
            ''' Both values are required, since declaring this constructor leaves the class with no
            ''' parameterless one.
            ''' </summary>
            Public Sub New(ByVal contactTypeValue As ContactList.ContactType, ParentId As Integer)
                ContactType = contactTypeValue
                Id = ParentId
            End Sub
        End Class
#End Region
    End Class
End Namespace
