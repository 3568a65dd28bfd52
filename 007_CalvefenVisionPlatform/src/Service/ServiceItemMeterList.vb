' Holds the editable meters attached to one service item and keeps them in step with a service
' model's meter template. GetList creates an empty list for an unsaved item (id below 1) or
' fetches existing rows from the expanded view. AddRange overlays a model's meter details onto the
' items, and Child_Update saves the children against the owning ServiceItem's id. Removal is
' blocked for meters that already have transactions, and RootParent exposes the owner when the
' parent is a ServiceItem.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service
<Serializable>
Public NotInheritable Class ServiceItemMeterList
    Inherits CalvefenBusinessListBase(Of ServiceItemMeterList, ServiceItemMeter)

    Friend ReadOnly Property RootParent() As ServiceItem
        Get
            ' TryCast yields Nothing instead of throwing when the parent is not a ServiceItem or
            ' no parent is set yet.
            Return TryCast(Me.Parent, ServiceItem)
        End Get
    End Property

    ''' <summary>
    ''' Called when data binding or AddNew asks for a row; the new meter is added to the list before
    ''' it is returned, so the caller edits the live item.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim item = ServiceItemMeter.GetObject
        Me.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' A meter with TransactionExists set is kept: the call returns without removing it and without
    ''' signalling the caller, so deleting such a row from the UI has no effect.
    ''' </summary>
    Protected Overrides Sub RemoveItem(index As Integer)
        If Not Me.Item(index).TransactionExists Then
            MyBase.RemoveItem(index)
        End If
    End Sub

    ''' <summary>
    ''' Merges a model's meter details into this list. All existing meters are first marked
    ''' inactive, but only when the source has entries, so an empty source leaves the list
    ''' untouched. Each active source meter then either reactivates the matching item, found by
    ''' meter id, or becomes a new item. Meters missing from the source stay in the list but
    ''' inactive. List-changed events are off for the whole merge, and the previous setting is
    ''' restored in Finally even if a copy throws.
    ''' </summary>
    Friend Sub AddRange(source As ServiceModelMeterDetailInfoList)
        Dim bindingState = Me.RaiseListChangedEvents
        Try
            'temporarily disable raiselistchangedevents
            Me.RaiseListChangedEvents = False

            'clear out existing
            If source.Any Then
                For Each itemMeter In Me
                    itemMeter.Active = False
                Next
            End If

            'transpose items
            For Each smdi In source
                ' Inactive source meters are skipped entirely, so an existing item for such a
                ' meter stays deactivated.
                If smdi.Meter.Active Then
                    Dim itm As ServiceItemMeter = (From meter In Me
                                                    Where meter.Meter = smdi.Meter.Id).FirstOrDefault
                    'create new entry
                    If itm Is Nothing Then itm = ServiceItemMeter.GetObject

                    'copy properties
                    itm.Meter = smdi.Meter.Id
                    itm.Active = True

                    'service branch of properties
                    If itm.CanWriteProperty("ServiceExpiryMethod") Then
                        If itm.CanWriteProperty("UseTemplate") Then
                            itm.UseTemplate = smdi.UseTemplate
                        End If
                        If itm.CanWriteProperty("Template") Then
                            itm.Template = smdi.Template.Id
                        End If
                        If itm.CanWriteProperty("RequestType") Then
                            itm.RequestType = smdi.RequestType.Id
                        End If
                        If itm.CanWriteProperty("Status") Then
                            itm.Status = smdi.Status.Id
                        End If
                        If itm.CanWriteProperty("Priority") Then
                            itm.Priority = smdi.Priority.Id
                        End If
                        If itm.CanWriteProperty("Department") Then
                            itm.Department = smdi.Department.Id
                        End If
                        If itm.CanWriteProperty("Issue") Then
                            itm.Issue = smdi.Issue
                        End If
                        If itm.CanWriteProperty("ServiceOrderReference") Then
                            itm.ServiceOrderReference = smdi.ServiceOrderReference
                        End If
                        If itm.CanWriteProperty("ServiceWarningLevel") Then
                            itm.ServiceWarningLevel = smdi.ServiceWarningLevel
                        End If
                        If itm.CanWriteProperty("ServiceWarningMessage") Then
                            itm.ServiceWarningMessage = smdi.ServiceWarningMessage
                        End If
                        If itm.CanWriteProperty("ServiceExpiryMethod") Then
                            itm.ServiceExpiryMethod = smdi.ServiceExpiryMethod
                        End If
                        If itm.CanWriteProperty("ServiceNextDueOn") Then
                            ' The next due date is the start date plus the model's month interval,
                            ' and a missing interval counts as one month. For example,
                            ' ServiceMonths of Nothing gives start + 1 month, and ServiceMonths of
                            ' 3 gives start + 3 months.
                            itm.ServiceNextDueOn = (itm.ServiceStartDate.Value).AddMonths(smdi.ServiceMonths.GetValueOrDefault(1))
                        End If
                        If itm.CanWriteProperty("ServiceOccurences") Then
                            itm.ServiceOccurences = smdi.ServiceOccurences
                        End If
                    End If

                    'billing branch of properties
                    If itm.CanWriteProperty("BillingExpiryMethod") Then
                        'not most regular of properties, but still part of the billing branch
                        If itm.CanWriteProperty("SalesControl") Then
                            ' Billing fields are copied only when BillingExpiryMethod is writable,
                            ' with the same per-property checks as the service group.
                            itm.SalesControl = smdi.SalesControl.Id
                        End If

                        If itm.CanWriteProperty("MinimumCharge") Then
                            itm.MinimumCharge = smdi.MinimumCharge
                        End If
                        If itm.CanWriteProperty("Charge") Then
                            itm.Charge = smdi.Charge
                        End If
                        If itm.CanWriteProperty("BillingOrderReference") Then
                            itm.BillingOrderReference = smdi.BillingOrderReference
                        End If
                        If itm.CanWriteProperty("BillingWarningLevel") Then
                            itm.BillingWarningLevel = smdi.BillingWarningLevel
                        End If
                        If itm.CanWriteProperty("BillingWarningMessage") Then
                            itm.BillingWarningMessage = smdi.BillingWarningMessage
                        End If
                        If itm.CanWriteProperty("BillingExpiryMethod") Then
                            itm.BillingExpiryMethod = smdi.BillingExpiryMethod
                        End If
                        If itm.CanWriteProperty("BillingNextDueOn") Then
                            ' This follows the same interval rule as the service date:
                            ' BillingMonths of Nothing moves the billing start forward by one
                            ' month.
                            itm.BillingNextDueOn = (itm.BillingStartDate.Value).AddMonths(smdi.BillingMonths.GetValueOrDefault(1))
                        End If
                        If itm.CanWriteProperty("BillingOccurences") Then
                            itm.BillingOccurences = smdi.BillingOccurences
                        End If

                        ' Charge breaks are cleared before UseMeterChargeBreaks is overwritten,
                        ' while the item's old setting is still in force. After the new setting
                        ' and unit cost are copied, the same test decides whether the model's
                        ' breaks are appended. When both the old and new settings keep item-level
                        ' breaks, the item ends up with the model's breaks in place of its
                        ' previous ones.
                        If itm.MeterDetails.UsesChargeBreaks AndAlso Not itm.UseMeterChargeBreaks Then
                            itm.ChargeBreaks.Clear()
                        End If
                        If itm.CanWriteProperty("UseMeterChargeBreaks") Then
                            itm.UseMeterChargeBreaks = smdi.UseMeterChargeBreaks
                        End If
                        If itm.CanWriteProperty("UnitCost") Then
                            itm.UnitCost = smdi.UnitCost
                        End If
                        If itm.MeterDetails.UsesChargeBreaks AndAlso Not itm.UseMeterChargeBreaks Then
                            itm.ChargeBreaks.AddRange(smdi.ChargeBreaks)
                        End If
                    End If

                    ' A reused item is already in the list, so only newly created items are added,
                    ' which avoids duplicate entries.
                    If Not Me.Contains(itm) Then Me.Add(itm)
                End If
            Next
        Finally
            Me.RaiseListChangedEvents = bindingState
        End Try
    End Sub

#Region "Factory Methods"
    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' An id below 1 marks a service item that has not been saved yet, so there is nothing to fetch
    ''' and an empty child list is created instead.
    ''' </summary>
    Friend Shared Function GetList(ServiceItemId As Integer) As ServiceItemMeterList
        If ServiceItemId < 1 Then
            Return DataPortal.CreateChild(Of ServiceItemMeterList)()
        Else
            Return DataPortal.FetchChild(Of ServiceItemMeterList)(ServiceItemId)
        End If
    End Function

    Friend Shared Function NewList() As ServiceItemMeterList
        Return DataPortal.CreateChild(Of ServiceItemMeterList)()
    End Function

    Private Sub Child_Create()
        MyBase.Child_Create()
    End Sub

#End Region

#Region "Data Access"
    Private Sub Child_Fetch(ServiceItemId As Integer)
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = CompanyManager.Connection.CreateCommand
                command.CommandType = CommandType.Text
                command.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[sv].[ServiceItemMeterExpanded]", "ServiceItemId")

                command.Parameters.AddWithValue("@Id", ServiceItemId)
                Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                    While dr.Read
                        Me.Add(ServiceItemMeter.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The base save is given the owning ServiceItem's Id, so params(0) must be that ServiceItem;
    ''' any other first argument fails the cast.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray params() As Object)
        MyBase.Child_Update(CType(params(0), ServiceItem).Id)
    End Sub
#End Region

End Class
End Namespace
