' Models one meter reading on a meter reading document: which service item and meter were read,
' the reading value and date, plus free text. The validation rules chain together. Setting
' ServiceItem picks that item's first active counter meter and assigns it to Meter. Setting Meter
' links the matching service item meter, resets Reading to the last known reading, and rechecks
' the reading date. Previous readings come from cached service item and meter details, but only
' while the parent document is unprocessed; once it is processed, a priority -5 rule stops the
' other rules. Saving goes through a single merge procedure for both inserts and updates.
Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Security

Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Service.Transaction


    ''' <summary>
    ''' Represents a document detail 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class MeterReadingLine
        Inherits CalvefenBusinessBase(Of MeterReadingLine)
        Implements ITransactionLine, ICloneAsNew

#Region " Business Methods "

#Region " Parent Properties "

        ''' <summary>
        ''' Id is loaded from the database on fetch or from GetNextId for new and copied lines. It
        ''' is written back from the merge procedure's output parameter after an insert.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        <Required()>
        Public Property ServiceItem As Integer
            Get
                Return GetProperty(_ServiceItemProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ServiceItemProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItem)


        ''' <summary>
        ''' Read-only link to the service item's meter record. It is set only through LoadProperty,
        ''' by the ServiceItem and Meter rules or on fetch, so changing it triggers no rules.
        ''' </summary>
        Public ReadOnly Property ServiceItemMeter As Integer
            Get
                Return GetProperty(_ServiceItemMeterProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceItemMeterProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemMeter)


        <Required()>
        Public Property Meter As Integer
            Get
                Return GetProperty(_MeterProperty)
            End Get
            Set(value As Integer)
                SetProperty(_MeterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MeterProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Meter)


        <Required()>
        Public Property ReadingDate As Date
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_ReadingDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.ReadingDate)


        <Range(0, Decimal.MaxValue)>
        Public Property Reading As Decimal
            Get
                Return GetProperty(_ReadingProperty)
            End Get
            Set(value As Decimal)
                ' The value is rounded to the meter's quantity precision, with midpoints rounded
                ' away from zero; with a precision of 2, 12.345 is stored as 12.35. This needs
                ' MeterDetails, so it depends on Meter being set first. Values loaded on fetch
                ' bypass this rounding.
                SetProperty(_ReadingProperty, Decimal.Round(value, MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Reading)


        <StringLength(25)>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)


        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

#End Region

#Region " Children Properties "

        Public ReadOnly Property LineNo As Integer
            Get
                If Parent Is Nothing Then
                    Return Integer.MaxValue
                Else
                    ' IndexOf returns -1 for an item not in the list, which would yield 0 here.
                    Return DirectCast(Parent, IList).IndexOf(Me) + 1
                End If
            End Get
        End Property

#End Region


#Region " JitI Properties "

        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

#End Region

#Region " Common Properties "

        Public ReadOnly Property ServiceItemDetails As ServiceItemDetailInfo
            Get
                ' Looked up from the shared detail cache by the ServiceItem id each time the
                ' property is read.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(ServiceItem)
            End Get
        End Property

        Public ReadOnly Property ServiceItemMeterDetails As ServiceItemMeterDetailInfo
            Get
                ' Picks the service item's meter record whose Id equals ServiceItemMeter, or
                ' Nothing when no record matches, for example when ServiceItemMeter is 0.
                Return ServiceItemDetails.Meters.FirstOrDefault(Function(obj) obj.Id = ServiceItemMeter)
            End Get
        End Property

        Public ReadOnly Property MeterDetails As MeterDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of MeterDetailInfo)(Meter)
            End Get
        End Property

        Public ReadOnly Property LastReading As Decimal?
            Get
                ' On a Nullable Boolean, If treats Nothing as False. So with no parent document
                ' the last reading is still returned, and only a processed document hides it.
                If RootParent?.IsProcessed Then Return Nothing
                ' The null-conditional returns Nothing when no service item meter is linked.
                Return ServiceItemMeterDetails?.LastReading
            End Get
        End Property

        Public ReadOnly Property LastReadingDate As Date?
            Get
                If RootParent?.IsProcessed Then Return Nothing
                Return ServiceItemMeterDetails?.LastReadingDate
            End Get
        End Property

        Public ReadOnly Property LastBillingReading As Decimal?
            Get
                If RootParent?.IsProcessed Then Return Nothing
                Return ServiceItemMeterDetails?.LastBillingReading
            End Get
        End Property

        Public ReadOnly Property LastBillingReadingDate As Date?
            Get
                If RootParent?.IsProcessed Then Return Nothing
                Return ServiceItemMeterDetails?.LastBillingReadingDate
            End Get
        End Property

        Public ReadOnly Property LastServiceReading As Decimal?
            Get
                If RootParent?.IsProcessed Then Return Nothing
                Return ServiceItemMeterDetails?.LastServiceReading
            End Get
        End Property

        Public ReadOnly Property LastServiceReadingDate As Date?
            Get
                If RootParent?.IsProcessed Then Return Nothing
                Return ServiceItemMeterDetails?.LastServiceReadingDate
            End Get
        End Property


        Public ReadOnly Property QuantityMeasure As String
            Get
                Return MeterDetails.QuantityMeasure
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Walks up through the containing MeterReadingLineList to the MeterReading document. It
        ''' yields Nothing when the line is not in a list, or when that list is not owned by a
        ''' MeterReading.
        ''' </summary>
        Private ReadOnly Property RootParent As MeterReading
            Get
                If Parent IsNot Nothing Then
                    Return DirectCast(Parent, MeterReadingLineList).RootParent
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Rechecks every rule in the OnFetch state. In that state the Update rules return early,
        ''' so existing values are revalidated without being overwritten.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        ''' <summary>
        ''' Rules run by priority for each property, with the lowest priority number first. The -5
        ''' guard therefore runs before anything else, and priorities 1 to 3 fix the order of the
        ''' dependent ServiceItem and Meter rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The guard is attached to every registered property so that no rule of a processed
            ' document can run, including those that change other properties.
            For Each p In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(Of MeterReadingLine)(AddressOf PreventValidationRulesWhenProcessed, p, -5)
            Next

            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf CommonRules.ValidServiceItem, _ServiceItemProperty)
            ' Priority 1, so it runs after the common check that the service item exists and
            ' before the Meter value is derived from it.
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ValidServiceItemWithCounters, _ServiceItemProperty, 1)
            ' Priority 2: setting Meter here fires the whole chain of Meter rules below.
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf UpdateServiceItemDetails, _ServiceItemProperty, 2)

            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf CommonRules.ValidMeter, _MeterProperty)
            ' Priority 0, so a cleared Meter also clears the service item meter link before the
            ' later Meter rules read it.
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ClearServiceItemMeter, _MeterProperty)
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ValidCounterMeter, _MeterProperty, 1)
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf UpdateMeterDetails, _MeterProperty, 2)
            ' Runs last for Meter, after UpdateMeterDetails has set the service item meter link
            ' that this rule checks.
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ValidServiceItemMeter, _MeterProperty, 3)

            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ValidReading, _ReadingProperty)
            ValidationRules.AddRule(Of MeterReadingLine)(AddressOf ValidReadingDate, _ReadingDateProperty)
        End Sub

        ''' <summary>
        ''' Always passes. On a processed document it sets StopProcessing, so the rules after it for
        ''' that property do not run.
        ''' </summary>
        Private Shared Function PreventValidationRulesWhenProcessed(target As MeterReadingLine, e As RuleArgs) As Boolean
            If target.RootParent?.IsProcessed Then e.StopProcessing = True
            Return True
        End Function


        Private Shared Function ValidServiceItemWithCounters(target As MeterReadingLine, e As RuleArgs) As Boolean
            Dim details = target.ServiceItemDetails.Meters
            ' Both the service item meter and its meter must be active, and the meter must be of
            ' the counter type. A service item whose meters are all inactive, or that has no
            ' meters, fails.
            If Not details.Any(Function(obj) obj.Active AndAlso obj.Meter.MeterType = MeterType.Counter) Then
                e.Description = "There must be at least one counter service item meter that is active and that the meter is also active."
                Return False
            End If
            Return True
        End Function

        Private Shared Function UpdateServiceItemDetails(target As MeterReadingLine, e As RuleArgs) As Boolean
            ' Only normal edits derive values. Fetch-style refreshes and copies keep the Meter
            ' that is already stored.
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            ' When several active counter meters exist, the first in the service item's list wins.
            ' When none exists, Meter and the link are both set to 0.
            Dim detail = target.ServiceItemDetails.Meters.FirstOrDefault(Function(obj) obj.Active AndAlso obj.Meter.MeterType = MeterType.Counter)
            target.LoadProperty(_ServiceItemMeterProperty, If(detail Is Nothing, 0, detail.Id))
            ' Going through the setter rather than LoadProperty is what makes the Meter rules, and
            ' so UpdateMeterDetails, run.
            target.Meter = If(detail Is Nothing, 0, detail.Meter.Id)
            Return True
        End Function

        Private Shared Function ClearServiceItemMeter(target As MeterReadingLine, e As RuleArgs) As Boolean
            If target.Meter = 0 Then target.LoadProperty(_ServiceItemMeterProperty, 0)
            Return True
        End Function

        Private Shared Function ValidCounterMeter(target As MeterReadingLine, e As RuleArgs) As Boolean
            ' Applies to any meter that is set, including one chosen directly by the user rather
            ' than derived from the service item.
            If target.MeterDetails.MeterType <> MeterType.Counter Then
                e.Description = "The meter must be a counter based meter"
                Return False
            End If
            Return True
        End Function

        Private Shared Function UpdateMeterDetails(target As MeterReadingLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            ' The match is by meter id alone, without checking Active. Whether the matched record
            ' is usable is left to ValidServiceItemMeter.
            Dim detail = target.ServiceItemDetails.Meters.FirstOrDefault(Function(obj) obj.Meter.Id = target.Meter)
            target.LoadProperty(_ServiceItemMeterProperty, If(detail Is Nothing, 0, detail.Id))
            ' Resets the reading to the last known reading, or 0 when there is none. Because this
            ' goes through the setter, the value is rounded and ValidReading runs.
            target.Reading = target.LastReading.GetValueOrDefault
            'This is required to check reading date on a different reading then the one being changed (eg ServiceItemMeter) 
            target.CheckRules(_ReadingDateProperty)
            Return True
        End Function

        Private Shared Function ValidServiceItemMeter(target As MeterReadingLine, e As RuleArgs) As Boolean
            ' Nothing here means the chosen meter is not among the service item's meters; this is
            ' reported as an error.
            Dim detail = target.ServiceItemMeterDetails
            If detail Is Nothing Then
                e.Description = "The meter must be assigned to the service item"
                Return False
            ElseIf detail.ServiceItemMeterActive = False Then
                e.Description = "A service item meter must be active"
                Return False
            End If
            Return True
        End Function

        Private Shared Function ValidReading(target As MeterReadingLine, e As RuleArgs) As Boolean
            Dim detail = target.ServiceItemMeterDetails
            If detail Is Nothing Then Return True
            ' Unlinked, inactive or non-counter meters are not checked at all.
            If detail.Active = False OrElse detail.Meter.MeterType <> MeterType.Counter Then Return True
            ' Problems with the reading are warnings only, so they do not make the line invalid.
            e.Severity = RuleSeverity.Warning

            If detail.Meter.Direction = MeterDirection.Ascending Then
                ' A missing last reading counts as 0. For an ascending meter with a last reading
                ' of 1500, a reading of 1500 or 1480 warns and 1520 passes.
                If target.Reading <= target.LastReading.GetValueOrDefault Then
                    e.Description = "The meter is an ascending counter and the reading is less than or equal to the last reading."
                    Return False
                End If
            End If
            If detail.Meter.Direction = MeterDirection.Descending Then
                ' For a descending meter the comparison is mirrored: with a last reading of 300,
                ' readings of 300 or more warn.
                If target.Reading >= target.LastReading.GetValueOrDefault Then
                    e.Description = "The meter is a descending counter and the reading is greater than or equal to the last reading."
                    Return False
                End If
            End If

            Return True
        End Function

        Private Shared Function ValidReadingDate(target As MeterReadingLine, e As RuleArgs) As Boolean
            Dim detail = target.ServiceItemMeterDetails
            If detail Is Nothing Then Return True
            If detail.Active = False OrElse detail.Meter.MeterType <> MeterType.Counter Then Return True
            e.Severity = RuleSeverity.Warning
            ' A missing last reading date falls back to the default Date value, so almost any date
            ' passes. Equal dates warn as well, so a second reading on the same day as the last
            ' one is flagged.
            If target.ReadingDate <= target.LastReadingDate.GetValueOrDefault Then
                e.Description = "The reading date is less than or equal to the last reading date."
                Return False
            End If
            Return True
        End Function

#End Region


#Region " Cloning "

        Private Sub ITransactionLine_DoProcess() Implements ITransactionLine.DoProcess

        End Sub

        Friend Sub MarkAsDirty()
            MarkDirty(True)
        End Sub

        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkAsDirty()
        End Sub

        ''' <summary>
        ''' The copy gets a new Id and is marked new, so saving it inserts a separate line. Its
        ''' rules are refreshed in the OnFetch state so the copied Meter and Reading are kept rather
        ''' than re-derived.
        ''' </summary>
        Private Function ITransactionLine_Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim newObject = Clone()
            newObject.LoadProperty(_IdProperty, GetNextId())
            newObject.MarkNew()
            newObject.RunLineValidationRefreshRules()
            Return newObject
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Returns a <see cref="MeterReadingLine"/> object, based on data in a <see cref="ExtendedSafeDataReader"/>.
        ''' </summary>
        ''' <param name="edr">A SafeDataReader object.</param>
        ''' <remarks></remarks>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As MeterReadingLine
            Return DataPortal.FetchChild(Of MeterReadingLine)(edr)
        End Function

        Friend Shared Function NewObject() As MeterReadingLine
            Return DataPortal.CreateChild(Of MeterReadingLine)()
        End Function


        Private Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ReadingProperty, 0)
            ' New lines start with a reading of 0 and the user's system date. LoadProperty sets
            ' them without running rules.
            LoadProperty(_ReadingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Insert(parent As MeterReading)
            DoInsertUpdate(parent)
        End Sub


        Private Sub Child_Update(parent As MeterReading)
            DoInsertUpdate(parent)
        End Sub


        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("MeterReadingLineId"))
            LoadProperty(_ServiceItemProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ServiceItemMeterProperty, edr.GetInteger("ServiceItemMeterId"))
            LoadProperty(_MeterProperty, edr.GetInteger("MeterId"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ReadingProperty, edr.GetDecimal("Reading"))
            LoadProperty(_ReadingDateProperty, edr.GetDateTime("ReadingDate"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
        End Sub

        Protected Overrides Sub Child_DeleteSelf()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteMeterReadingLine]"
                    cmd.Parameters.AddWithValue("@MeterReadingLineId", Me.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' One merge procedure serves both Child_Insert and Child_Update; the Id parameter tells it
        ''' which row is meant. Meter itself is not passed, only the ServiceItemMeterId link.
        ''' </summary>
        Private Sub DoInsertUpdate(parent As MeterReading)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeMeterReadingLine]"
                    Dim pId = cmd.Parameters.AddWithValue("@MeterReadingLineId", Me.Id)
                    ' InputOutput lets the procedure return the Id it assigns when the row is
                    ' inserted.
                    pId.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@MeterReadingId", parent.Id)
                    cmd.Parameters.AddWithValue("@ServiceItemId", Me.ServiceItem)
                    cmd.Parameters.AddWithValue("@ServiceItemMeterId", Me.ServiceItemMeter)
                    cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)
                    cmd.Parameters.AddWithValue("@Reading", Me.Reading)
                    cmd.Parameters.AddWithValue("@ReadingDate", Me.ReadingDate)
                    cmd.Parameters.AddWithValue("@Reference", Me.Reference)
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@Notes", Me.Notes)
                    cmd.Parameters.AddWithValue("@UserName", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.ExecuteNonQuery()
                    ' IsNew is still True here because the data portal marks the object old only
                    ' after Child_Insert returns. This is what lets a new line pick up its
                    ' database Id.
                    If Me.IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Turns this instance into a new line in place. It gets a fresh Id, its reading is reset
        ''' to the last known reading and its date to today's system date, and then its rules are
        ''' refreshed without re-deriving Meter or the link.
        ''' </summary>
        Private Sub ICloneAsNew_Clone() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId())
            LoadProperty(_ReadingProperty, LastReading.GetValueOrDefault)
            LoadProperty(_ReadingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class
End Namespace
