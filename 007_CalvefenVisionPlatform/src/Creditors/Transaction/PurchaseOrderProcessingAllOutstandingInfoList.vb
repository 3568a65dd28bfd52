' Read-only list of purchase order processing entries loaded through the CSLA data portal. Its
' fetch hands all loading to the shared base-class Fetch, with each of the three flags set to
' False.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Creditors.Transaction

    <Serializable()>
    Public NotInheritable Class PurchaseOrderProcessingAllOutstandingInfoList
        Inherits PurchaseOrderProcessingInfoListBase(Of PurchaseOrderProcessingAllOutstandingInfoList)


#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances are created only through the data portal, which
        ''' then runs DataPortal_Fetch.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()

            Fetch(False, False, False)

        End Sub

#End Region

    End Class

End Namespace
