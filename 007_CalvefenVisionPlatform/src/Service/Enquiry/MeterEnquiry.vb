' Holds a key loaded from the fetch criteria and lazily loads a meter list for that key and for
' the MeterType a subclass supplies. The list is fetched on the first read of MeterList. It is
' kept until InvalidateData clears it, so the next read queries again with the current Id and
' MeterType.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry
    ''' <summary>
    ''' Defines an enquiry listing the meters of a single account.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class MeterEnquiry(Of T As MeterEnquiry(Of T))
        Inherits Core.CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region "Properties"

        Public MustOverride ReadOnly Property MeterType As MeterTypes

#Region "Consumption Chart Data"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property MeterList As MeterInfoList
            Get
                ' ReadProperty is used for the cache test so the check skips read authorization. A
                ' list that was never loaded, or was cleared, triggers a fetch here.
                If ReadProperty(_MeterListProperty) Is Nothing Then
                    LoadProperty(_MeterListProperty, MeterInfoList.GetList(Id, MeterType))
                End If
                Return GetProperty(Of MeterInfoList)(_MeterListProperty)
            End Get
        End Property

        Private Shared ReadOnly _MeterListProperty As PropertyInfo(Of MeterInfoList) = RegisterProperty(Of MeterInfoList)(Function(c) c.MeterList)

#End Region

#End Region

#Region "Public Methods"
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_MeterListProperty, CType(Nothing, MeterInfoList))
        End Sub


#End Region

#Region "Data Access"

        ''' <summary>
        ''' The data portal calls this with the key. No meter list is fetched at this point, only on
        ''' the first access to MeterList.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
        End Sub

#End Region

    End Class

End Namespace
