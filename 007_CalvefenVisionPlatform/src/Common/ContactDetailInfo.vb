' Loads a read-only snapshot of the primary contact for one customer or supplier. GetObject packs
' the contact type and the owner id into a single criteria pair and sends it through the CSLA data
' portal, which runs DataPortal_Fetch. That method picks the table by contact type, reads at most
' the first matching row and copies its columns into the registered read-only properties. IsValid
' is the only sign that a row was found, because every other property keeps its default when the
' query returns nothing.
Imports Csla
Imports Csla.Data

Namespace Common
''' <summary>
''' Serializable so the CSLA data portal can carry the fetched object between server and client.
''' Since the constructor is private, instances come only from GetObject.
''' </summary>
<Serializable()> _
Public Class ContactDetailInfo
    Inherits CalvefenReadOnlyBase(Of ContactDetailInfo)

#Region " Properties "

    ''' <summary>
    ''' Stays False unless the fetch reads a row, so callers should check it before relying on the
    ''' other properties, which are otherwise unset.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

    ''' <summary>
    ''' Returns the ContactId column of the fetched row, not the customer or supplier id passed to
    ''' GetObject.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' Each PropertyInfo field registers a managed property with CSLA. The getters read through
    ''' GetProperty, and the fetch stores values through LoadProperty, since the type has no
    ''' setters.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property Salutation() As String
        Get
            Return GetProperty(_SalutationProperty)
        End Get
    End Property
    Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)

    Public ReadOnly Property FirstName() As String
        Get
            Return GetProperty(_FirstNameProperty)
        End Get
    End Property
    Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)

    Public ReadOnly Property LastName() As String
        Get
            Return GetProperty(_LastNameProperty)
        End Get
    End Property
    Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)

    Public ReadOnly Property Telephone() As String
        Get
            Return GetProperty(_TelephoneProperty)
        End Get
    End Property
    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)

    Public ReadOnly Property Fax() As String
        Get
            Return GetProperty(_FaxProperty)
        End Get
    End Property
    Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)

    Public ReadOnly Property Mobile() As String
        Get
            Return GetProperty(_MobileProperty)
        End Get
    End Property
    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)

    Public ReadOnly Property Email() As String
        Get
            Return GetProperty(_EmailProperty)
        End Get
    End Property
    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

    Public ReadOnly Property Position() As String
        Get
            Return GetProperty(_PositionProperty)
        End Get
    End Property
    Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)

    Public ReadOnly Property IsPrimary() As Boolean
        Get
            Return GetProperty(_IsPrimaryProperty)
        End Get
    End Property
    ''' <summary>
    ''' A loaded object always holds True here, because the query only matches rows where IsPrimary
    ''' = True.
    ''' </summary>
    Private Shared ReadOnly _IsPrimaryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)

#End Region

#Region " Constructors "

    Private Sub New()
        'Require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The Id argument is the owner's id, not the contact's. For example, GetObject(42, Supplier)
    ''' builds the pair (Key Supplier, Value 42), and the fetch then queries [cr].[Contact] for
    ''' SupplierId 42.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer, ByVal contactType As ContactList.ContactType) As ContactDetailInfo
        Return DataPortal.Fetch(Of ContactDetailInfo)(New SingleCriteria(Of ContactDetailInfo, NameValueListBase(Of ContactList.ContactType, Integer).NameValuePair)(New NameValueListBase(Of ContactList.ContactType, Integer).NameValuePair(contactType, Id)))
    End Function

#End Region

#Region " Data Access - Client Side "

#Region " Fetch "

    ''' <summary>
    ''' The data portal picks this overload by the criteria type, so the signature must match the
    ''' type built in GetObject exactly.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ContactDetailInfo, NameValueListBase(Of ContactList.ContactType, Integer).NameValuePair))

        Dim contactType As ContactList.ContactType = criteria.Value.Key

        ' Table and column names are fixed literals formatted into the text, while the id and the
        ' flag are passed as parameters. The customer table is the default, and only Supplier
        ' switches to the creditor table, so every other type, Sale included, queries the customer
        ' table.
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = @Id AND {2} = @IsPrimary", "[dr].[Contact]", "CustomerId", "IsPrimary")

        If contactType = ContactList.ContactType.Supplier Then sql = String.Format("SELECT * FROM {0} WHERE {1} = @Id AND {2} = @IsPrimary", "[cr].[Contact]", "SupplierId", "IsPrimary")

        ' The nested Using blocks dispose the reader, the command and the connection manager in
        ' reverse order, including when the query throws.
        Using companyMgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = companyMgr.Connection.CreateCommand()
                cmd.CommandType = System.Data.CommandType.Text
                cmd.CommandText = sql

                cmd.Parameters.AddWithValue("@Id", criteria.Value.Value)
                cmd.Parameters.AddWithValue("@IsPrimary", True)
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                    With dr
                        ' Only the first row is read. If one owner has several rows flagged
                        ' primary, the others are ignored, and the query has no ORDER BY to fix
                        ' which row comes first.
                        If .Read Then
                            _isValid = True
                            ' Both branches load the same columns. A contact type other than
                            ' Supplier or Customer loads none of them.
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

                            End If
                        End If

                    End With

                End Using
            End Using
        End Using

    End Sub

#End Region

#End Region


End Class

End Namespace
