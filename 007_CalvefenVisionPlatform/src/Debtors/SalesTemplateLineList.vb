' Keeps the ordered lines of a sales template, where each line is an object of the class matching
' its SalesLineType. New lines come from AddNewCore, which picks the class and takes header values
' from the parent template; OnListChanged then applies header or customer defaults to added lines
' and swaps a line for a new object when its AccountType changes. RemoveItem and InsertItem mark
' the lines from the changed position onward as dirty. All defaults come from RootParent, so the
' list must be the child of a SalesTemplate.
Option Strict On
Option Explicit On
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Licensing

Namespace Debtors

    <Serializable()> _
    Public Class SalesTemplateLineList
        Inherits CalvefenBusinessListBase(Of SalesTemplateLineList, SalesTemplateLine)

        ''' <summary>
        ''' Flag items after the deleted item for recalculation
        ''' </summary>
        ''' <param name="index"></param>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            ' After the base removal, the items that followed the deleted one have shifted down to
            ' start at index, so this loop visits exactly those; lines already dirty are left
            ' alone. Removing index 2 of 5 lines marks the lines now at 2 and 3. This runs even
            ' while RaiseListChangedEvents is False.
            For i As Integer = index To Count - 1
                If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
            Next
        End Sub

        ''' <summary>
        ''' Thows new line and all after it into recalc state
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="item"></param>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SalesTemplateLine)
            MyBase.InsertItem(index, item)
            ' Skipped while RaiseListChangedEvents is False, so lines added during Child_Fetch or
            ' during the AccountType swap in OnListChanged are not marked dirty here.
            If RaiseListChangedEvents Then
                For i As Integer = index To Count - 1
                    If Not Me(i).IsDirty Then Me(i).MarkAsDirty()
                Next
            End If
        End Sub

        Public Overloads Function AddNew(ByVal type As SalesLineType) As SalesTemplateLine
            ' Setting AccountType on the new line can raise an ItemChanged that OnListChanged
            ' answers by replacing the line at that position, so the result is read back by index
            ' instead of returning the object AddNew produced.
            AddNew().AccountType = type
            Return Me(Count - 1)
        End Function

        Protected Overrides Function AddNewCore() As Object
            Dim line As SalesTemplateLine
            ' An empty list starts with an IC line when the license grants inventory ledger
            ' maintenance, otherwise a GL line. Later lines copy the type of the last line, so
            ' after a JC line the next is a JC line, and an unmatched type falls back to IC.
            If Count = 0 Then
                If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    line = ICSalesTemplateLine.NewObject()
                Else
                    line = GLSalesTemplateLine.NewObject()
                End If
            Else
                Select Case Me(Count - 1).AccountType
                    Case SalesLineType.GL
                        line = GLSalesTemplateLine.NewObject()
                    Case SalesLineType.IC
                        line = ICSalesTemplateLine.NewObject()
                    Case SalesLineType.JC
                        line = JCSalesTemplateLine.NewObject()
                    Case SalesLineType.IR
                        line = IRSalesTemplateLine.NewObject()
                    Case SalesLineType.SP
                        line = SPSalesTemplateLine.NewObject()
                    Case Else
                        line = ICSalesTemplateLine.NewObject()
                End Select
            End If
            ' Header values are set before Add so they are in place when Add raises ItemAdded and
            ' OnListChanged copies its defaults; the validation refresh runs last, after both have
            ' set values.
            RootParent.UpdateNewLineValues(line)
            Add(line)
            line.RunLineValidationRefreshRules()
            Return line
        End Function

        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            MyBase.OnListChanged(e)

            'Set defaults 
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                ' Analysis Code
                If RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                ElseIf RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).AnalysisCode = RootParent.CustomerDetails.AnalysisCode
                    End If
                End If
                ' Sales Representative
                If RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative
                ElseIf RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then
                    If Me(e.NewIndex).Account = 0 Then
                        Me(e.NewIndex).SalesRepresentative = RootParent.CustomerDetails.SalesRepresentative
                    End If
                End If
                ' Project
                If RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                    Me(e.NewIndex).Project = RootParent.Project
                End If
            End If

            ' A change of AccountType replaces the line with a new object of the matching class,
            ' built from the old line. Events are off so the RemoveAt and InsertItem pair neither
            ' re-enters this handler nor marks lines through InsertItem, while RemoveItem still
            ' marks the lines after it.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged _
              AndAlso Not e.PropertyDescriptor Is Nothing _
              AndAlso e.PropertyDescriptor.Name = "AccountType" Then
                RaiseListChangedEvents = False
                Dim info As SalesTemplateLine
                ' Copy values over for new item
                info = Me(e.NewIndex)
                Select Case Me(e.NewIndex).AccountType()
                    Case SalesLineType.GL
                        Me.RemoveAt(e.NewIndex)
                        InsertItem(e.NewIndex, GLSalesTemplateLine.NewObject(info))
                    Case SalesLineType.IC
                        Me.RemoveAt(e.NewIndex)
                        InsertItem(e.NewIndex, ICSalesTemplateLine.NewObject(info))
                        ' The cast holds because an ICSalesTemplateLine was just inserted at this
                        ' index.
                        DirectCast(Me(e.NewIndex), ICSalesTemplateLine).RefreshCharge()
                    Case SalesLineType.JC
                        Me.RemoveAt(e.NewIndex)
                        InsertItem(e.NewIndex, JCSalesTemplateLine.NewObject(info))
                    Case SalesLineType.IR
                        Me.RemoveAt(e.NewIndex)
                        InsertItem(e.NewIndex, IRSalesTemplateLine.NewObject(info))
                    Case SalesLineType.SP
                        Me.RemoveAt(e.NewIndex)
                        InsertItem(e.NewIndex, SPSalesTemplateLine.NewObject(info))
                End Select

                ' Runs for every AccountType change, including a type with no matching case, where
                ' the original line stays in place but still gets the header discount and the
                ' validation refresh.
                Me(e.NewIndex).DiscountPercentage = RootParent.DiscountPercentage
                Me(e.NewIndex).RunLineValidationRefreshRules()
                RaiseListChangedEvents = True
            End If
        End Sub

