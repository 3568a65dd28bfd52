' Loads every row returned by the periodic bill stored procedure into a read-only list, one
' PeriodicBillInfo per row.
Imports Calvefen.Vision.Platform.Core

Namespace Debtors

  <Serializable()>
  Public NotInheritable Class PeriodicBillInfoList

    Inherits CalvefenReadOnlyListBase(Of PeriodicBillInfoList, PeriodicBillInfo)

#Region " Constructors "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "
    Private Sub DataPortal_Fetch()

      ' The list is unlocked and change notifications are muted while rows are added. Both are
      ' restored once loading ends.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[getPeriodicBillInfo]"

          Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              ' The reader is already advanced by Read, and GetObject consumes only that current
              ' row.
              Me.Add(PeriodicBillInfo.GetObject(edr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub


#End Region


  End Class

End Namespace
