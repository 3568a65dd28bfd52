Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service

    ''' <summary>
    ''' List object for the MeterChargeBreaks. 
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterChargeBreakList
        Inherits CalvefenBusinessListBase(Of MeterChargeBreakList, MeterChargeBreak)

#Region " Properties "

        ''' <summary>
        ''' Gets the parent meter for the charge breaks in this object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property RootParent() As Meter
            Get
                ' Returns Nothing when the list has no parent or its parent is not a Meter, so
                ' callers must check the result before using it.
                Return TryCast(Me.Parent, Meter)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Override to enable the adding of a valid object to the List
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function AddNewCore() As Object
            ' Binding code that calls AddNew gets a charge break built through its factory rather
            ' than a bare instance. The same object is added to the list and then returned.
            Dim mcb As MeterChargeBreak = MeterChargeBreak.NewObject()
            Me.Add(mcb)
            Return mcb
        End Function

        ''' <summary>
        ''' Inserts a charge break into the list
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As MeterChargeBreak)
            MyBase.InsertItem(index, item)
        End Sub

#End Region

#Region " Constructors / Factory Methods "

        ''' <summary>
        ''' Assert factory use only for this object (also private constructor)
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Factory method to create and load an existing (or empty list of charge breaks) for a meter
        ''' </summary>
        ''' <param name="MeterId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetList(ByVal MeterId As Integer) As MeterChargeBreakList
            ' The list is a child object, so it is fetched through the child data portal. The
            ' single-element array routes the call to Child_Fetch(Integer).
            Return DataPortal.FetchChild(Of MeterChargeBreakList)(New Object() {MeterId})
        End Function

        ''' <summary>
        ''' Factory method to create a new empty list of charge breaks
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function NewList() As MeterChargeBreakList
            ' Creates an empty list marked as a new child, with no database call in this class.
            Return DataPortal.CreateChild(Of MeterChargeBreakList)()
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load a List based on a Meter ID
        ''' </summary>
        ''' <param name="MeterId"></param>
        ''' <remarks></remarks>
        Private Overloads Sub Child_Fetch(ByVal MeterId As Integer)
            'this is called when the charge breaks have not been loaded already and we want them in the collection
            'this could be an empty collection but that's what happens here by default.

            Using pmg = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' Only the meter id is passed as a parameter. The table and column names are fixed
                ' text joined into the query.
                Using cmd As SqlClient.SqlCommand = pmg.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Rows come back ordered by SortOrder, so the list order matches the stored
                    ' order of the breaks.
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                    "                              FROM {0} " & vbCrLf & _
                                                    "                              WHERE {1} = @Id " & vbCrLf & _
                                                    "                              ORDER BY {2} ASC", _
                                                    "[sv].[MeterChargeBreak]", _
                                                    "MeterId", _
                                                    "SortOrder")

                    cmd.Parameters.AddWithValue("@Id", MeterId)

                    Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            ' A meter with no rows leaves the list empty rather than Nothing.
                            Me.Add(MeterChargeBreak.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
