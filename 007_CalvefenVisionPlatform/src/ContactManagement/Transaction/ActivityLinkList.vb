Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction

<Serializable()> _
Partial Public Class ActivityLinkList
    Inherits Core.CalvefenBusinessListBase(Of ActivityLinkList, ActivityLink)
    Implements ICRMLinkList

#Region " Properties and Methods "

    ''' <summary>
    ''' Returns the base list's value unchanged, so that callers holding only an ICRMLinkList read
    ''' the same validity as the list itself.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean Implements ICRMLinkList.IsValid
        Get
            Return MyBase.IsValid
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The constructor is private, so the list is obtained through GetList, which hands creation to
    ''' the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps the ObjectType to a type name through ObjectTypeInfoList. First throws if no entry
    ''' matches the key.
    ''' </summary>
    Public Overloads Function AddNew(ByVal ObjectId As Integer, ByVal ObjectType As ObjectType) As Object Implements ICRMLinkList.AddNew
        ' The found name goes to Type.GetType with throwOnError False and ignoreCase True, so a
        ' name that resolves to no type passes Nothing on to the Type overload instead of raising.
        Return AddNew(ObjectId, Type.GetType(ObjectTypeInfoList.GetList.First(Function(obj) obj.Key = ObjectType).Value, False, True))
    End Function

    ''' <summary>
    ''' The ?. operator only guards an entry that is itself Nothing; First still throws when no key
    ''' matches.
    ''' </summary>
    Public Overloads Function AddNew(ByVal ObjectId As Integer, ByVal TransactionType As TransactionType) As Object Implements ICRMLinkList.AddNew
        ' Same mapping for transactions through TransactionTypeInfoList. An unresolvable name
        ' gives a Nothing type.
        Return AddNew(ObjectId, Type.GetType(TransactionTypeInfoList.GetList.First(Function(obj) obj.Key = TransactionType)?.Value, False, True))
    End Function

    ''' <summary>
    ''' Adds a new link to the record with this id and type.
    ''' </summary>
    Public Overloads Function AddNew(ByVal ObjectId As Integer, ByVal ObjectType As Type) As ActivityLink
        Dim item As ActivityLink = ActivityLink.GetObject(ObjectId, ObjectType)
        ' The item returned is the same instance the list holds, so the caller's edits show in the
        ' list.
        Me.Add(item)
        Return item
    End Function

    Friend Shared Function GetList(ByVal ActivityId As Integer) As ActivityLinkList
        ' FetchChild creates the list as a child object and runs Child_Fetch with this ActivityId.
        Return DataPortal.FetchChild(Of ActivityLinkList)(ActivityId)
    End Function

    Friend Shared Function Exists(ByVal ActivityId As Integer) As Boolean

        Dim SQLString As String

        ' Only row existence matters, hence SELECT NULL; links whose parent type is CaseFile are
        ' excluded, so an activity linked to nothing but one case file gives False.
        SQLString = String.Format("SELECT NULL 
                                            FROM {0} 
                                           WHERE {1} = @ParentId
                                             AND {2} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.CaseFile'",
                                     "[crm].[ActivityLink]", "ActivityId", "ParentTypeFullName")

        ' The id is bound as the @ParentId parameter, not formatted into the SQL text.
        Return Core.Data.ScalarCommand.RecordExists(SQLString, "@ParentId", ActivityId)

    End Function

    Private Overloads Sub Child_Fetch(ByVal ActivityId As Integer)

        ' List change events are off while rows load and are turned back on afterwards.
        RaiseListChangedEvents = False

        Using SPMan = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using SPCmd = SPMan.Connection.CreateCommand
                SPCmd.CommandType = CommandType.StoredProcedure
                SPCmd.CommandText = "[crm].[getActivityLinkInfo]"

                SPCmd.Parameters.AddWithValue("@ActivityId", ActivityId)

                Using dr As New Core.Data.ExtendedSafeDataReader(SPCmd.ExecuteReader)
                    While dr.Read
                        ' Each reader row becomes one ActivityLink, kept in the order the stored
                        ' procedure returns.
                        Me.Add(ActivityLink.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        ' Turned back on so that later Add calls, such as those from AddNew, raise change events
        ' again.
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
