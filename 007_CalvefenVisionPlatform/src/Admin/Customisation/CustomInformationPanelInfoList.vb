Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Admin.Customisation

  ''' <summary>
  ''' A list of lookups to be used as a menu.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CustomInformationPanelInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomInformationPanelInfoList, CustomInformationPanelInfo)

#Region " Business Methods "

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Only the filtered fetch is reached by this factory: active panels of one object type, sorted
    ''' by description.
    ''' </summary>
    Public Shared Function GetList(type As Core.Enumerations.ObjectType) As CustomInformationPanelInfoList

      Return DataPortal.Fetch(Of CustomInformationPanelInfoList)(New SingleCriteria(Of CustomInformationPanelInfoList, Core.Enumerations.ObjectType)(type))

    End Function

    ''' <summary>
    ''' Private constructor, so lists are only created through GetList and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Retrieves the list from the database
    ''' </summary>
    Private Sub DataPortal_Fetch()

      ' Read-only lists reject Add, so the flag is lifted while rows load and restored at the end.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand
          cm.CommandType = CommandType.Text
          ' Unfiltered query that returns every row, inactive ones included, with no ORDER BY, so
          ' the order is whatever the server returns.
          cm.CommandText = String.Format("SELECT {0}, {1}, 
                                     {2},{3}, {4}
                                FROM {5}",
                          "CustomDataLookupId",
                          "ObjectTypeId",
                          "Description",
                          "IsActive",
                          "IsSystem",
                          "[admin].[CustomDataLookup]")


          Using dr = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            With dr

              While .Read
                Me.Add(CustomInformationPanelInfo.GetObject(dr))
              End While
            End With
          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub

    ''' <summary>
    ''' Retrieves the list from the database
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomInformationPanelInfoList, Core.Enumerations.ObjectType))

      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand
          cm.CommandType = CommandType.Text
          ' The placeholders are out of numeric order: {8} selects IsSystem, {4} is the table, {5}
          ' and {6} filter on ObjectTypeId and IsActive, and {7} sorts by Description; every
          ' column CustomInformationPanelInfo reads must stay in the select list.
          cm.CommandText = String.Format("SELECT {0}, {1}, 
                                     {2},{3}, {8}
                                FROM {4} 
                               WHERE {5} = @ObjectTypeId 
                                 AND {6} = 1 
                            ORDER BY {7} ASC",
                          "CustomDataLookupId",
                          "ObjectTypeId",
                          "Description",
                          "IsActive",
                          "[admin].[CustomDataLookup]",
                         "ObjectTypeId",
                         "IsActive",
                         "Description",
                          "IsSystem")
          ' The enum is sent as its integer, which matches the numeric ObjectTypeId column.
          cm.Parameters.AddWithValue("@ObjectTypeId", Convert.ToInt32(criteria.Value))
          Using dr = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)

            While dr.Read
              ' One read-only item is built per row while the reader sits on it.
              Me.Add(CustomInformationPanelInfo.GetObject(dr))
            End While

          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      ' Events resume only after the list is complete, so bound controls refresh once.
      Me.RaiseListChangedEvents = True

    End Sub

#End Region


  End Class

End Namespace
