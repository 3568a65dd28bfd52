' Holds the list's private parameterless constructor, so instances come only from the data portal
' fetch behind GetList.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    Partial Public Class StockTransferLineInfoList

#Region " Business Methods "

#End Region

#Region " Data Access & Factory Methods "

        Private Sub New()
        End Sub

#End Region

    End Class

End Namespace
