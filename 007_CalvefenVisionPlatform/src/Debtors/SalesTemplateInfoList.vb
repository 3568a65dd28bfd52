' Loads sales templates into a read-only list, optionally narrowed to one customer, through the
' CSLA data portal. Each factory overload starts an asynchronous fetch with one integer criterion.
' The portal then runs DataPortal_Fetch, which queries the template and customer tables, turns
' each row into a SalesTemplateInfo, and locks the list again.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Debtors
Imports Csla

Namespace Debtors
    ''' <summary>
    '''     A readonly collection of SalesTemplateInfo objects
    ''' </summary>
    <Serializable()> _
    Public Class SalesTemplateInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesTemplateInfoList, SalesTemplateInfo)

        ''' <summary>
        ''' Private, so instances come only from the data portal fetch started by the factory
        ''' methods.
        ''' </summary>
        Private Sub New()
        End Sub

        #Region " Factory "
        ''' <summary>
        ''' Provides an asynchronous callback to a List of SalesTemplateInfo objects
        ''' </summary>
        ''' <param name="customerId">the customerid - if 0 then all customers and templates will be retrieved</param>
        ''' <param name="callback">the asynchronous callback.</param>
        Public Overloads Shared Sub GetListAsync(customerId As Integer, callback As EventHandler(Of DataPortalResult(Of SalesTemplateInfoList)))
            DataPortal.BeginFetch(Of SalesTemplateInfoList)(New SingleCriteria(Of SalesTemplateInfoList, Integer)(customerId), callback)
        End Sub
        ''' <summary>
        ''' Provides an asynchronous callback to a List of SalesTemplateInfo objects
        ''' </summary>        
        ''' <param name="callback">the asynchronous callback.</param>
        Public Overloads Shared Sub GetListAsync(callback As EventHandler(Of DataPortalResult(Of SalesTemplateInfoList)))
            ' Nothing converts to Integer 0, so this overload matches the query's @CustomerId = 0
            ' branch and returns every template.
            DataPortal.BeginFetch(Of SalesTemplateInfoList)(New SingleCriteria(Of SalesTemplateInfoList, Integer)(Nothing), callback)
        End Sub
        #End Region

        #Region " Data Access "
        ''' <summary>
        ''' Retrieves a list of matching items
        ''' </summary>
        ''' <param name="criteria">the fetch criteria.</param>
        Private Shadows Sub DataPortal_Fetch(criteria As SingleCriteria(Of SalesTemplateInfoList, Integer))

            ' The list must be unlocked and change events muted while rows are added; both are
            ' restored after the reader is drained.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using connection = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    ' With @CustomerId = 0 every template is returned, active or not. With 5, only
                    ' active templates whose CustomerId is 5 or NULL are returned. The left join
                    ' keeps templates without a customer, and for those the Customer column is
                    ' NULL; otherwise it reads "Code (Name)".
                    command.CommandText = String.Format("SELECT ST.{0},ST.{1},ST.{2},ST.{9},ST.{10},C.{6},C.{7},C.{8}, CASE WHEN C.{6} IS NULL THEN NULL ELSE {7} + ' (' + {8} +')' END AS Customer FROM {4} ST LEFT OUTER JOIN {5} C ON C.{6} = ST.{3} WHERE @CustomerId = 0 OR ((ST.{3} IS NULL OR ST.{3} = @CustomerId) AND ST.{9} = 1) ", _
                    "SalesTemplateId", _
                    "SalesTemplateNumber", _
                    "Reference", _
                    "CustomerId", _
                    "[dr].[SalesTemplate]", _
                    "[dr].[Customer]", _
                    "CustomerId", _
                    "Code", _
                    "Name", _
                    "IsActive", _
                    "Description")
                    ' The customer id is bound as a parameter rather than formatted into the SQL
                    ' text.
                    command.Parameters.AddWithValue("@CustomerId", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        Do While dr.Read
                            Me.Add(SalesTemplateInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' Restored in reverse order, so the list is locked again only after events are back
            ' on.
            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub
        #End Region

    End Class
End Namespace
