Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Job-costing version of the generic change log list; it inherits everything except the log
    ''' type it reports.
    ''' </summary>
    Public Class ChangeLogInfoList
        Inherits Platform.Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)


#Region " Factory Methods "

        Public Sub New()
            'Required by CSLA
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Gives the same value for every instance, so this list always identifies its entries as
        ''' Job change logs.
        ''' </summary>
        Protected Overrides ReadOnly Property LogType() As ChangeLogTypes
            Get
                Return ChangeLogTypes.Job
            End Get
        End Property

#End Region

    End Class

End Namespace
