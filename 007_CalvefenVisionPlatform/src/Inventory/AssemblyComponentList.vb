' Holds the component lines of an assembly and loads them from the database, either by assembly id
' or by product id. When a product id is given, the lines come from that product's current,
' manufacturable assembly. Inserting or removing a line marks the affected components dirty while
' list-change events are suppressed. A newly created list starts with one blank component. Adding
' new items is allowed only when the list has no parent or its parent is an Assembly.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()>
    Public Class AssemblyComponentList
        Inherits CalvefenBusinessListBase(Of AssemblyComponentList, AssemblyComponent)

        Public ReadOnly Property RootParent As Csla.Core.IParent
            Get
                Return Parent
            End Get
        End Property

        ''' <summary>
        ''' Gives the parent typed as an Assembly, or Nothing when there is no parent or the parent
        ''' is another kind of object.
        ''' </summary>
        Public ReadOnly Property LineParent As Assembly
            Get
                If Parent IsNot Nothing And TypeOf Parent Is Assembly Then
                    Return CType(Parent, Assembly)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' After the base removal, every remaining component that is not already dirty is marked
        ''' dirty. Events are switched off meanwhile, so the loop does not raise one list-changed
        ''' event per item.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            If Parent IsNot Nothing AndAlso TypeOf Parent Is Assembly Then
                RaiseListChangedEvents = False

                ToList().ForEach(Sub(obj) If Not (obj.IsDirty) Then obj.MarkAsDirty())

                RaiseListChangedEvents = True
            End If


        End Sub

        ''' <summary>
        ''' Marks dirty the components at or after the insert position. A component's LineNo is
        ''' compared as LineNo - 1, so inserting at index 2 marks items with LineNo 3 or higher.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As AssemblyComponent)
            MyBase.InsertItem(index, item)
            If Parent IsNot Nothing AndAlso TypeOf Parent Is Assembly Then
                ' Child_Fetch turns events off before adding rows, so loading from the database
                ' skips this marking and fetched components stay clean.
                If RaiseListChangedEvents Then
                    RaiseListChangedEvents = False

                    ToList.Where(Function(obj As AssemblyComponent) obj.LineNo - 1 >= index).ToList().ForEach(Sub(obj) If Not (obj.IsDirty) Then obj.MarkAsDirty())

                    RaiseListChangedEvents = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' With no parent or an Assembly parent, a new component is created and appended through
        ''' Add, which goes through InsertItem. Any other parent type makes the call throw.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If Parent Is Nothing OrElse TypeOf Parent Is Assembly Then
                Dim component As AssemblyComponent = AssemblyComponent.NewObject()
                Add(component)
                Return component
            Else
                Throw New InvalidOperationException("Cannot add to a sub assembly")
            End If
        End Function

        ''' <summary>
        ''' Asks each component in turn to refresh its own sub-assembly components.
        ''' </summary>
        Public Sub RefreshSubAssemblies()
            ToList.ForEach(Sub(obj)
                               obj.RefreshSubAssemblyComponents()
                           End Sub)
        End Sub

#Region " Constructors "

        Private Sub New()
        End Sub


#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As AssemblyComponentList
            ' Runs Child_Create, so the new list already contains one component added via AddNew.
            Return Csla.DataPortal.CreateChild(Of AssemblyComponentList)()
        End Function

        Friend Shared Function GetList(assemblyId As Integer) As AssemblyComponentList
            ' Passes zero as the product id, so Child_Fetch takes the assembly query.
            Return Csla.DataPortal.FetchChild(Of AssemblyComponentList)(assemblyId, 0)
        End Function

        Friend Shared Function GetListByProduct(productId As Integer) As AssemblyComponentList
            ' Passes zero as the assembly id, so Child_Fetch takes the product query.
            Return Csla.DataPortal.FetchChild(Of AssemblyComponentList)(0, productId)
        End Function

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()

            AddNew()
        End Sub

        Private Sub Child_Fetch(ByVal assemblyId As Integer, ByVal productId As Integer)

            ' If both ids are zero, nothing is queried and the list stays empty.
            If assemblyId <> 0 Or productId <> 0 Then
                RaiseListChangedEvents = False

                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand
                        With cmd
                            .CommandType = CommandType.Text

                            ' A nonzero assembly id takes precedence over the product id. Rows
                            ' come back in SortOrder, so list order follows the stored sort order.
                            If assemblyId <> 0 Then
                                .CommandText = String.Format("SELECT AC.* FROM {0} AC INNER JOIN {1} A ON A.AssemblyId = AC.{2} WHERE AC.{3} = @AssemblyId ORDER BY AC.{4} ASC ",
                                                        "[ic].[AssemblyComponent]", "[ic].[Assembly]", "AssemblyId", "AssemblyId", "SortOrder")

                                .Parameters.AddWithValue("@AssemblyId", assemblyId)
                                .Parameters.AddWithValue("@TrueValue", True)

                            ElseIf productId <> 0 Then
                                ' Restricts the rows to assemblies of the product flagged both
                                ' CurrentVersion and CanManufacture.
                                .CommandText = String.Format("SELECT AC.* FROM {0} AC INNER JOIN {1} A ON A.AssemblyId = AC.{2} AND A.{3} = @ProductId AND A.{4} = @TrueValue AND A.{5} = @TrueValue ORDER BY AC.{6} ASC ",
                                                             "[ic].[AssemblyComponent]", "[ic].[Assembly]", "AssemblyId", "ProductId", "CurrentVersion", "CanManufacture", "SortOrder")

                                .Parameters.AddWithValue("@ProductId", productId)
                                .Parameters.AddWithValue("@TrueValue", True)

                            End If
                            Using dr = New ExtendedSafeDataReader(.ExecuteReader)
                                While dr.Read
                                    Me.Add(AssemblyComponent.GetObject(dr))
                                End While
                            End Using
                        End With
                    End Using
                End Using
                RaiseListChangedEvents = True
            End If
        End Sub

#End Region

    End Class

End Namespace
