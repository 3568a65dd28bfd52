' Represents one link between an activity and another record. Through ICRMLink it exposes a code,
' a description, and either an object type or a transaction type. A link is built in one of two
' ways: FetchChild reads an existing row through Child_Fetch, or CreateChild looks up a record by
' id and type through [crm].[getLinkInfo] in Child_Create. Insert and update both go through
' DoInsertUpdate, which saves the link under the parent activity's id and reloads Id and the
' modified time from output parameters. Child_DeleteSelf removes the row by Id. The parent type's
' full name is stored on save and turned back into a Type on fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

<Serializable()> _
Public Class ActivityLink
    Inherits Core.CalvefenBusinessBase(Of ActivityLink)
    Implements ICRMLink

#Region " Properties "

    ''' <summary>
    ''' Read-only to callers and set only by LoadProperty in the create, fetch and save paths below.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)

    Public ReadOnly Property ParentId As Integer Implements ICRMLink.ParentId
        Get
            Return GetProperty(_ParentIdProperty)
        End Get
    End Property
    Private Shared ReadOnly _ParentIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ParentId)

    ''' <summary>
    ''' Held as a runtime Type. Saving writes its Name and FullName, and fetching rebuilds it from
    ''' the stored full name.
    ''' </summary>
    Public ReadOnly Property ParentType As Type Implements ICRMLink.ParentType
        Get
            Return GetProperty(_ParentTypeProperty)
        End Get
    End Property
    Private Shared ReadOnly _ParentTypeProperty As Csla.PropertyInfo(Of Type) = RegisterProperty(Of Type)(Function(p) p.ParentType)

    Public ReadOnly Property ObjectType As ObjectType Implements ICRMLink.ObjectType
        Get
            Return GetProperty(_ObjectTypeProperty)
        End Get
    End Property
    Private Shared ReadOnly _ObjectTypeProperty As Csla.PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(p) p.ObjectType)

    ''' <summary>
    ''' Prefers the object type. When that is None, the link describes a transaction, so the
    ''' transaction type's friendly name is returned instead.
    ''' </summary>
    Public ReadOnly Property ObjectTypeName As String Implements ICRMLink.ObjectTypeName
        Get
            If ObjectType <> Enumerations.ObjectType.None Then
                Return ObjectType.ToString("g").ToFriendlyName
            Else
                Return TransactionTypeName
            End If

        End Get
    End Property

    Public ReadOnly Property TransactionType As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property
    Private Shared ReadOnly _TransactionTypeProperty As Csla.PropertyInfo(Of TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(p) p.TransactionType)

    ''' <summary>
    ''' Always wraps the value, so ICRMLink callers never get Nothing. For an object-type link this
    ''' is the enum's default, since only one of the two type properties is loaded.
    ''' </summary>
    Private ReadOnly Property ICRMLink_TransactionType As Enumerations.TransactionType? Implements ICRMLink.TransactionType
        Get
            Return New Enumerations.TransactionType?(TransactionType)
        End Get
    End Property

    Public ReadOnly Property TransactionTypeName As String Implements ICRMLink.TransactionTypeName
        Get
            Return TransactionType.ToString("g").ToFriendlyName
        End Get
    End Property

    Public ReadOnly Property Code As String Implements ICRMLink.Code
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property
    Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)

    Public ReadOnly Property Description As String Implements ICRMLink.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)

#End Region

