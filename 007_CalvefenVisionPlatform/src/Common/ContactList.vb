' Holds the editable contacts of one customer, supplier or sales record as a CSLA child
' collection. GetList either creates an empty list or fills one from a table-valued query, and
' both paths store the contact type. AddNewCore and Child_Update use that stored type later. When
' the parent saves, Child_Update works out the parent's id and type and passes them down to each
' Contact.
Imports Csla
Imports Csla.Data
Imports System.ComponentModel

Namespace Common
<Serializable()> _
Public Class ContactList
    Inherits CalvefenBusinessListBase(Of ContactList, Contact)

#Region " Enums "

    Public Enum ContactType
        Customer = 1
        Supplier = 2
        Sale = 3
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Set only by Child_Create or Child_Fetch, so a list must come from GetList before AddNewCore
    ''' or Child_Update can use a meaningful type.
    ''' </summary>
    Private _contactType As ContactType
    Public ReadOnly Property ParentType() As ContactType
        Get
            Return _contactType
        End Get
    End Property

    ''' <summary>
    ''' Add new contact object to grid
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        ' Passes the stored contact type and this list to the new child, so a row added from a
        ' grid starts with the list's type and parent.
        Dim child As Contact = DataPortal.CreateChild(Of Contact)(_contactType, Me)
        Me.Add(child)
        Return child
    End Function

    Public Function RootParent() As Csla.Core.IParent
        Return Parent
    End Function

#End Region

#Region " Constructors "

    Private Sub New()

    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(contactType As ContactType, ByVal parentId As Integer) As ContactList
        ' A negative parent id skips the database. GetList(Supplier, -1) returns an empty list,
        ' while GetList(Supplier, 7) fetches the contacts of parent 7.
        If parentId < 0 Then
            Return DataPortal.CreateChild(Of ContactList)(contactType)
        Else
            Return DataPortal.FetchChild(Of ContactList)(contactType, parentId)
        End If
    End Function

#End Region

#Region " Data Access - Client Side "

    Private Overloads Sub Child_Create(ByVal ContactType As ContactType)
        _contactType = ContactType
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal contactType As ContactType, ByVal ParentId As Integer)
        _contactType = contactType
        Using companyMgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = companyMgr.Connection.CreateCommand()
                cmd.CommandType = System.Data.CommandType.Text
                ' Reads from a table-valued function that takes the type and the parent id. The
                ' enum is passed as its integer value, so Supplier becomes 2.
                cmd.CommandText = String.Format("SELECT * FROM {0}({1},{2})", "[cm].[Contact]", "@ContactType", "@ParentId")

                cmd.Parameters.AddWithValue("@ContactType", Convert.ToInt32(contactType))
                cmd.Parameters.AddWithValue("@ParentId", ParentId)
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        Me.Add(Contact.GetObject(dr, contactType))
                    Loop
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Picks the type and the parent id from the runtime type of the first parameter and forwards
    ''' them to the children's updates. Lead and Opportunity always use Sale, whatever type is
    ''' stored. If the parent is none of the four types, no child is updated.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
        If TypeOf parameters(0) Is Creditors.Supplier Then
            MyBase.Child_Update(_contactType, CType(parameters(0), Creditors.Supplier).Id)
        ElseIf TypeOf parameters(0) Is Debtors.Customer Then
            MyBase.Child_Update(_contactType, CType(parameters(0), Debtors.Customer).Id)

        ElseIf TypeOf parameters(0) Is ContactManagement.Lead Then
            MyBase.Child_Update(ContactType.Sale, CType(parameters(0), ContactManagement.Lead).Id)

        ElseIf TypeOf parameters(0) Is ContactManagement.Opportunity Then
            MyBase.Child_Update(ContactType.Sale, CType(parameters(0), ContactManagement.Opportunity).Id)

        End If
    End Sub

#End Region

End Class
End Namespace
