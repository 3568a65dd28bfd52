' Stores an image as raw bytes with a description, as a child of some parent object, and persists
' it through stored procedures. The parent type's name and full name and the picture's position in
' the parent list are sent along with the data. Insert and update both go through one merge
' procedure, which returns the stored id, and delete removes the picture by id. Validation decodes
' the bytes to check that they form a loadable image.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports Calvefen.Vision.Platform.Core.Data
Imports System.IO
Imports Calvefen.Vision.Platform.DataTransfer.Import
Imports Calvefen.Vision.Platform.Validation

Namespace Common
<Serializable()> _
Public NotInheritable Class Picture
    Inherits CalvefenGeneralBusinessBase(Of Picture)
    Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Get / Set Picture Description.
    ''' </summary>
    ''' <value>A <see cref="System.String">String</see> value.</value>
    ''' <returns>A <see cref="System.String">String</see> value.</returns>
    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One-based position in the parent list, so the first item saves as 1. A picture with no
    ''' parent sorts last with Integer.MaxValue, and an item not found in its parent gets 0.
    ''' </summary>
    Public ReadOnly Property SortOrder() As Integer
        Get
            If Parent Is Nothing Then
                Return Integer.MaxValue
            Else
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End If
        End Get
    End Property

    Private Shared ReadOnly _PictureProperty As PropertyInfo(Of Byte()) = _
        RegisterProperty(Of Byte())(Function(c) c.Picture)
    ''' <summary>
    ''' Gets and sets the image data of the picture.
    ''' </summary>
    Public Property Picture() As Byte()
        Get
            Return GetProperty(_PictureProperty)
        End Get
        Set(ByVal value As Byte())
            SetProperty(_PictureProperty, value)
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Turns this instance into a new object with a fresh id, so the next save inserts it instead
    ''' of updating the old row.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        SetProperty(_IdProperty, GetNextId)
    End Sub

    ''' <summary>
    ''' Returns a clone marked new and dirty, which makes it save as a separate picture.
    ''' </summary>
    Friend Function Copy() As Picture
        Dim oItem = Clone()
        oItem.MarkNew()
        oItem.MarkDirty()
        Return oItem
    End Function

    Friend Sub MarkAsDirty()
        If Not IsDirty Then
            MarkDirty()
        End If

    End Sub


    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidImage, _PictureProperty)

    End Sub

    Private Shared Function ValidImage(target As Picture, e As Csla.Validation.RuleArgs) As Boolean

        ' The check runs only when the base reports a property change, so the image is not decoded
        ' again on every validation pass.
        If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then Return True

        If e.PropertyName.Equals(_PictureProperty.Name) Then
            Try
                ' The bytes are decoded and the image is thrown away at once; a successful decode
                ' is the only check. Null bytes make MemoryStream throw ArgumentNullException,
                ' which is an ArgumentException, so they also fail.
                Using ms As New MemoryStream(target.Picture)
                    Using img As Image = Image.FromStream(ms)
                    End Using
                End Using

            Catch ex As ArgumentException
                e.Description = "A valid picture must be selected"
                Return False
            End Try
        End If

        Return True
    End Function

    Private Sub New()
        DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As Picture
        Return DataPortal.FetchChild(Of Picture)(dr)
    End Function

    Friend Shared Function GetObject() As Picture
        Return DataPortal.CreateChild(Of Picture)()
    End Function


    ''' <summary>
    ''' New pictures get an id from GetNextId before they are saved, and the merge procedure later
    ''' hands back the stored id.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        LoadProperty(_IdProperty, GetNextId)
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("PictureId"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_PictureProperty, DirectCast(.GetValue("Picture"), Byte()))
        End With
    End Sub

    Private Overloads Sub Child_Insert(parentId As Integer, ParentType As Type)
        DoInsertUpdate(parentId, ParentType)
    End Sub

    Private Overloads Sub Child_Update(parentId As Integer, ParentType As Type)
        DoInsertUpdate(parentId, ParentType)
    End Sub

    ''' <summary>
    ''' The parent arguments are not used; the row is deleted by PictureId alone.
    ''' </summary>
    Private Overloads Sub Child_DeleteSelf(ParentId As Integer, ParentType As Type)

        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = mgr.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deletePicture]"
                cmd.Parameters.AddWithValue("@PictureId", ReadProperty(_IdProperty))
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(ParentId As Integer, ParentType As Type)

        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[mergePicture]"
                ' The parameter is InputOutput, so it sends the current id and receives the id the
                ' procedure stored, which is then loaded back into Id.
                Dim id As New SqlParameter("@PictureId", SqlDbType.Int) With {
                    .Direction = ParameterDirection.InputOutput, .Value = Me.Id}

                ' BypassPropertyChecks lets the property getters below read values without
                ' authorization checks.
                Using BypassPropertyChecks
                    With cmd
                        .Parameters.Add(id)
                        .Parameters.AddWithValue("@ParentId", ParentId)
                        .Parameters.AddWithValue("@ParentType", ParentType.Name)
                        .Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@SortOrder", Me.SortOrder)
                        .Parameters.AddWithValue("@Picture", Me.Picture)
                        .ExecuteNonQuery()
                        LoadProperty(_IdProperty, Convert.ToInt32(id.Value))
                    End With
                End Using
            End Using
        End Using

    End Sub

End Class
End Namespace