#Region " Factory Methods"

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewList() As SalesTemplateLineList

            Return DataPortal.CreateChild(Of SalesTemplateLineList)()

        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, _
                ByVal currencyDetails As CurrencyDetailInfo) As SalesTemplateLineList

            Return DataPortal.FetchChild(Of SalesTemplateLineList)(edr, currencyDetails)

        End Function
        ''' <summary>
        ''' Reads every remaining row of the reader, choosing the line class from SalesLineTypeId; a
        ''' row with any other type value is skipped. Events stay off for the whole load, so loaded
        ''' lines are not marked dirty and ItemAdded defaults are not written over stored values.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
            ByVal currencyDetails As CurrencyDetailInfo)

            RaiseListChangedEvents = False

            With edr
                Do While .Read
                    Select Case .GetEnum(Of SalesLineType)("SalesLineTypeId")
                        Case SalesLineType.GL
                            Add(GLSalesTemplateLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IC
                            Add(ICSalesTemplateLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.IR
                            Add(IRSalesTemplateLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.JC
                            Add(JCSalesTemplateLine.GetObject(edr, currencyDetails))
                        Case SalesLineType.SP
                            Add(SPSalesTemplateLine.GetObject(edr, currencyDetails))
                    End Select
                Loop
            End With

            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Parent Override "

        ''' <summary>
        ''' Every header and customer default used by this list comes through this cast.
        ''' </summary>
        Public ReadOnly Property RootParent() As SalesTemplate
            Get
                Return DirectCast(Parent, SalesTemplate)
            End Get
        End Property

#End Region

    End Class
End Namespace
