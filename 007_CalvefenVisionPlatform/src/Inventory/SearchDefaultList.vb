Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace Inventory

    ''' <summary>
    ''' Use to Get a List Of SearchDefault Objects
    ''' </summary>
    ''' <remarks>
    ''' *** MUST *** BE a normal BusinessListBase object, when used as a child of a parent business object, you should not update an InfoList, Use CalvefenBusinessBase for objects you intended to update
    ''' </remarks>
    <Serializable()>
    Public Class SearchDefaultList
        Inherits CalvefenBusinessListBase(Of SearchDefaultList, SearchDefault)

#Region " Factory Methods "

        ''' <summary>
        ''' Supports DataPortal
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region


#Region " Data Access "

        Public Shared Function GetList() As SearchDefaultList

            Return DataPortal.FetchChild(Of SearchDefaultList)()

        End Function

        ''' <summary>
        ''' Forced change from data portal to private child fetch. 
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Child_Fetch()
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1} ASC", "[ic].[SearchDefault]", "Priority")

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            Add(SearchDefault.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

#End Region


    End Class
End Namespace
