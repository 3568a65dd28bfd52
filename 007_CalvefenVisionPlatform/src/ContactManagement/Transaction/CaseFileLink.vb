Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Metadata
Imports Calvefen.Vision.Platform.Core.Operators
Imports Calvefen.Vision.Platform.Security

Namespace ContactManagement.Transaction

    ''' <summary>
    ''' This class defines a CaseFileLink object
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class CaseFileLink
        Inherits CalvefenBusinessBase(Of CaseFileLink)
        Implements ICRMLink

#Region " Business Methods "
        ''' <summary>
        ''' The readonly property of type Integer that represent the ID of the caseFileLink
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The readonly property of type integer that represent the ID of the object that is linked to caseFile entity
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ParentId As Integer Implements ICRMLink.ParentId
            Get
                Return GetProperty(_ParentIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentId)

        ''' <summary>
        ''' The readonly property of type Type that represent the the type of object that is linked to caseFile entity
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ParentType As Type Implements ICRMLink.ParentType
            Get
                Return GetProperty(_ParentTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTypeProperty As PropertyInfo(Of Type) = RegisterProperty(Of Type)(Function(c) c.ParentType)

        ''' <summary>
        ''' The readonly property of type ObjectType that represent the ObjectType of system entity that is linked to caseFile entity
        ''' </summary>
        Public ReadOnly Property ObjectType As ObjectType Implements ICRMLink.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(p) p.ObjectType)


        ''' <summary>
        ''' Gets a string that is representative of object type. It could be either ObjectType or TransactionType
        ''' </summary>
        Public ReadOnly Property ObjectTypeName As String Implements ICRMLink.ObjectTypeName
            Get
                ' A link carries either an ObjectType or a TransactionType. When ObjectType is
                ' None the name comes from the transaction type, and it is empty if neither is
                ' set.
                If ObjectType <> Enumerations.ObjectType.None Then
                    Return ObjectType.ToString("g").ToFriendlyName
                End If

                Return Me.TransactionTypeName
            End Get
        End Property
        ''' <summary>
        ''' The validation rule registers its own PropertyInfo with the same name, "ObjectTypeName".
        ''' That shared name is what ties the broken-rule message to this property.
        ''' </summary>
        Private Shared ReadOnly _ObjectTypeNameProperty As PropertyInfo(Of String) = New PropertyInfo(Of String)("ObjectTypeName", "Linked object type")


        ''' <summary>
        ''' The readonly property of type TransactionType that represent the transaction type of object that is linked to caseFile entity
        ''' </summary>
        Public ReadOnly Property TransactionType As Nullable(Of TransactionType) Implements ICRMLink.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As _
            PropertyInfo(Of Nullable(Of TransactionType)) = RegisterProperty(Of Nullable(Of TransactionType))(Function(c) c.TransactionType)

        ''' <summary>
        ''' Gets a string that is representative of TransactionType. Gets an empty string if no TransactionType is selected
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ICRMLink.TransactionTypeName
            Get
                ' An unset transaction type yields an empty string rather than a formatted
                ' Nothing.
                If Not Me.TransactionType.HasValue Then
                    Return String.Empty
                End If

                ' The "g" format gives the enum member name, which ToFriendlyName then turns into
                ' display text.
                Return String.Format("{0:g}", Me.TransactionType).ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' This property is not mapped with any property of system entity. This is used for the purpose for sharing the code between cases and tasks
        ''' </summary>
        Public ReadOnly Property Code As String Implements ICRMLink.Code
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)


        ''' <summary>
        '''  This property is not mapped with any property of system entity. This is used for the purpose for sharing the code between cases and tasks
        ''' </summary>
        Public ReadOnly Property Description As String Implements ICRMLink.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)

        ''' <summary>
        ''' The property of type String that represents the comments of the CaseFile
        ''' </summary>
        Public Property Comments As String
            Get
                Return GetProperty(_CommentsProperty)
            End Get
            Set(ByVal value As String)

                SetProperty(_CommentsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CommentsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Comments)

        ''' <summary>
        ''' This function determines whether the user has rights to edit this object or not
        ''' </summary>
        ''' 
        Public Function CanEdit() As Boolean Implements ICRMLink.CanEdit
            ' Rights are checked against the linked object's type, not the link itself. ParentType
            ' must not be Nothing here.
            Dim p = Principal.CurrentPrincipal()
            Return p.CanEditObject(ParentType.FullName)
        End Function
        ''' <summary>
        ''' This function determines whether the user has rights to access this object or not
        ''' </summary>
        ''' 
        Public Function CanAccess() As Boolean Implements ICRMLink.CanAccess
            ' Same rule as CanEdit: access depends on the linked object's type name.
            Dim p = Principal.CurrentPrincipal()
            Return p.CanAccessObject(ParentType.FullName)
        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' This function defines and adds validation rules to the managed collection
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The self-link rule is attached to ObjectTypeName, so the error shows against the
            ' linked object type.
            ValidationRules.AddRule(Of CaseFileLink)(AddressOf CheckIfLinkIsSameAsParent,
                                                     New PropertyInfo(Of String)("ObjectTypeName", "Linked object type"))
        End Sub

        ''' <summary>
        ''' Validation function to check that if the parent is not selfsame
        ''' </summary>
        ''' 
        Private Shared Function CheckIfLinkIsSameAsParent(target As CaseFileLink, e As RuleArgs) As Boolean
            ' A link that is not yet in a list has no owning case to compare with, so it passes.
            If target.Parent IsNot Nothing Then
                If target.ObjectType = Enumerations.ObjectType.CaseFile Then
                    ' The parent must be a CaseFileLinkList, or the cast throws. RootParent is
                    ' Nothing when that list is not owned by a CaseFile.
                    Dim caseFileParent = CType(target.Parent, CaseFileLinkList).RootParent
                    ' If the owning case is missing, the comparison yields Nothing and the link
                    ' passes. Example: case 42 linking to the CaseFile object with Id 42 fails.
                    If caseFileParent?.Id = target.ParentId Then
                        e.Description = "Case file cannot be linked to itself."
                        Return False
                    End If
                End If
            End If
            Return True
        End Function
