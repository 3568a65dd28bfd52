' Shared base for notes kept against other records. A note is identified by an object id plus a
' NoteType, and each sealed subclass fixes that type by overriding Type. Subclass GetObject calls
' pass a SingleCriteria of Note to DataPortal_Fetch, which loads Text through [cm].[getNote].
' Saving a fetched note runs DataPortal_Update, which writes through [cm].[updateNote] and logs an
' edit. Create, Insert and Delete all throw, which leaves fetch followed by update as the working
' path. CanEdit and CanAccess map a NoteType to the matching subclass name for permission checks.
Imports System
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Common

    <Serializable()> _
    Public MustInherit Class Note
        Inherits CalvefenGeneralBusinessBase(Of Note)
        Implements ILockableObject

#Region " Business Properties & Methods "


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The base Type throws NotImplementedException, so every concrete note must override it;
        ''' fetch, save and Description all read it.
        ''' </summary>
        Public Overridable ReadOnly Property Type() As Enumerations.NoteType
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Private Shared ReadOnly _TextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Text)
        Public Property Text() As String
            Get
                Return GetProperty(_TextProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checks the current principal's edit right under the full type name of the subclass for
        ''' the given type. For example, Customer checks CustomerNote's full name.
        ''' </summary>
        Public Shared Function CanEdit(ByVal Type As Enumerations.NoteType) As Boolean

            'The following command will determine which permisions to use when add/edit/delete operations
            'are performed. Therefore if a property of type Note.NoteType is passed in, GL.Account.Note
            'permissions will by checked.

            Select Case Type
                Case Enumerations.NoteType.GeneralLedger
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(AccountNote).FullName)
                Case Enumerations.NoteType.Customer
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(CustomerNote).FullName)
                Case Enumerations.NoteType.Supplier
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(SupplierNote).FullName)
                Case Enumerations.NoteType.Product
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(ProductNote).FullName)
                Case Enumerations.NoteType.Job
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(JobNote).FullName)
                Case Enumerations.NoteType.StructuredProduct
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(StructuredProductNote).FullName)
                Case Enumerations.NoteType.Project
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(ProjectNote).FullName)
                Case Enumerations.NoteType.FixedAsset
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(FixedAssetNote).FullName)
                Case Enumerations.NoteType.Insurance
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(InsuranceNote).FullName)
                Case Enumerations.NoteType.ServiceItem
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(ServiceItemNote).FullName)
                Case Enumerations.NoteType.Campaign
                    Return Principal.CurrentPrincipal.CanEditObject(GetType(CampaignNote).FullName)
                ' Any NoteType without a case above is denied rather than raising an error.
                Case Else
                    Return False
            End Select

        End Function
        ''' <summary>
        ''' Uses the same type-to-subclass mapping as CanEdit but checks access rights; keep both
        ''' Select blocks in step when a NoteType is added.
        ''' </summary>
        Public Shared Function CanAccess(ByVal Type As Enumerations.NoteType) As Boolean
            'The following command will determine which permisions to use when add/edit/delete operations
            'are performed. Therefore if a property of type Note.NoteType is passed in, GL.Account.Note
            'permissions will by checked.

            Select Case Type
                Case Enumerations.NoteType.GeneralLedger
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(AccountNote).FullName)
                Case Enumerations.NoteType.Customer
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerNote).FullName)
                Case Enumerations.NoteType.Supplier
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(SupplierNote).FullName)
                Case Enumerations.NoteType.Product
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(ProductNote).FullName)
                Case Enumerations.NoteType.Job
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(JobNote).FullName)
                Case Enumerations.NoteType.StructuredProduct
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(StructuredProductNote).FullName)
                Case Enumerations.NoteType.Project
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(ProjectNote).FullName)
                Case Enumerations.NoteType.FixedAsset
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(FixedAssetNote).FullName)
                Case Enumerations.NoteType.Insurance
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(InsuranceNote).FullName)
                Case Enumerations.NoteType.ServiceItem
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(ServiceItemNote).FullName)
                Case Enumerations.NoteType.Campaign
                    Return Principal.CurrentPrincipal.CanAccessObject(GetType(CampaignNote).FullName)
                Case Else
                    Return False
            End Select

        End Function

