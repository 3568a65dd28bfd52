' Loads the products shown by the standard cost wizard. A stored procedure is called with group
' and sort code filters plus flags for inactive and non-diminishing products, and each returned
' row becomes a StandardCostWizardProduct child. The list is created only through the Friend
' GetList, which goes through DataPortal.FetchChild to Child_Fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory

<Serializable()> _
Public Class StandardCostWizardProductList
    Inherits CalvefenBusinessListBase(Of StandardCostWizardProductList, StandardCostWizardProduct)


#Region " Business Methods "

#End Region

#Region " CSLA Framework Usage "

#Region " Factory Methods "

    Private Sub New()
        'require use of factory methods 
    End Sub

    Friend Shared Function GetList(Group As String, SortCode As String, IncludeInactive As Boolean, IncludeNonDiminishing As Boolean) As StandardCostWizardProductList
        Return DataPortal.FetchChild(Of StandardCostWizardProductList)(Group, SortCode, IncludeInactive, IncludeNonDiminishing)
    End Function

    ''' <summary>
    ''' The cast uses CType, so it throws if the list sits under a parent of any other type, and it
    ''' returns Nothing when there is no parent.
    ''' </summary>
    Friend ReadOnly Property RootParent As StandardCostWizard
        Get
            Return CType(Parent, StandardCostWizard)
        End Get
    End Property

    Private Sub Child_Fetch(Group As String, SortCode As String, IncludeInactive As Boolean, IncludeNonDiminishing As Boolean)
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[ic].[getStandardCostWizardProductInfo]"

                ' Group and SortCode go in through AddTableParameter, unlike the two Boolean
                ' flags, which are plain values.
                cm.Parameters.AddTableParameter("@Group", Group)
                cm.Parameters.AddTableParameter("@SortCode", SortCode)
                cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                cm.Parameters.AddWithValue("@IncludeNonDiminishing", IncludeNonDiminishing)

                Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While edr.Read
                        ' Items are added in the order the procedure returns rows, and each one is
                        ' built from the reader at its current position.
                        Add(StandardCostWizardProduct.GetObject(edr))
                    End While

                End Using

            End Using
        End Using
    End Sub

#End Region

#End Region

#Region " Internals "

#End Region


End Class

End Namespace
