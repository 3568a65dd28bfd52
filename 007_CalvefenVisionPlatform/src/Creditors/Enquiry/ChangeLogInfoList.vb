' Supplier change log list that reuses the common change log list and only supplies Supplier as
' the log type for the base to use.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry

    Public Class ChangeLogInfoList
        Inherits Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)

        Protected Overrides ReadOnly Property LogType As ChangeLogTypes
            Get
                Return ChangeLogTypes.Supplier
            End Get
        End Property

    End Class

End Namespace
