' Represents one fixed asset covered by an insurance, together with the amount insured for that
' asset, as an editable child object kept in an InsuranceFixedAssetList. New items come from
' GetObject(), whose Child_Create gives them a temporary id. Existing items are built by
' Child_Fetch from a reader already positioned on a row. On save the data portal calls
' Child_Insert or Child_Update, which both run the same merge stored procedure and take the id
' back, or Child_DeleteSelf for removed items. Validation checks that the chosen asset exists, is
' active and is not listed twice in the same parent.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
    <Serializable()>
    Public NotInheritable Class InsuranceFixedAsset
        Inherits CalvefenGeneralBusinessBase(Of InsuranceFixedAsset)
        Implements ICloneAsNew
#Region " Object State "
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _FixedAssetProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.FixedAsset)
        <Validation.Required()>
        Public Property FixedAsset() As Int32
            Get
                Return GetProperty(_FixedAssetProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_FixedAssetProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _InsuredAmountProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InsuredAmount)
        <Validation.PositiveRange()>
        Public Property InsuredAmount() As Decimal
            Get
                Return GetProperty(_InsuredAmountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_InsuredAmountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Cached lookup of the selected asset; only ValidFixedAsset uses it.
        ''' </summary>
        Private Shared ReadOnly _FixedAssetDetails As Csla.PropertyInfo(Of FixedAssetDetailInfo) = RegisterProperty(Of FixedAssetDetailInfo)(Function(c) c.FixedAssetDetails)
        Private ReadOnly Property FixedAssetDetails() As FixedAssetDetailInfo
            Get
                ' Reloads when nothing is cached or when FixedAsset has changed since the last
                ' load. For example, if details for asset 5 are cached and FixedAsset is now 7,
                ' then 5 <> 7 and asset 7 is fetched.
                If Not FieldManager.FieldExists(_FixedAssetDetails) OrElse
                    ReadProperty(_FixedAssetDetails).Id <> FixedAsset Then
                    LoadProperty(_FixedAssetDetails, FixedAssetDetailInfo.GetObject(Me.FixedAsset))
                End If
                Return (GetProperty(_FixedAssetDetails))
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority 0 runs before UniqueFixedAsset at priority 1. With CSLA's default
            ' short-circuiting, the uniqueness check is skipped once the existence or active check
            ' breaks.
            ValidationRules.AddRule(AddressOf ValidFixedAsset, _FixedAssetProperty, 0)
            ValidationRules.AddRule(AddressOf UniqueFixedAsset, _FixedAssetProperty, 1)
        End Sub

        Private Shared Function ValidFixedAsset(target As InsuranceFixedAsset, e As Csla.Validation.RuleArgs) As Boolean
            If e.PropertyName.Equals(_FixedAssetProperty.Name) Then
                ' Existence is checked before Active, so a missing asset gets the "does not exist"
                ' message rather than the "must be active" one.
                If Not target.FixedAssetDetails.IsValid Then
                    e.Description = "Fixed asset does not exist"
                    Return False
                End If
                If Not target.FixedAssetDetails.Active Then
                    e.Description = "Fixed asset must be active"
                    Return False
                End If
            End If
            Return True
        End Function
        Private Shared Function UniqueFixedAsset(target As InsuranceFixedAsset, e As Csla.Validation.RuleArgs) As Boolean
            ' Outside an InsuranceFixedAssetList, whether with no parent or a different one, the
            ' rule passes.
            Dim fixedAssetList = TryCast(target.Parent, InsuranceFixedAssetList)
            ' Looks for another item with the same asset. The Id comparison leaves out the item
            ' being checked, so the rule depends on items in the list having distinct Ids.
            If fixedAssetList IsNot Nothing AndAlso
                fixedAssetList.FirstOrDefault(
                    Function(p) p.FixedAsset.Equals(target.FixedAsset) AndAlso Not p.Id.Equals(target.Id)
                    ) IsNot Nothing Then
                e.Description = "Duplicate fixed assets are not allowed"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Business Logic "

#End Region

#Region " Validation Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' DisableIEditableObject turns off the base class's IEditableObject handling, so data
        ''' binding does not begin or cancel edits on this child.
        ''' </summary>
        Private Sub New()
            ' force use of factory methods
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As InsuranceFixedAsset
            Return Csla.DataPortal.FetchChild(Of InsuranceFixedAsset)(dr)
        End Function

        Friend Shared Function GetObject() As InsuranceFixedAsset
            Return Csla.DataPortal.CreateChild(Of InsuranceFixedAsset)()
        End Function

        Protected Overrides Sub Child_Create()
            ' A new child has no stored id yet. GetNextId gives it one so that it can be told
            ' apart from other items (and the uniqueness rule can work) until DoInsertUpdate
            ' replaces it.
            LoadProperty(_IdProperty, GetNextId())
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Reads the row the caller's reader already points to and does not advance the reader.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("FixedAssetInsuranceId"))
                LoadProperty(_FixedAssetProperty, .GetInteger("FixedAssetId"))
                LoadProperty(_InsuredAmountProperty, .GetDecimal("InsuredAmount"))
            End With
        End Sub

        Private Overloads Sub Child_Insert(parentId As Int32)
            DoInsertUpdate(parentId)
        End Sub

        Private Overloads Sub Child_Update(parentId As Int32)
            DoInsertUpdate(parentId)
        End Sub

        ''' <summary>
        ''' Deletes by this item's own id; the parent id is not used.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ParentId As Int32)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = $"[fa].[deleteFixedAssetInsurance]"
                    cmd.Parameters.AddWithValue("@FixedAssetInsuranceId", ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ParentId As Int32)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeFixedAssetInsurance]"

                    ' InputOutput: the current id goes to the merge procedure, and whatever value
                    ' the procedure leaves in the parameter is read back after execution.
                    Dim IdParam As New SqlClient.SqlParameter("@FixedAssetInsuranceId", SqlDbType.Int)
                    IdParam.Direction = ParameterDirection.InputOutput
                    IdParam.Value = Id

                    ' BypassPropertyChecks lets the save read FixedAsset and InsuredAmount without
                    ' running property authorization checks.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(IdParam)
                            .Parameters.AddWithValue("@InsuranceId", ParentId)
                            .Parameters.AddWithValue("@FixedAssetId", FixedAsset)
                            .Parameters.AddWithValue("@InsuredAmount", InsuredAmount)
                            ' finished
                            .ExecuteNonQuery()
                            ' Replaces the id with the value the procedure returned, so a new
                            ' item's temporary id becomes the stored id.
                            LoadProperty(_IdProperty, Convert.ToInt32(IdParam.Value))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Marks the copy as new and gives it a fresh temporary id, so its next save runs
        ''' Child_Insert without carrying the source item's id.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
        End Sub

#End Region

    End Class

End Namespace
