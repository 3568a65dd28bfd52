Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
    ''' <summary>
    ''' Lines of a purchase template, each a GL, IC or SP subclass. Changing a line's AccountType
    ''' replaces it with an object of the matching subclass.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseTemplateLineList
        Inherits CalvefenBusinessListBase(Of PurchaseTemplateLineList, PurchaseTemplateLine)

#Region "Business Methods"
        ''' <summary>
        ''' Removes an item from the list
        ''' </summary>
        ''' <param name="index">The index of the item to be removed</param>
        ''' <remarks>
        ''' Purpose: Mark the items after the removed one as dirty
        ''' </remarks>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            ' Lines from index on have shifted down one place, so each is marked dirty to be saved
            ' again.
            MyBase.RemoveItem(index)

            For i As Integer = index To Me.Count - 1
                If Me(i).IsDirty = False Then
                    Me(i).MarkAsDirty()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Inserts a new item at an index
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="item"></param>
        ''' <remarks>
        ''' Purpose: Mark the inserted item and the items after it as dirty
        ''' </remarks>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PurchaseTemplateLine)
            MyBase.InsertItem(index, item)

            ' Events are off during Child_Fetch and the AccountType swap, so those inserts are not
            ' marked dirty here; otherwise every loaded line would be dirty.
            If Me.RaiseListChangedEvents Then
                For i As Integer = index To Me.Count - 1
                    If Me(i).IsDirty = False Then
                        Me(i).MarkAsDirty()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        '''     Adds a new line at the end of the list, with the provided type of Purchase Line
        '''     Returns a reference to the new line object created
        ''' </summary>
        ''' <param name="type"></param>
        Public Function AddNew(ByVal type As PurchaseLineType) As PurchaseTemplateLine
            ' Setting AccountType raises ItemChanged and OnListChanged replaces the line, so
            ' newLine may be stale; the line now at the end of the list is returned instead.
            Dim newLine As PurchaseTemplateLine = MyBase.AddNew()
            newLine.AccountType = type
            Return Me(Me.Count - 1)
        End Function


        ''' <summary>
        ''' Overrides Csla's AddNewCore so we can decide what kind of object should be added to the collection
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim newLine As PurchaseTemplateLine
            ' The first line depends on the inventory licence; later lines copy the last line's
            ' type, and an unknown type falls back to IC.
            If Me.Count = 0 Then
                ' Purchase template lines default to inventory if you have module rights, gl otherwise
                If Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    newLine = ICPurchaseTemplateLine.NewObject()
                Else
                    newLine = GLPurchaseTemplateLine.NewObject()
                End If
            Else
                Select Case (Me(Me.Count - 1)).AccountType
                    Case PurchaseLineType.GL : newLine = GLPurchaseTemplateLine.NewObject()
                    Case PurchaseLineType.IC : newLine = ICPurchaseTemplateLine.NewObject()
                    Case PurchaseLineType.SP : newLine = SPPurchaseTemplateLine.NewObject()
                    Case Else
                        newLine = ICPurchaseTemplateLine.NewObject()
                End Select
            End If


            ' Header values are set before Add, because Add raises ItemAdded and OnListChanged may
            ' then overwrite the analysis code and project.
            RootParent.UpdateNewLineValues(newLine)
            Me.Add(newLine)
            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            MyBase.OnListChanged(e)


            If e.ListChangedType = ListChangedType.ItemAdded Then

                ' If analysis code by header maintain record here
                If RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                ElseIf RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    ' The supplier's analysis code is filled in only while no account (0) is set.
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).AnalysisCode = RootParent.SupplierDetails.AnalysisCode
                    End If
                End If

                ' Same for project by header
                If RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = RootParent.Project
                End If

            End If

            'was this a change to a property value?
            If e.ListChangedType = ListChangedType.ItemChanged Then
                'was the line type changed
                If Not e.PropertyDescriptor Is Nothing AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                    ' Events are off so RemoveAt and InsertItem do not re-enter this handler or
                    ' reapply the ItemAdded defaults. RemoveAt still marks the later lines dirty.
                    Me.RaiseListChangedEvents = False
                    Dim oldLine As PurchaseTemplateLine = Me(e.NewIndex)
                    ' This is already the new AccountType. Any other value leaves the line
                    ' unchanged, though the discount below is still reset.
                    Select Case (Me(e.NewIndex)).AccountType
                        Case PurchaseLineType.GL
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, GLPurchaseTemplateLine.NewObject(oldLine))
                        Case PurchaseLineType.IC
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, ICPurchaseTemplateLine.NewObject(oldLine))
                        Case PurchaseLineType.SP
                            Me.RemoveAt(e.NewIndex)
                            Me.InsertItem(e.NewIndex, SPPurchaseTemplateLine.NewObject(oldLine))
                    End Select
                    Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                    Me(e.NewIndex).RunLineValidationRefreshRules()

                    Me.RaiseListChangedEvents = True


                End If
            End If

        End Sub


        ''' <summary>
        ''' True only when a removed line had been saved before and had a non-zero quantity.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each child As PurchaseTemplateLine In Me.DeletedList
                If child.IsNew = False AndAlso child.Quantity <> 0 Then Return True
            Next
            Return False
        End Function


#Region " Data Access "

        ''' <summary>
        ''' Creates a new collection of PurchaseTemplateLineList objects.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods via child/root keywords.
        End Sub

        ''' <summary>
        ''' Factory method. Creates a new PurchaseTemplateLineList collection.
        ''' </summary>
        Friend Shared Function NewList() As PurchaseTemplateLineList
            Return DataPortal.CreateChild(Of PurchaseTemplateLineList)()
        End Function

        ''' <summary>
        ''' Factory method. Loads a PurchaseTemplateLineList collection.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As PurchaseTemplateLineList
            Return DataPortal.FetchChild(Of PurchaseTemplateLineList)(edr, currencyDetails)
        End Function

        ''' <summary>
        ''' Inner common fetch method to populate the collection with data from the data reader
        ''' </summary>
        ''' <param name="edr"></param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo)
            ' Turn off event raising until all records have been loaded.
            Me.RaiseListChangedEvents = False

            Dim dr As ExtendedSafeDataReader = edr
            Do While dr.Read
                Select Case dr.GetEnum(Of PurchaseLineType)("PurchaseLineTypeId")
                    Case PurchaseLineType.GL
                        Me.Add(GLPurchaseTemplateLine.GetObject(edr, currencyDetails))
                    Case PurchaseLineType.IC
                        Me.Add(ICPurchaseTemplateLine.GetObject(edr, currencyDetails))
                    Case PurchaseLineType.SP
                        Me.Add(SPPurchaseTemplateLine.GetObject(edr, currencyDetails))
                End Select
            Loop
            dr = Nothing
            ' Turn raising of list changed events back on.
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

#Region " Properties "

        ''' <summary>
        ''' AddNewCore and OnListChanged both need this, so the list must sit under a
        ''' PurchaseTemplate before lines are added.
        ''' </summary>
        Public Overloads ReadOnly Property RootParent() As PurchaseTemplate
            Get
                Return CType(MyBase.Parent, PurchaseTemplate)
            End Get
        End Property

#End Region


    End Class
End Namespace
