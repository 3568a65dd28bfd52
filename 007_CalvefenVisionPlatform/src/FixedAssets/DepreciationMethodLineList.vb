' Holds the ordered period lines of one DepreciationMethod, and the lines use that parent as their
' source of TotalUnits. GetList creates an empty list when the parent Id is below 1. Otherwise it
' loads that method's lines ordered by PeriodNumber, so each line's list position reproduces its
' stored period. On save, the parent DepreciationMethod passed in is reduced to its Id, which the
' base class passes on to each line's insert, update or delete.
Imports Csla

Namespace FixedAssets
    <Serializable()>
    Public NotInheritable Class DepreciationMethodLineList
        Inherits Core.CalvefenBusinessListBase(Of DepreciationMethodLineList, DepreciationMethodLine)

#Region " Properties "
        ''' <summary>
        ''' Returns Nothing when the list's parent is not a DepreciationMethod, which turns off
        ''' recalculation in every line.
        ''' </summary>
        Friend ReadOnly Property RootParent As DepreciationMethod
            Get
                Return TryCast(Me.Parent, DepreciationMethod)
            End Get
        End Property
#End Region

#Region " Collection Methods "

        Protected Overrides Function AddNewCore() As Object
            ' The new line receives its Id in Child_Create, and Add places it last, so its
            ' PeriodNumber equals the new item count.
            Dim newObject = DepreciationMethodLine.GetObject
            Me.Add(newObject)
            Return newObject
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As DepreciationMethodLine)
            MyBase.InsertItem(index, item)
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            MyBase.New()
        End Sub

        Friend Shared Function GetList(ByVal ParentId As Integer) As DepreciationMethodLineList
            ' Treats Ids below 1 as an unsaved method that has no stored lines.
            If ParentId < 1 Then
                Return DataPortal.CreateChild(Of DepreciationMethodLineList)()
            Else
                Return DataPortal.FetchChild(Of DepreciationMethodLineList)(ParentId)
            End If
        End Function

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal ParentId As Integer)
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Sorting by PeriodNumber ascending makes each loaded line's IndexOf-based
                    ' PeriodNumber agree with the value stored for it.
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id
                              ORDER BY {2} ASC", "[fa].[DepreciationMethodLine]",
                                                 "DepreciationMethodId",
                                                 "PeriodNumber")

                    cmd.Parameters.AddWithValue("@Id", ParentId)

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While dr.Read
                            Add(DepreciationMethodLine.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            ' Expects the parent DepreciationMethod as the first parameter and passes on only its
            ' Id; any other type makes the cast throw.
            MyBase.Child_Update(CType(parameters(0), DepreciationMethod).Id)
        End Sub

#End Region

    End Class

End Namespace
