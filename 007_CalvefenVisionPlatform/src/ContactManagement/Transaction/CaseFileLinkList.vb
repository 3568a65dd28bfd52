' Keeps the links from one case file to other records and lets callers add links by object type,
' by transaction type or by a CLR type. Both enum overloads look up a type name in a cached info
' list, load that type from the enum's assembly and pass it to the Type overload. The Type
' overload builds each new child through CaseFileLink.GetObject. Child_Fetch fills the list from
' the database. RootParent gives CaseFileLink's self-link validation rule the owning case file.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Metadata
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace ContactManagement.Transaction

    ''' <summary>
    ''' This class defines a collection of CaseFileLink
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Partial Public Class CaseFileLinkList
        Inherits CalvefenBusinessListBase(Of CaseFileLinkList, CaseFileLink)
        Implements ICRMLinkList

        ''' <summary>
        ''' Re-exposes the base validity so the interface member maps to it; no extra checks are
        ''' added here.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean Implements ICRMLinkList.IsValid
            Get
                Return MyBase.IsValid
            End Get
        End Property

        ''' <summary>
        ''' This property gets the parent object as CaseFile object
        ''' </summary>
        ''' 
        Friend ReadOnly Property RootParent As CaseFile
            Get
                ' Returns Nothing when there is no parent or the parent is not a CaseFile, and the
                ' self-link rule's null-conditional check then lets the link pass.
                Return TryCast(Parent, CaseFile)
            End Get
        End Property

        Public Function AddNew(ObjectId As Integer, ObjectType As ObjectType) As Object Implements ICRMLinkList.AddNew
            ' First throws if the enum value has no entry in the info list; the type is searched
            ' only in the assembly that declares the enum.
            Dim childObjectType As Type = GetType(ObjectType).Assembly.GetType(ObjectTypeInfoList.GetList().Where(Function(obj) obj.Key = ObjectType).First().Value)
            Return Me.AddNew(ObjectId, childObjectType)
        End Function

        Public Function AddNew(ObjectId As Integer, TransactionType As TransactionType) As Object Implements ICRMLinkList.AddNew
            ' Same lookup as the object-type overload, keyed by transaction type instead.
            Dim childObjectTypeName = TransactionTypeInfoList.GetList().Where(Function(obj) obj.Key = TransactionType)?.First().Value
            Dim childObjectType As Type = GetType(TransactionType).Assembly.GetType(childObjectTypeName)

            Return Me.AddNew(ObjectId, childObjectType)
        End Function

        ''' <summary>
        ''' Adds a new link to the record with this id and type.
        ''' </summary>
        Public Function AddNew(ByVal ObjectId As Integer, ByVal ObjectType As Type) As CaseFileLink
            ' Creating the link runs the getLinkInfo query at once, so adding a link touches the
            ' database before anything is saved.
            Dim item As CaseFileLink = CaseFileLink.GetObject(ObjectId, ObjectType)
            ' Adding through the list makes the link a child of this list, which the link's
            ' validation reaches through its Parent.
            Me.Add(item)
            Return item
        End Function

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

#Region "Data Access"

        Friend Shared Function GetList(caseFileId As Integer) As CaseFileLinkList
            Return DataPortal.FetchChild(Of CaseFileLinkList)(caseFileId)
        End Function

        Friend Shared Function Exists(caseFileId As Integer) As Boolean
            ' True if this case file links to any record other than a remark, email, phone call or
            ' task, or if another case file links to it. UNION ALL means a row from either branch
            ' is enough. The placeholders only supply table and column names, and the id is passed
            ' as a parameter.
            Return ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                            FROM {0} 
                                           WHERE {1} = @ParentId
                                             AND {2} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Remark'
                                             AND {3} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Email'
                                             AND {4} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.PhoneCall'
                                             AND {5} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Task'
                                          UNION ALL
                                          SELECT NULL 
                                            FROM {6} 
                                           WHERE {7} = @ParentId
                                             AND {8} = 'Calvefen.Vision.Platform.ContactManagement.Transaction.CaseFile'",
                                                              "[crm].[CaseFileLink]",
                                                              "CaseFileId",
                                                              "ParentTypeFullName",
                                                              "ParentTypeFullName",
                                                              "ParentTypeFullName",
                                                              "ParentTypeFullName",
                                                              "[crm].[CaseFileLink]",
                                                              "ParentId",
                                                              "ParentTypeFullName"),
                                                              "@ParentId",
                                                              caseFileId)
        End Function

        Private Sub Child_Fetch(caseFileId As Integer)
            ' Suppresses a change notification per row during the bulk load; notifications are
            ' turned back on once the reader is done.
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFileLinkInfo]"
                    cmd.Parameters.AddWithValue("@CaseFileId", caseFileId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each row becomes a fetched child, so it is treated as existing and
                            ' is not inserted again on save.
                            Add(CaseFileLink.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
