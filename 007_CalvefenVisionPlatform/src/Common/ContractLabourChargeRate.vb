' A CSLA child business object that pairs one labour rate with a charge type and charge rate for a
' contract. Its list loads it from a data reader row, and it is saved through stored procedures
' when the parent contract saves. Child_Create and CloneAsNew give it a provisional Id from
' GetNextId. DoInsertUpdate sends that Id in an InputOutput parameter and replaces it with the
' value the merge procedure returns, so insert and update share one path. The validation rules
' read the labour rate through a shared detail cache and reject a price-scale charge type.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common

    <Serializable()>
    Public NotInheritable Class ContractLabourChargeRate
        Inherits CalvefenGeneralBusinessBase(Of ContractLabourChargeRate)
        Implements ICloneAsNew

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Id has no public setter; it is written only through LoadProperty in create, clone, fetch
        ''' and save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.LabourRate)

        <Validation.Required()>
        Public Property LabourRate() As Int32
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(value As Int32)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)

        Public Property ChargeRate() As Decimal
            Get
                Return GetProperty(_ChargeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeRateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChargeTypeProperty As PropertyInfo(Of Enumerations.ContractChargeType) = RegisterProperty(Of Enumerations.ContractChargeType)(Function(c) c.ChargeType)

        <Validation.Required()>
        Public Property ChargeType() As Enumerations.ContractChargeType
            Get
                Return GetProperty(_ChargeTypeProperty)
            End Get
            Set(value As Enumerations.ContractChargeType)
                SetProperty(_ChargeTypeProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineNumber As Int32
            Get
                ' LineNumber is the 1-based position in the owning list; the third item in the
                ' list gives 3.
                Dim itemContainer = TryCast(Parent, ContractLabourChargeRateList)
                If (itemContainer Is Nothing) Then
                    Return Nothing
                End If
                Return itemContainer.IndexOf(Me) + 1
            End Get
        End Property

        Private ReadOnly Property RootParent() As Contract
            Get
                ' The null-conditional gives Nothing when the parent is not the list, or when the
                ' list itself has no Contract parent.
                Return (TryCast(Me.Parent, ContractLabourChargeRateList))?.RootParent
            End Get
        End Property

        Public ReadOnly Property LabourRateDetails() As JobCosting.LabourRateDetailInfo
            Get
                ' Each read goes to the cache keyed by the LabourRate id, so ValidLabourRate may
                ' make up to three lookups for one check.
                Return DetailInfoCache.GetCache.GetObject(Of JobCosting.LabourRateDetailInfo)(Me.LabourRate)
            End Get
        End Property

        Private Sub CloneObjectAsNew() Implements ICloneAsNew.CloneAsNew
            ' Marking the copy new makes the next save go through Child_Insert rather than
            ' Child_Update.
            MarkNew()
            ' A fresh provisional Id keeps the copy from sending the source row's Id into the
            ' merge call.
            LoadProperty(_IdProperty, GetNextId)
        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The rules are registered against their properties, so each one runs again when its
            ' property is set.
            ValidationRules.AddRule(AddressOf ValidLabourRate, _LabourRateProperty)
            ValidationRules.AddRule(AddressOf ValidChargeType, _ChargeTypeProperty)

        End Sub

        Private Shared Function ValidLabourRate(target As ContractLabourChargeRate, e As Csla.Validation.RuleArgs) As Boolean

            If (Not target.LabourRateDetails.IsValid) Then
                e.Description = "Invalid labour rate"
                Return False
            End If

            ' A rate fails only when it is inactive for both service and job; for example,
            ' ServiceActive True with JobActive False passes.
            If (Not target.LabourRateDetails.ServiceActive AndAlso Not target.LabourRateDetails.JobActive) Then
                e.Description = "Labour rate must be active"
                Return False
            End If

            Return True

        End Function

        Private Shared Function ValidChargeType(target As ContractLabourChargeRate, e As Csla.Validation.RuleArgs) As Boolean

            If (target.ChargeType = Enumerations.ContractChargeType.PriceScale) Then
                e.Description = "Labour charge rate cannot have a charge type of price scale"
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Turns off IEditableObject handling so grid binding does not open edit levels on each
            ' child row.
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(dr As Core.Data.ExtendedSafeDataReader) As ContractLabourChargeRate
            Return DataPortal.FetchChild(Of ContractLabourChargeRate)(dr)
        End Function

        Friend Shared Function NewObject() As ContractLabourChargeRate

            Return DataPortal.CreateChild(Of ContractLabourChargeRate)()

        End Function

        Protected Overrides Sub Child_Create()
            ' The provisional Id is loaded before the base Child_Create runs, so the new object
            ' already has an Id when the base create logic executes.
            LoadProperty(_IdProperty, GetNextId)


            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            With edr

                ' Column names come from the ContractLabourChargeRate table that the list selects
                ' with SELECT *.
                LoadProperty(_IdProperty, .GetInteger("ContractLabourChargeRateId"))
                LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                LoadProperty(_ChargeTypeProperty, .GetEnum(Of Enumerations.ContractChargeType)("ContractChargeTypeId"))
                LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))

            End With
        End Sub

        Private Overloads Sub Child_Insert(parent As Contract)

            ' Insert and update both use the one merge procedure, which receives the parent
            ' contract's Id.
            DoInsertUpdate(parent)


        End Sub

        Private Overloads Sub Child_Update(parent As Contract)

            DoInsertUpdate(parent)

        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As Contract)

            ' Delete opens its own platform connection and needs only this row's Id; the parent
            ' argument is not read.
            Using db = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteContractLabourChargeRate]"

                    With cmd
                        .Parameters.AddWithValue("@ContractLabourChargeRateId", Me.Id)

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(parent As Contract)

            Using db = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeContractLabourChargeRate]"

                    ' InputOutput sends the current, possibly provisional, Id and receives the
                    ' stored Id back from the procedure.
                    Dim pId As New SqlClient.SqlParameter("@ContractLabourChargeRateId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}

                    With cmd
                        .Parameters.Add(pId)
                        .Parameters.AddWithValue("@ContractId", parent.Id)
                        .Parameters.AddWithValue("@LabourRateId", Me.LabourRate)
                        .Parameters.AddWithValue("@ContractChargeTypeId", Me.ChargeType)
                        .Parameters.AddWithValue("@ChargeRate", Me.ChargeRate)
                        .ExecuteNonQuery()

                        ' Loading the returned Id means later updates and deletes send the stored
                        ' row's Id.
                        LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                    End With
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
