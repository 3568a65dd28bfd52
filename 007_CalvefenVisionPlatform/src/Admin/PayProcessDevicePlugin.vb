' Holds one row of the pay-process default table as an editable child object, created only through
' a child fetch from a reader that is already positioned on a row. GetObject passes the reader to
' Child_Fetch, which fills Id, PaymentType and Description with LoadProperty, so no setter logic
' runs while loading. Plugin is registered and settable but Child_Fetch does not read it, so after
' a fetch it holds its registered default. Description and Plugin can be changed through their
' setters, while Id and PaymentType stay read-only.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

<Serializable()> _
Public NotInheritable Class PayProcessDevicePlugin
    Inherits CalvefenBusinessBase(Of PayProcessDevicePlugin)

#Region " Business Methods "

#Region " Properties "
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) _
        = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public ReadOnly Property PaymentType() As Core.Enumerations.PayProcessDefaultAccountType
        Get
            Return GetProperty(_PaymentTypeProperty)
        End Get
    End Property
    Private Shared ReadOnly _PaymentTypeProperty As PropertyInfo(Of Core.Enumerations.PayProcessDefaultAccountType) = RegisterProperty(Of Core.Enumerations.PayProcessDefaultAccountType)(Function(c) c.PaymentType)

    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public Property Plugin() As String
        Get
            Return GetProperty(_PluginProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PluginProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _PluginProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Plugin)

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()
        MyBase.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PayProcessDevicePlugin
        Return DataPortal.FetchChild(Of PayProcessDevicePlugin)(edr)
    End Function

    ''' <summary>
    ''' Does not call Read, so the caller's loop decides which row is loaded, and each call consumes
    ''' only the current row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger(Constants.Columns.PayProcessDefaultId))
            ' The PaymentType column is named by a literal rather than through Constants, and
            ' GetEnum turns the stored value into the enumeration.
            LoadProperty(_PaymentTypeProperty, .GetEnum(Of Vision.Platform.Core.Enumerations.PayProcessDefaultAccountType)("PaymentType"))
            LoadProperty(_DescriptionProperty, .GetString(Constants.Columns.Description))
        End With
    End Sub

#End Region

    Friend NotInheritable Class Constants
        Public Const Schema As String = "dr"
        Public Const Table As String = "PayProcessDefault"
        ''' <summary>
        ''' Resolves to "[dr].[PayProcessDefault]", which the list's SELECT uses.
        ''' </summary>
        Public Const FullTableName = "[" & Schema & "].[" & Table & "]"
        Public NotInheritable Class Columns
            Public Const PayProcessDefaultId As String = "PayProcessDefaultId"
            Public Const Description As String = "Description"
        End Class
    End Class

End Class

End Namespace
