' Represents one supplier and whether it is chosen for import, loaded one per reader row by
' SelectedSupplierList. The Include flag is the only editable value. It can be written only when
' the Defaults object two levels up, reached through the list, has ImportPurchaseTransactions on
' and IncludeAllSuppliers off. Saving is update-only: the flag and supplier Id go to a stored
' procedure, while create, insert and delete throw.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK
<Serializable()> _
Public NotInheritable Class SelectedSupplier
    Inherits CalvefenGeneralBusinessBase(Of SelectedSupplier)

#Region " Business Methods "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id, "Id")
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode, "SupplierCode")
    Public ReadOnly Property SupplierCode As String
        Get
            Return GetProperty(_SupplierCodeProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SupplierNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierName, "SupplierName")
    Public ReadOnly Property SupplierName As String
        Get
            Return GetProperty(_SupplierNameProperty)
        End Get
    End Property

    Protected Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include, "Include")
    Public Property Include As Boolean
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeProperty, value)
        End Set
    End Property

#End Region

#Region " Validation Rules "
#End Region

#Region " Authorization Rules "

    ''' <summary>
    ''' Walks from this object to its list and then to the list's Defaults parent. It yields Nothing
    ''' if the object is detached, sits in another kind of collection, or the list's parent is not a
    ''' Defaults.
    ''' </summary>
    Private ReadOnly Property RootParent As Defaults
        Get
            Dim parentObj = TryCast(Parent, SelectedSupplierList)

            If parentObj IsNot Nothing Then
                Return parentObj.RootParent
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        If _IncludeProperty.Name.Equals(propertyName) Then
            ' With ImportPurchaseTransactions True and IncludeAllSuppliers False, Include is
            ' writable; if IncludeAllSuppliers is True or there is no root, it is locked, and the
            ' short-circuit keeps the Nothing case from reaching the flag checks.
            Return RootParent IsNot Nothing AndAlso RootParent.ImportPurchaseTransactions AndAlso Not RootParent.IncludeAllSuppliers
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function
#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SelectedSupplier
        Return DataPortal.FetchChild(Of SelectedSupplier)(edr)
    End Function

    Private Sub New()
        MyBase.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Protected Overrides Sub Child_Create()
        Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    ''' <summary>
    ''' LoadProperty does not consult CanWriteProperty, so Include is loaded from the row even when
    ''' the root would lock it.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("SupplierId"))
            LoadProperty(_SupplierCodeProperty, .GetString("Code"))
            LoadProperty(_SupplierNameProperty, .GetString("Name"))
            ' The RENBEVIKSelected column is read here and written back under the same parameter
            ' name on save.
            LoadProperty(_IncludeProperty, .GetBoolean("RENBEVIKSelected"))
        End With

    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As Defaults)
        Throw New InvalidOperationException("Unable to create records. Records can only be updated")
    End Sub

    ''' <summary>
    ''' Reached when the parent saves this existing child; the parent argument is passed on but not
    ''' used by DoInsertUpdate.
    ''' </summary>
    Private Overloads Sub Child_Update(ByVal parent As Defaults)
        DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As Defaults)
        Throw New InvalidOperationException("Unable to delete records. Records can only be updated")
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Defaults)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[renbevik].[updateSelectedSupplier]"

                With cmd
                    .Parameters.AddWithValue("@RENBEVIKSelected", Include)
                    .Parameters.AddWithValue("@SupplierId", Id)
                    .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    ' Date.Now.Date drops the time, so a save at 09:15 records only that day's
                    ' midnight.
                    .Parameters.AddWithValue("@LastModifiedOn", Date.Now.Date)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()
                End With
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