#Region " Authorisation Rules "

    ''' <summary>
    ''' Both checks defer to the shared rules of CalvefenGeneralBusinessBase for this type, with no
    ''' test of this instance's own data.
    ''' </summary>
    Public Overloads Function CanEdit() As Boolean Implements ICRMLink.CanEdit
        Return CalvefenGeneralBusinessBase(Of ActivityLink).CanEdit
    End Function

    Public Overloads Function CanAccess() As Boolean Implements ICRMLink.CanAccess
        Return CalvefenGeneralBusinessBase(Of ActivityLink).CanAccess
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As ActivityLink
        Return DataPortal.FetchChild(Of ActivityLink)(edr)
    End Function

    ''' <summary>
    ''' Builds a new, unsaved link to the record with the given id and type. The data portal routes
    ''' both arguments to Child_Create.
    ''' </summary>
    Friend Shared Function GetObject(ByVal ObjectId As Integer, ByVal ObjectType As Type) As ActivityLink
        Return DataPortal.CreateChild(Of ActivityLink)(ObjectId, ObjectType)
    End Function

    Private Overloads Sub Child_Create(ByVal ObjectId As Integer, ByVal ObjectType As Type)

        Using SPMan = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using SPCmd = SPMan.Connection.CreateCommand
                SPCmd.CommandType = CommandType.StoredProcedure
                SPCmd.CommandText = "[crm].[getLinkInfo]"

                SPCmd.Parameters.AddWithValue("@ObjectId", ObjectId)
                ' Sends the type's full name, the same form that DoInsertUpdate stores as
                ' ParentTypeFullName.
                SPCmd.Parameters.AddWithValue("@ObjectTypeFullName", ObjectType.FullName)

                Using dr As New Core.Data.ExtendedSafeDataReader(SPCmd.ExecuteReader)

                    ' Parent id and type are loaded before the read, so they are set whether or
                    ' not a row comes back.
                    LoadProperty(_ParentIdProperty, ObjectId)
                    LoadProperty(_ParentTypeProperty, ObjectType)

                    ' When getLinkInfo returns no row, only the parent id and type are loaded and
                    ' the new link keeps all other default values, including Id 0.
                    If dr.Read Then

                        With dr
                            ' DoInsertUpdate later sends this Id as the input of @ActivityLinkId,
                            ' then replaces Id with the value the parameter holds after the call.
                            LoadProperty(_IdProperty, GetNextId)
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))

                            ' A NULL TransactionTypeId marks an object link, so only ObjectTypeId
                            ' is read. Otherwise only the transaction type is loaded, and
                            ' ObjectType keeps its default.
                            If .IsDBNull("TransactionTypeId") Then
                                LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
                            Else
                                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
                            End If

                        End With

                    End If

                End Using
            End Using
        End Using

    End Sub

    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("ActivityLinkId"))
            LoadProperty(_ParentIdProperty, .GetInteger("ParentId"))
            ' Passing ignoreCase True and throwOnError False means a stored name that does not
            ' resolve yields Nothing instead of an exception.
            LoadProperty(_ParentTypeProperty, Type.GetType(.GetString("ParentTypeFullName"), False, True))

            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))

            If .IsDBNull("TransactionTypeId") Then
                LoadProperty(_ObjectTypeProperty, .GetEnum(Of ObjectType)("ObjectTypeId"))
            Else
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            End If

        End With

    End Sub

    ''' <summary>
    ''' Insert and update share one path: addActivityLink takes the current Id in, and the saved Id
    ''' is read back afterwards.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As Core.IHasId)
        DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As Core.IHasId)
        DoInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf()

        Using SPMan = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using SPCmd = SPMan.Connection.CreateCommand
                SPCmd.CommandType = CommandType.StoredProcedure
                SPCmd.CommandText = "[crm].[deleteActivityLink]"

                ' Deletes by the Id loaded at fetch or returned by the last save.
                SPCmd.Parameters.AddWithValue("@ActivityLinkId", Me.Id)

                SPCmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Core.IHasId)

        Using SPMan = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using SPCmd = SPMan.Connection.CreateCommand
                SPCmd.CommandType = CommandType.StoredProcedure
                SPCmd.CommandText = "[crm].[addActivityLink]"

                With SPCmd.Parameters
                    ' The current Id goes in, and whatever the parameter holds after execution
                    ' becomes the link's Id.
                    .AddWithValue("@ActivityLinkId", Me.Id).Direction = ParameterDirection.InputOutput
                    .Add("@LastModifiedOn", SqlDbType.DateTime).Direction = ParameterDirection.Output

                    ' The owning activity supplies ActivityId through IHasId, so the link can be
                    ' saved under any parent that exposes an Id.
                    .AddWithValue("@ActivityId", parent.Id)
                    .AddWithValue("@ParentId", Me.ParentId)
                    .AddWithValue("@ParentType", Me.ParentType.Name)
                    .AddWithValue("@ParentTypeFullName", Me.ParentType.FullName)

                    ' Records the current principal's user name as the modifier of this row.
                    .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                End With

                SPCmd.ExecuteNonQuery()

                LoadProperty(_IdProperty, SPCmd.Parameters("@ActivityLinkId").Value)
                ' Output only: the time the procedure returns is kept in _LastModifiedDateTime.
                _LastModifiedDateTime = SPCmd.Parameters("@LastModifiedOn").Value

            End Using
        End Using

    End Sub

#End Region

End Class

End Namespace
