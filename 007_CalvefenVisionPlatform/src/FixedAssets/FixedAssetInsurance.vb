' Represents one insurance link on a fixed asset as an editable child inside
' FixedAssetInsuranceList. A new item takes an id from GetNextId, and the merge stored procedure
' replaces it with the saved row's id; fetched items take their id from the reader. Two rules
' guard the chosen insurance: it must exist and be active, which is checked through a cached
' InsuranceDetailInfo, and it must not repeat within the parent list. Inserts and updates share
' one merge procedure, and deletion removes the row by its id.
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation


Namespace FixedAssets

  <Serializable()> _
Partial Public NotInheritable Class FixedAssetInsurance
    Inherits CalvefenGeneralBusinessBase(Of FixedAssetInsurance)
        Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties & Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _InsuranceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Insurance)
    <Calvefen.Vision.Platform.Validation.Required()>
    Public Property Insurance() As Integer
        Get
            Return GetProperty(_InsuranceProperty)
        End Get
        Set(ByVal Value As Integer)
            SetProperty(_InsuranceProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _InsuredAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InsuredAmount)
    <Calvefen.Vision.Platform.Validation.PositiveRange()>
    Public Property InsuredAmount() As Decimal
        Get
            Return GetProperty(_InsuredAmountProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_InsuredAmountProperty, Value)
        End Set
    End Property


    ''' <summary>
    ''' Lazily cached lookup of the selected insurance. It reloads whenever the cached record's Id
    ''' no longer matches Insurance, so a changed Insurance is never validated against stale
    ''' details.
    ''' </summary>
    Private Shared ReadOnly _InsuranceDetails As PropertyInfo(Of InsuranceDetailInfo) = RegisterProperty(Of InsuranceDetailInfo)(Function(c) c.InsuranceDetails)
    Private ReadOnly Property InsuranceDetails() As InsuranceDetailInfo

        Get

            If Not FieldManager.FieldExists(_InsuranceDetails) OrElse
               ReadProperty(_InsuranceDetails).Id <> Me.Insurance Then

                LoadProperty(_InsuranceDetails, InsuranceDetailInfo.GetObject(Me.Insurance))
            End If

            Return GetProperty(_InsuranceDetails)

        End Get

    End Property


    ''' <summary>
    ''' Turns a copied item into an unsaved one. MarkNew makes the next save go through
    ''' Child_Insert, and the fresh id keeps the copy distinct from its source for UniqueInsurance's
    ''' self-exclusion.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

        MarkNew()
        SetProperty(_IdProperty, GetNextId)

    End Sub

#End Region

#Region " Validation Rules "

  Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Both rules watch Insurance. UniqueInsurance has priority 1, so it is ordered after the
        ' default-priority rules, including ValidInsurance.
        ValidationRules.AddRule(AddressOf ValidInsurance, _InsuranceProperty)
        ValidationRules.AddRule(AddressOf UniqueInsurance, _InsuranceProperty, 1)

    End Sub


    Private Shared Function ValidInsurance(ByVal target As FixedAssetInsurance,
                                         ByVal e As RuleArgs) As Boolean

        ' The guard limits these checks to the Insurance property; any other property name passes.
        If e.PropertyName.Equals(_InsuranceProperty.Name) Then
            If Not target.InsuranceDetails.IsValid Then
                e.Description = "Insurance does not exist"
                Return False
            End If

            If Not target.InsuranceDetails.Active Then
                e.Description = "Insurance must be active"
                Return False
            End If
        End If

        Return True
    End Function

  Private Shared Function UniqueInsurance(ByVal target As FixedAssetInsurance,
                                         ByVal e As RuleArgs) As Boolean

        ' Outside a FixedAssetInsuranceList the rule has nothing to compare against and passes.
        Dim parentList As FixedAssetInsuranceList = TryCast(target.Parent, FixedAssetInsuranceList)
        If parentList IsNot Nothing Then

            ' Another item is a duplicate when it has the same Insurance but a different Id; the
            ' Id comparison skips the item itself. For example, items 10 and 11 that both hold
            ' insurance 7 each find the other and fail.
            If parentList.FirstOrDefault(Function(p) p.Insurance.Equals(target.Insurance) AndAlso Not p.Id.Equals(target.Id)) IsNot Nothing Then

                e.Description = "Duplicate insurance is not allowed"
                Return False

            End If

        End If

        Return True

    End Function

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

        DisableIEditableObject = True

    End Sub

    Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader) As FixedAssetInsurance
        Return DataPortal.FetchChild(Of FixedAssetInsurance)(dr)
    End Function

    Friend Shared Function GetObject() As FixedAssetInsurance
        Return DataPortal.CreateChild(Of FixedAssetInsurance)()
    End Function


    ''' <summary>
    ''' The id is loaded before the base create logic runs, so the new item already has one.
    ''' </summary>
    Protected Overrides Sub Child_Create()

        LoadProperty(_IdProperty, GetNextId)
        MyBase.Child_Create()

    End Sub

    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("FixedAssetInsuranceId"))
            LoadProperty(_InsuranceProperty, .GetInteger("InsuranceId"))
            LoadProperty(_InsuredAmountProperty, .GetDecimal("InsuredAmount"))
        End With

    End Sub

#End Region

#Region " Manipulation "

    ''' <summary>
    ''' Insert and update both use DoInsertUpdate because one merge procedure handles both cases;
    ''' parentId is the owning asset's id, passed down by the list.
    ''' </summary>
    Private Sub Child_Insert(ByVal parentId As Integer)

        DoInsertUpdate(parentId)

    End Sub

    Private Sub Child_Update(ByVal parentId As Integer)

        DoInsertUpdate(parentId)

    End Sub

    Private Sub Child_DeleteSelf(ByVal ParentId As Integer)

        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[deleteFixedAssetInsurance]"

                cmd.Parameters.AddWithValue("@FixedAssetInsuranceId", ReadProperty(_IdProperty))

                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' The current Id goes in as an InputOutput parameter, and the returned value is loaded back
    ''' into Id. After the first save, the GetNextId value is therefore replaced by the stored row's
    ''' id.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal ParentId As Integer)

        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[mergeFixedAssetInsurance]"

                Dim returnParameter As New SqlParameter("@FixedAssetInsuranceId", SqlDbType.Int)
                returnParameter.Direction = ParameterDirection.InputOutput
                returnParameter.Value = Id
                ' Property reads inside this block skip the property checks that normal access
                ' would apply.
                Using BypassPropertyChecks

                    With cmd
                        .Parameters.Add(returnParameter)

                        .Parameters.AddWithValue("@InsuranceId", Me.Insurance)
                        .Parameters.AddWithValue("@FixedAssetId", ParentId)
                        .Parameters.AddWithValue("@InsuredAmount", Me.InsuredAmount)
                        .ExecuteNonQuery()

                        LoadProperty(_IdProperty, Convert.ToInt32(returnParameter.Value))
                    End With
                End Using
            End Using

        End Using

    End Sub

#End Region

End Class

End Namespace
