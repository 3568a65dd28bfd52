Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace FixedAssets.Enquiry

    Public NotInheritable Class ChangeLogInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)

#Region " Factory Methods "

        Public Sub New()

            ' require use of factory methods
        End Sub

#End Region


#Region "Properties"

        ''' <summary>
        ''' The base list uses this value to choose which change log entries it loads, so each
        ''' parent object's list returns its own type.
        ''' </summary>
        Protected Overrides ReadOnly Property LogType() As ChangeLogTypes
            Get
                '  simply change the return value to a differnt enumeration based on the parent object
                Return ChangeLogTypes.FixedAsset
            End Get
        End Property

#End Region

    End Class

End Namespace
