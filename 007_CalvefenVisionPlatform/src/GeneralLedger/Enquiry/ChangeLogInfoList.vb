' Specializes the shared change-log list so that its entries are read with the Account change-log
' type.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace GeneralLedger.Enquiry


    <Serializable()> _
    Public Class ChangeLogInfoList
        Inherits ChangeLogInfoList(Of ChangeLogInfoList)


        Protected Overrides ReadOnly Property LogType As ChangeLogTypes
            Get
                Return ChangeLogTypes.Account
            End Get
        End Property


    End Class
End Namespace