#End Region

#Region " Constructors "

        Protected Sub New()
            ' use factory methods 
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Any DataPortal.Create of a note subclass ends here and throws.
        ''' </summary>
        Protected Overloads Overrides Sub DataPortal_Create()

            Throw New NotSupportedException("Notes cannot be created without a valid parent type")

        End Sub

        ''' <summary>
        ''' Criteria to be overridden and passed to the get method
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()> _
         Protected Class Criteria
            Inherits CriteriaBase
            ' simple based critera class 
            Private _id As Integer
            Private _type As Enumerations.NoteType


            Public ReadOnly Property Id() As Integer
                Get
                    Return _id
                End Get
            End Property

            Public ReadOnly Property Type() As Enumerations.NoteType
                Get
                    Return _type
                End Get
            End Property

            ''' <summary>
            ''' Captures an id and a note type; neither can change after construction.
            ''' </summary>
            Public Sub New(ByVal Id As Integer, ByVal Type As Enumerations.NoteType)
                _id = Id
                _type = Type
            End Sub

        End Class

        ''' <summary>
        ''' Serves fetches for every subclass, since each one passes SingleCriteria(Of Note,
        ''' Integer). Type resolves to the concrete override, so one stored procedure covers all
        ''' note types.
        ''' </summary>
        Protected Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Note, Integer))


            ' The id is loaded before the query because only the Notes column is read from the
            ' row.
            LoadProperty(_IdProperty, criteria.Value)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getNote]"

                    cmd.Parameters.AddWithValue("@ObjectId", criteria.Value)
                    ' Type is the subclass override, for example NoteType.Customer for a
                    ' CustomerNote, so the same ObjectId can be queried under different note
                    ' types.
                    cmd.Parameters.AddWithValue("@ObjectType", Type)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Only the first row is used; any further rows are ignored.
                        If dr.Read() Then

                            ' add info from db entry
                            LoadProperty(_TextProperty, dr.GetString("Notes"))

                        Else

                            ' No row for this id and type means no note; the exception carries the
                            ' concrete subclass type.
                            Throw New DoesNotExistException(Me.GetType())

                        End If

                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' A note loaded by fetch is not new, so Save sends it to DataPortal_Update; only a new
        ''' instance would reach this.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            Throw New NotSupportedException("Notes cannot be inserted, only updates should occur")

        End Sub

        ''' <summary>
        ''' Runs the save inside a TransactionScope, so an exception from the procedure or the audit
        ''' write leaves the scope uncompleted.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Any delete by criteria ends here and throws.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Note, Integer))

            Throw New NotSupportedException("Notes cannot be deleted")

        End Sub

        ''' <summary>
        ''' The single save path for notes: writes the current Text for this Id and Type through
        ''' [cm].[updateNote], stamps the user and the time, then records an Edit entry in the
        ''' application log.
        ''' </summary>
        Private Sub DoInsertUpdate()

            ' save

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[updateNote]"

                    ' ReadProperty skips the property authorization checks, so the save does not
                    ' depend on the caller's read rights.
                    cmd.Parameters.AddWithValue("@ObjectId", ReadProperty(_IdProperty))
                    cmd.Parameters.AddWithValue("@ObjectType", Type)
                    cmd.Parameters.AddWithValue("@Text", ReadProperty(_TextProperty))
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    ' DateTime.Now is the local time of the machine running the data portal, not a
                    ' database timestamp.
                    cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    ' The same fixed application key is sent with every update.
                    cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                    ' The audit entry is written only after the procedure returns without an
                    ' exception.
                    cmd.ExecuteNonQuery()


                    ' Log the entry to the audit trail
                    ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)

                End Using
            End Using
        End Sub
#End Region

#Region " ILockableObject "

        ''' <summary>
        ''' Builds the lock description from the type name. NoteType.Customer gives "Customer Note",
        ''' and a Type that throws NotImplementedException gives "Unknown Note".
        ''' </summary>
        Private ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                Try
                    Return [Enum].GetName(GetType(NoteType), Type) & " Note"
                Catch ex As NotImplementedException
                    Return "Unknown Note"
                End Try
            End Get
        End Property


        Private ReadOnly Property LockableId() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property


#End Region


    End Class

End Namespace
