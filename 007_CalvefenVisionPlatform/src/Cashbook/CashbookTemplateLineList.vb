' Holds the lines of a cashbook template, either directly under a CashbookTemplate or, as a split
' list, under a split line. IsSplitList decides how the parent is cast. New lines get a subclass
' chosen by licence rights and the previous line's type. Changing a line's AccountType replaces
' that item with a new instance of the matching subclass, copied from the old one. Inserting or
' removing lines marks the other lines dirty so their rules run again. Fetching maps each data row
' to a subclass by which id column is positive.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Cashbook.Transaction

Namespace Cashbook

  <Serializable()> _
  Public NotInheritable Class CashbookTemplateLineList

    Inherits Core.CalvefenBusinessListBase(Of CashbookTemplateLineList, CashbookTemplateLine)
    Implements ICashbookLineList

#Region " Properties "

    ''' <summary>
    ''' This is set only by Child_Create and Child_Fetch, so it stays fixed for the life of the
    ''' list.
    ''' </summary>
    Private _IsSplitList As Boolean

    Public ReadOnly Property IsSplitList As Boolean Implements ICashbookLineList.IsSplitList
      Get
        Return Me._IsSplitList
      End Get
    End Property

    ''' <summary>
    ''' A split list reaches the template through its split line's RootParent. Splits cannot nest,
    ''' so one hop is enough.
    ''' </summary>
    Public ReadOnly Property RootParent As CashbookTemplate
      Get
        If IsSplitList Then
          Return DirectCast(MyBase.Parent, CashbookTemplateLineSplit).RootParent
        Else
          Return DirectCast(MyBase.Parent, CashbookTemplate)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Top-level lists have no owning line and return Nothing.
    ''' </summary>
    Public ReadOnly Property ParentLine As CashbookTemplateLine
      Get
        If IsSplitList Then
          Return DirectCast(MyBase.Parent, CashbookTemplateLine)
        Else
          Return Nothing
        End If
      End Get
    End Property

#End Region

#Region " Collection Overrides "

    ''' <summary>
    ''' Removal dirties every remaining clean line so their banking rules and listeners run again.
    ''' </summary>
    Protected Overrides Sub RemoveItem(index As Integer)
      MyBase.RemoveItem(index)
      'All other objects need to be dirty to run banking rules - or listeners like payee payment method
      Me.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As CashbookTemplateLine)
      MyBase.InsertItem(index, item)
      ' Only inserts made while events are raised dirty the other lines. Fetches and the type swap
      ' in OnListChanged turn events off, so lines loaded from the database stay clean.
      If Me.RaiseListChangedEvents Then
        'All other objects need to be dirty to run banking rules - or listeners like payee payment method
        Me.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
      End If
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Setting AccountType can make OnListChanged replace the new item with a different subclass at
    ''' the same index. That is why the last item is returned rather than the object AddNew created.
    ''' </summary>
    Public Function AddNew(type As Core.Enumerations.CashbookTransactionLineType) As CashbookTemplateLine
      MyBase.AddNew.AccountType = type
      Return MyBase.Item(MyBase.Count - 1)
    End Function

    Protected Overrides Function AddNewCore() As Object
      'Set the default
      Dim line As CashbookTemplateLine = Nothing
      ' In an empty list, the first line is a debtor line if debtor maintenance is licensed,
      ' otherwise a creditor line, otherwise GL.
      If MyBase.Count = 0 Then
        'No parent use main settings & Defaults

        If Licensing.LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
          line = CashbookTemplateLineDR.NewObject()
        ElseIf Licensing.LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
          line = CashbookTemplateLineCR.NewObject()
        Else
          line = CashbookTemplateLineGL.NewObject()
        End If
      Else
        ' Later lines copy the previous line's type. After a split line the choice falls back to
        ' the licence order, and a job line is created from the last line.
        Select Case Me.Item(Me.Count - 1).AccountType
          Case Core.Enumerations.CashbookTransactionLineType.GL
            line = CashbookTemplateLineGL.NewObject()
          Case Core.Enumerations.CashbookTransactionLineType.SPLIT
            If Licensing.LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
              line = CashbookTemplateLineDR.NewObject()
            ElseIf Licensing.LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
              line = CashbookTemplateLineCR.NewObject()
            Else
              line = CashbookTemplateLineGL.NewObject()
            End If
          Case Core.Enumerations.CashbookTransactionLineType.DR
            line = CashbookTemplateLineDR.NewObject()
          Case Core.Enumerations.CashbookTransactionLineType.CR
            line = CashbookTemplateLineCR.NewObject()
          Case Core.Enumerations.CashbookTransactionLineType.JC
            line = CashbookTemplateLineJC.NewObject(Me.Last())
        End Select
      End If

      'We add it here so the the cl.count is +1 and we can access properties without error
      MyBase.Add(line)

      'We need to link it to the parent before setting the default
      line.RunLineValidationRefreshRules()
      Return line
    End Function

    ''' <summary>
    ''' Events are turned off during the swap so that RemoveAt and InsertItem do not re-enter this
    ''' handler. The new subclass is chosen from the item's new AccountType. For example, a GL line
    ''' switched to DR is removed and replaced at the same index by a debtor line built from it.
    ''' </summary>
    Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
      MyBase.OnListChanged(e)

      'this code is to detect
      '1) ListChangedType is ItemChanged
      '2) PropertyDescriptor is AccountType

      If e.ListChangedType = ListChangedType.ItemChanged _
                AndAlso Not e.PropertyDescriptor Is Nothing _
                AndAlso e.PropertyDescriptor.Name = "AccountType" Then

        Dim updateLine As CashbookTemplateLine = Nothing
        Me.RaiseListChangedEvents = False

        'Storage object for the item we are switching out
        Dim originalItem = Me.Item(e.NewIndex)

        Select Case Me.Item(e.NewIndex).AccountType
          Case Core.Enumerations.CashbookTransactionLineType.GL
            Me.RemoveAt(e.NewIndex)
            updateLine = CashbookTemplateLineGL.NewObject(originalItem)
          Case Core.Enumerations.CashbookTransactionLineType.DR
            Me.RemoveAt(e.NewIndex)
            updateLine = CashbookTemplateLineDR.NewObject(originalItem)
          Case Core.Enumerations.CashbookTransactionLineType.CR
            Me.RemoveAt(e.NewIndex)
            updateLine = CashbookTemplateLineCR.NewObject(originalItem)
          Case Core.Enumerations.CashbookTransactionLineType.JC
            Me.RemoveAt(e.NewIndex)
            updateLine = CashbookTemplateLineJC.NewObject(originalItem)
          Case Core.Enumerations.CashbookTransactionLineType.SPLIT
            ' A split line cannot nest inside a split list. Events are restored before throwing,
            ' and the original item is left in place.
            If Me.IsSplitList Then
              Me.RaiseListChangedEvents = True
              Throw New InvalidOperationException("Unable to create cashbook split line in a split line.")
            End If
            Me.RemoveAt(e.NewIndex)
            updateLine = CashbookTemplateLineSplit.NewObject(originalItem)
        End Select

        Me.InsertItem(e.NewIndex, updateLine)

        'We need to link it to the parent before setting the default
        updateLine.RunLineValidationRefreshRules()
        Me.RaiseListChangedEvents = True
      End If
    End Sub

    Private Sub New()
      ' Require use of factory methods
    End Sub

    Friend Shared Function NewList() As CashbookTemplateLineList
      Return DataPortal.CreateChild(Of CashbookTemplateLineList)(False)
    End Function

    Friend Shared Function NewSplitList() As CashbookTemplateLineList
      Return DataPortal.CreateChild(Of CashbookTemplateLineList)(True)
    End Function

    Friend Shared Function GetList(edr As Core.Data.ExtendedSafeDataReader) As CashbookTemplateLineList
      Return DataPortal.FetchChild(Of CashbookTemplateLineList)(edr)
    End Function

    Friend Shared Function GetSplitList(id As Integer) As CashbookTemplateLineList
      Return DataPortal.FetchChild(Of CashbookTemplateLineList)(id)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Begin New list
    ''' </summary>
    Private Overloads Sub Child_Create(createAsSplit As Boolean)
      ' A new split list always starts with one debtor line.
      _IsSplitList = createAsSplit
      If createAsSplit Then
        MyBase.Add(CashbookTemplateLineDR.NewObject)
      End If
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Builds a top-level list. The first positive value among AccountId, CustomerId, SupplierId
    ''' and JobId picks the subclass; a row with CustomerId 12 and AccountId 0 becomes a debtor
    ''' line. A row with none of these and SplitLineId 0 becomes a split line. Other rows are
    ''' skipped.
    ''' </summary>
    Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
      Me.RaiseListChangedEvents = False
      _IsSplitList = False

      With edr
        Do While .Read()
          If .GetInteger("AccountId") > 0 Then
            MyBase.Add(CashbookTemplateLineGL.GetObject(edr))
          ElseIf .GetInteger("CustomerId") > 0 Then
            MyBase.Add(CashbookTemplateLineDR.GetObject(edr))
          ElseIf .GetInteger("SupplierId") > 0 Then
            MyBase.Add(CashbookTemplateLineCR.GetObject(edr))
          ElseIf .GetInteger("JobId") > 0 Then
            MyBase.Add(CashbookTemplateLineJC.GetObject(edr))
          ElseIf .GetInteger("SplitLineId") = 0 Then
            MyBase.Add(CashbookTemplateLineSplit.GetObject(edr))
          End If
        Loop
      End With
      Me.RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Loads the lines of one split line through a stored procedure. Split lines cannot nest, so a
    ''' row that matches no line type throws instead of becoming a split line.
    ''' </summary>
    Private Overloads Sub Child_Fetch(id As Integer)
      Me.RaiseListChangedEvents = False
      _IsSplitList = True

      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[cb].[getCashbookTemplateSplitLine]"
            .Parameters.AddWithValue("@SplitLineId", id)

            Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
              With edr
                Do While .Read()
                  If .GetInteger("AccountId") > 0 Then
                    MyBase.Add(CashbookTemplateLineGL.GetObject(edr))
                  ElseIf .GetInteger("CustomerId") > 0 Then
                    MyBase.Add(CashbookTemplateLineDR.GetObject(edr))
                  ElseIf .GetInteger("SupplierId") > 0 Then
                    MyBase.Add(CashbookTemplateLineCR.GetObject(edr))
                  ElseIf .GetInteger("JobId") > 0 Then
                    MyBase.Add(CashbookTemplateLineJC.GetObject(edr))
                  Else
                    Throw New InvalidOperationException("Unable to create cashbook line, unknown type.")
                  End If
                Loop
              End With
            End Using
          End With
        End Using
      End Using
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
