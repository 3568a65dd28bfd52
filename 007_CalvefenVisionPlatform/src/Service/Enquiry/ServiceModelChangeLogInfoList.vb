Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

    ''' <summary>
    ''' Passes its own type as the base list's type argument, and being NotInheritable, no subclass
    ''' can override the log type set below.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelChangeLogInfoList
        Inherits ChangeLogInfoList(Of ServiceModelChangeLogInfoList)

        ''' <summary>
        ''' The value is fixed, so every instance reports the same log type regardless of its state.
        ''' </summary>
        Protected Overrides ReadOnly Property LogType As ChangeLogInfoList(Of ServiceModelChangeLogInfoList).ChangeLogTypes
            Get
                ' Tells the base change-log list to return ServiceModel entries.
                Return ChangeLogTypes.ServiceModel
            End Get
        End Property

    End Class

End Namespace
