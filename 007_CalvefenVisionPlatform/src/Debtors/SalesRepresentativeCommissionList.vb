' Holds the editable child list of commission targets for one sales representative. GetList
' creates a new list when the parent has no id yet, and loads existing rows by representative id
' otherwise. A created list starts with one blank commission. Data binding adds more rows through
' AddNewCore. When the parent is saved, Child_Update takes the SalesRepresentative passed in and
' forwards its Id to the base update; that value matches the parentId argument of the child
' insert, update and delete methods.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager

Namespace  Debtors

  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeCommissionList
    Inherits CalvefenBusinessListBase(Of SalesRepresentativeCommissionList, SalesRepresentativeCommission)

#Region " Business Methods "
    ''' <summary>
    ''' Runs when data binding adds a row; CreateChild gives the new item a provisional id through
    ''' its Child_Create.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
      Dim Info As SalesRepresentativeCommission = DataPortal.CreateChild(Of SalesRepresentativeCommission)()

      Add(Info)
      Return Info
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    '''   Gets a child <see cref="SalesRepresentativeCommissionList"/> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="SalesRepresentativeCommissionList">child object list</see>.</returns>
    Friend Shared Function GetList(ByVal parentId As Integer) As SalesRepresentativeCommissionList
      ' An id below 1 means an unsaved parent. For example, parentId 0 gives a new list with one
      ' blank commission, while parentId 42 loads that representative's stored rows.
      If parentId < 1 Then
        Return DataPortal.CreateChild(Of SalesRepresentativeCommissionList)()
      Else
        Return DataPortal.FetchChild(Of SalesRepresentativeCommissionList)(parentId)
      End If
    End Function

#End Region
    ''' <summary>
    ''' Returns how many commission rows the list currently holds, blank new rows included.
    ''' </summary>
    Friend Function GetSalesCommissionCount() As Integer
      Return Me.Count
    End Function
#Region " Data Access - Child "

    Private Sub Child_Create()
      MyBase.Child_Create()
      ' A new list always starts with one empty commission row.
      Add(SalesRepresentativeCommission.GetObject)

    End Sub

    Private Sub Child_Fetch(ByVal ParentId As Integer)
      Using Ctx = GetCompanyManager(ConnectionType.Platform)

        Using cmd = Ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' For ParentId 42 the text ends "WHERE SalesRepresentativeId = 42". The four columns
          ' must match what SalesRepresentativeCommission.Child_Fetch reads.
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {5} = {6}", "SalesRepresentativeCommissionId", "SalesRepresentativeId", "TargetAmount", "CommissionPercentage", "[dr].[SalesRepresentativeCommission]", "SalesRepresentativeId", ParentId)

          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While sdr.Read
              ' Each row becomes one child; the child reads the current record and does not
              ' advance the reader.
              Add(SalesRepresentativeCommission.GetObject(sdr))

            End While
          End Using
        End Using
      End Using
    End Sub

    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
      ' The first parameter must be the owning SalesRepresentative. Any other type throws
      ' InvalidCastException, and an empty array throws IndexOutOfRangeException.
      MyBase.Child_Update(CType(parameters(0), SalesRepresentative).Id)

    End Sub


#End Region

  End Class

End Namespace