#End Region

#Region " Constructors "

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CaseFileLink
            Return DataPortal.FetchChild(Of CaseFileLink)(edr)
        End Function
        ''' <summary>
        ''' Creates a new link to an existing object, identified by its Id and its .NET type.
        ''' </summary>
        Friend Shared Function GetObject(ObjectId As Integer, ObjectType As Type) As CaseFileLink
            Return DataPortal.CreateChild(Of CaseFileLink)(ObjectId, ObjectType)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Reads display data for the linked object. If getLinkInfo returns no row, only ParentId
        ''' and ParentType are loaded and Id keeps its default.
        ''' </summary>
        Private Sub Child_Create(ObjectId As Integer, ObjectType As Type)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getLinkInfo]"

                    cmd.Parameters.AddWithValue("@ObjectId", ObjectId)
                    cmd.Parameters.AddWithValue("@ObjectTypeFullName", ObjectType.FullName)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        LoadProperty(_ParentIdProperty, ObjectId)
                        LoadProperty(_ParentTypeProperty, ObjectType)
                        If edr.Read Then
                            With edr
                                ' The Id is replaced on save by the value returned from
                                ' mergeCaseFileLink.
                                LoadProperty(_IdProperty, GetNextId())
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))

                                ' Only one of ObjectType or TransactionType is loaded. For object
                                ' links TransactionType stays Nothing, which ObjectTypeName and
                                ' TransactionTypeName rely on.
                                If .IsDBNull("TransactionTypeId") Then
                                    LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
                                Else
                                    LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                                End If
                            End With
                        End If
                    End Using
                End Using
            End Using

        End Sub
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CaseFileLinkId"))
                LoadProperty(_ParentIdProperty, .GetInteger("ParentId"))
                ' Resolved case-insensitively without throwing. A name that cannot be resolved
                ' leaves ParentType as Nothing, and CanEdit, CanAccess and saving all dereference
                ' it.
                LoadProperty(_ParentTypeProperty, Type.GetType(.GetString("ParentTypeFullName"), False, True))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_CommentsProperty, .GetString("Comments"))
                If .IsDBNull("TransactionTypeId") Then
                    LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
                Else
                    LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                End If
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure. The parent CaseFile supplies the
        ''' CaseFileId.
        ''' </summary>
        Private Sub Child_Insert(parent As CaseFile)
            DoInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As CaseFile)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Deletes by the link's own Id, so a link that was never saved has no row to remove.
        ''' </summary>
        Private Sub Child_DeleteSelf()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteCaseFileLink]"
                    cmd.Parameters.AddWithValue("@CaseFileLinkId", Me.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(parent As CaseFile)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeCaseFileLink]"

                    With cmd.Parameters
                        ' InputOutput: the procedure receives the current Id and hands back the
                        ' stored key, which a new row needs.
                        .AddWithValue("@CaseFileLinkId", Me.Id).Direction = ParameterDirection.InputOutput
                        .Add("@LastModifiedOn", SqlDbType.DateTime).Direction = ParameterDirection.Output
                        .AddWithValue("@CaseFileId", parent.Id)
                        .AddWithValue("@ParentId", Me.ParentId)
                        ' Both the short and the full type name are stored. The full name is what
                        ' Child_Fetch resolves back into a Type and what Exists filters on.
                        .AddWithValue("@ParentType", Me.ParentType.Name)
                        .AddWithValue("@ParentTypeFullName", Me.ParentType.FullName)
                        .AddWithValue("@Comments", Me.Comments)
                        ' The current user is recorded as the last modifier on every insert and
                        ' update.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    End With

                    cmd.ExecuteNonQuery()

                    ' Takes the stored key back from the output parameter, so later updates and
                    ' deletes target the saved row.
                    LoadProperty(_IdProperty, cmd.Parameters("@CaseFileLinkId").Value)
                    _LastModifiedDateTime = CType(cmd.Parameters("@LastModifiedOn").Value, DateTime)
                End Using
            End Using
        End Sub

#End Region

    End Class


End Namespace
