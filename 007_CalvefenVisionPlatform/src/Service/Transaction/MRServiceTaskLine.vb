' Represents one meter-reading line on a service action, where the line's Account holds the id of
' a meter on the root action's service item. MeterDetails finds that meter in the root parent's
' service item meter list, and the Last* properties pass its stored readings through. Before the
' base refresh rules run, an empty Account is filled with the first active counter meter. The CSLA
' validation rules then default the reading date, check the meter, and compare the new reading and
' date against the last ones. When the parent saves the line as posted, the reading is also
' written to the service item's meter history through a stored procedure.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Service.Configuration.MeterType
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Transaction
    <Serializable>
    Public NotInheritable Class MRServiceTaskLine
        Inherits ServiceActionLine

#Region " Child MeterDetails "

        ''' <summary>
        ''' Searches the root parent's service item meters again on every access, matching the meter
        ''' id against Account. The result is Nothing when the line is not attached to a
        ''' ServiceAction or no meter with that id exists, and every dependent property and rule
        ''' below treats that as "no meter".
        ''' </summary>
        Public ReadOnly Property MeterDetails As ServiceItemMeterDetailInfo
            Get
                Dim Parent As ServiceAction = RootParent

                If (Parent Is Nothing) Then
                    Return Nothing
                End If

                Return Parent.ServiceItemDetails.Meters.FirstOrDefault(
                    Function(obj) obj.Meter.Id = Account)
            End Get
        End Property

        ''' <summary>
        ''' Each Last* property returns Nothing rather than failing when MeterDetails is unresolved,
        ''' so callers and rules must handle a missing value.
        ''' </summary>
        Public Overrides ReadOnly Property LastReading As Decimal?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastReading
            End Get
        End Property

        Public Overrides ReadOnly Property LastReadingDate As Date?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastReadingDate
            End Get
        End Property

        Public Overrides ReadOnly Property LastBillingReading As Decimal?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastBillingReading
            End Get
        End Property

        Public Overrides ReadOnly Property LastBillingReadingDate As Date?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastBillingReadingDate
            End Get
        End Property

        Public Overrides ReadOnly Property LastServiceReading As Decimal?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastServiceReading
            End Get
        End Property

        Public Overrides ReadOnly Property LastServiceReadingDate As Date?
            Get
                If MeterDetails Is Nothing Then
                    Return Nothing
                End If

                Return MeterDetails.LastServiceReadingDate
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Defaults the meter to the first active counter meter of the service item
        ''' </summary>
        Protected Friend Overrides Sub RunLineValidationRefreshRules()
            ' Zero in Account means no meter is chosen yet. Only then is the first meter that is
            ' both active and of type Counter picked. If the item has no such meter, Account stays
            ' 0 and the base rules run against an empty meter.
            If (Account = 0) Then
                Dim DefaultMeter As ServiceItemMeterDetailInfo = RootParent.ServiceItemDetails.Meters.FirstOrDefault(
                    Function(obj) obj.Active AndAlso obj.Meter.MeterType = MeterType.Counter)

                If (DefaultMeter IsNot Nothing) Then
                    Account = DefaultMeter.Meter.Id
                End If
            End If

            ' The base refresh runs after the default is assigned, so the base rules see the
            ' chosen meter.
            MyBase.RunLineValidationRefreshRules()
        End Sub

#Region "Constructors"
        Protected Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Creates a new transaction line object
        ''' </summary>
        ''' <param name="edr">data reader</param>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, IsPosted As Boolean) As MRServiceTaskLine
            ' The data portal routes this to the matching child fetch, handing over the reader and
            ' the posted flag.
            Return DataPortal.FetchChild(Of MRServiceTaskLine)(edr, IsPosted)
        End Function

        ''' <summary>
        ''' Gets a new instance of the Transaction Line UI type instance
        ''' </summary>
        Protected Friend Shared Function NewObject() As MRServiceTaskLine
            Return DataPortal.CreateChild(Of MRServiceTaskLine)()
        End Function

        ''' <summary>
        ''' Gets a new instance of the Ledger Transaction Line UI type instance
        ''' </summary>
        Protected Friend Shared Function GetObject(source As IServiceActionLine) As MRServiceTaskLine
            If (source Is Nothing) Then
                Return NewObject()
            End If

            ' The data portal picks the Child_Create overload whose parameter fits the source.
            ' That overload copies the source line and forces the line type to MR with a quantity
            ' of 1.
            Return DataPortal.CreateChild(Of MRServiceTaskLine)(source)
        End Function
#End Region

#Region "State Methods"

        ''' <summary>
        ''' Charge, unit charge and quantity can never be edited on a meter-reading line. Reference,
        ''' reading date and reading are always editable without consulting the base class. Every
        ''' other property falls back to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName

                Case _ChargeProperty.Name, _UnitChargeProperty.Name
                    Return False

                Case _ReferenceProperty.Name, _ReadingDateProperty.Name, _ReadingProperty.Name
                    Return True

                Case _QuantityProperty.Name
                    Return False

                Case Else
                    Return MyBase.CanWriteProperty(propertyName)

            End Select
        End Function

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Adds any rules not defined by the base class
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CSLA runs a property's rules in ascending priority order. The two meter checks at
            ' priority 0 therefore run before UpdateMeterRelatedProperties at priority 1, which by
            ' CSLA's default is skipped once an earlier rule for the property has failed.
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf CommonRules.ValidMeter, _AccountProperty, 0)
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf ValidateMeter, _AccountProperty, 0)
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf UpdateMeterRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf ReadingRange, _QuantityProperty)
            ' Priority -1 makes the default date get filled in before ValidReadingDate compares it
            ' against the last reading date.
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf SetDefaultReadingDate, _ReadingDateProperty, -1)
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf ValidReadingDate, _ReadingDateProperty)
            ValidationRules.AddRule(Of MRServiceTaskLine)(AddressOf ValidReading, _ReadingProperty, 2)
        End Sub

        ''' <summary>
        ''' Setting default reading date to the transaction header date
        ''' </summary>
        ''' <param name="target">transaction line</param>
        ''' <param name="e">rule arguments</param>
        ''' <returns>always returns true to continue validation</returns>
        Public Shared Function SetDefaultReadingDate(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            ' Leaves an existing reading date alone and does nothing for a detached line.
            ' Otherwise the transaction date of the root action becomes the reading date.
            If (target.RootParent IsNot Nothing) Then
                If (Not target.ReadingDate.HasValue) Then
                    target.ReadingDate = target.RootParent.TransactionDate
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Validating the transation quantity value
        ''' </summary>
        ''' <param name="target">transaction line</param>
        ''' <param name="e">rule arguments</param>
        ''' <returns>True if valid, false if not</returns>
        Public Shared Function ReadingRange(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            ' Defining an attribute to define the range of valid values
            Dim Attribute = New PositiveRangeAttribute()

            ' Attaching the description to the rule arguments
            e.Description = Attribute.ErrorMessage

            ' Executing validation rule
            Return Attribute.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        ''' <summary>
        ''' Determines whether the reading is within expected range
        ''' </summary>
        Private Shared Function ValidReading(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            ' Skips the check when the meter is unknown, inactive, or not a counter. Those cases
            ' are left to ValidateMeter or have no readings to compare.
            Dim MeterDetail As ServiceItemMeterDetailInfo = target.MeterDetails

            If (MeterDetail Is Nothing) Then
                Return True
            End If

            If (Not MeterDetail.Active OrElse
                MeterDetail.Meter.MeterType <> MeterType.Counter) Then
                Return True
            End If

            ' A missing reading is the only hard error. Every later failure in this rule is
            ' downgraded to a warning, which CSLA reports without making the object invalid.
            If (Not target.Reading.HasValue) Then
                e.Severity = RuleSeverity.Error
                e.Description = "Reading must have a value"

                Return False
            Else
                e.Severity = RuleSeverity.Warning
            End If

            ' With no last reading, GetValueOrDefault compares against 0. For example, an
            ' ascending meter whose last reading is 1200 warns on 1150 but accepts 1200 or higher.
            If ((MeterDetail.Meter.Direction = MeterDirection.Ascending) AndAlso
                (target.Reading < target.LastReading.GetValueOrDefault())) Then
                e.Description = "The meter is an ascending counter and the reading is less than or equal to the last reading."

                Return False
            End If

            ' A descending meter is the mirror case: with a last reading of 500, a reading of 520
            ' gives a warning, while 500 or less passes.
            If ((MeterDetail.Meter.Direction = MeterDirection.Descending) AndAlso
                (target.Reading > target.LastReading.GetValueOrDefault())) Then
                e.Description = "The meter is a descending counter and the reading is greater than or equal to the last reading."

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Determines whether the reading is within expected range
        ''' </summary>
        Private Shared Function ValidReadingDate(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            Dim MeterDetail As ServiceItemMeterDetailInfo = target.MeterDetails

            If (MeterDetail Is Nothing) Then
                Return True
            End If

            If (Not MeterDetail.Active OrElse MeterDetail.Meter.MeterType <> MeterType.Counter) Then
                Return True
            End If

            e.Severity = RuleSeverity.Warning
            ' A missing last reading date compares as Date.MinValue, so almost any date passes. If
            ' ReadingDate itself is Nothing, the lifted comparison yields Nothing, which If treats
            ' as false, and the rule passes.
            If (target.ReadingDate <= target.LastReadingDate.GetValueOrDefault()) Then
                e.Description = "The reading date is less than or equal to the last reading date."

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Validates the meter when account changes
        ''' </summary>
        ''' <param name="target">service item line</param>
        ''' <param name="e">rule arguments</param>
        Public Shared Function UpdateMeterRelatedProperties(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            ' The update only happens when RuleState is None, which keeps this from reacting while
            ' the line is in any other rule state.
            If (target.RuleState <> ValidationRuleState.None) Then
                Return True
            End If

            ' Only a changed Account copies the meter's description and last reading onto the
            ' line. The copied reading gives the user a starting value to edit.
            If (target.FieldManager.IsFieldDirty(_AccountProperty)) Then
                target.Description = $"{target.MeterDetails.Description}"
                target.Reading = target.MeterDetails.LastReading
            End If

            Return True
        End Function

        ''' <summary>
        ''' Validates the meter when account changes
        ''' </summary>
        ''' <param name="target">service item line</param>
        ''' <param name="e">rule arguments</param>
        Private Shared Function ValidateMeter(target As MRServiceTaskLine, e As RuleArgs) As Boolean
            ' Processed actions and unresolved meters skip the check, so existing processed lines
            ' are not flagged after their meter changes.
            If (target.RootParent?.IsProcessed = True OrElse
                target.MeterDetails Is Nothing) Then
                Return True
            End If

            ' The checks run in a fixed order, so only the first failing reason is reported:
            ' inactive on the item, then inactive meter, then non-counter type.
            If (Not target.MeterDetails.ServiceItemMeterActive) Then
                e.Description = "This meter is inative on this service item"

                Return False
            ElseIf (Not target.MeterDetails.Meter.Active) Then
                e.Description = "This meter is inactive"

                Return False
            ElseIf (target.MeterDetails.Meter.MeterType <> MeterType.Counter) Then
                e.Description = "Only counter based meters are supported"

                Return False
            End If

            Return True
        End Function

#End Region

#Region " Data Access "

        Protected Sub Child_Create()
            ' Line type is set before the base create runs, so base defaults can depend on it.
            LoadProperty(_LineTypeProperty, ServiceLineType.MR)

            MyBase.Child_Create()
        End Sub

        Protected Sub Child_Create(source As ServiceActionLine)
            LoadProperty(_LineTypeProperty, ServiceLineType.MR)
            LoadProperty(_QuantityProperty, 1D)

            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' The line is saved through the shared base path first. The meter reading is then recorded
        ''' only for posted saves.
        ''' </summary>
        Public Sub Child_Insert(Parent As ServiceAction, IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
            AddServiceItemReading(Parent, IsPosted)
        End Sub

        Public Sub Child_Update(Parent As ServiceAction, IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
            AddServiceItemReading(Parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deleting the line does not remove any reading that was already recorded in the meter
        ''' history.
        ''' </summary>
        Public Sub Child_DeleteSelf(Parent As ServiceAction, IsPosted As Boolean)
            OnDeleteSelf(Parent)
        End Sub

        Private Sub AddServiceItemReading(Parent As ServiceAction, IsPosted As Boolean)
            ' Reading and ReadingDate must both have values when posting, because .Value throws
            ' InvalidOperationException on an empty nullable. The reading's reference is the root
            ' action's transaction number, and the reading is recorded as not estimated, under the
            ' current user's name.
            If IsPosted = True Then
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform),
                    cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[addServiceItemMeterReading]"
                    cmd.Parameters.AddWithValue("@ServiceItemMeterReadingId", 0)
                    cmd.Parameters.AddWithValue("@ServiceItemMeterId", Account)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@Reference", RootParent.TransactionNumber)
                    cmd.Parameters.AddWithValue("@Reading", Reading.Value)
                    cmd.Parameters.AddWithValue("@ReadingDate", ReadingDate.Value)
                    cmd.Parameters.AddWithValue("@IsEstimatedReading", False)
                    cmd.Parameters.AddWithValue("@UserName", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
