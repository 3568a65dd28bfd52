' Holds one delivery method row as read-only lookup data, filled by the delivery method lists
' while their reader is positioned on a row. GetObject hands the reader to the data portal's child
' fetch. The child fetch creates the instance through the private constructor and runs
' Child_Fetch, which copies the columns into plain fields. Besides the ILookupInfo members, the
' class exposes customer and supplier flags and an optional cut-off time, which is also kept as
' display text.
Namespace Common

  <Serializable()> _
    Public NotInheritable Class DeliveryMethodLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of DeliveryMethodLookupInfo)
    Implements ILookupInfo

#Region " Properties "

    Private _Id As Integer

    Public Overloads Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description
      Get
        Return _Description
      End Get
    End Property

    Private _CustomerActive As Boolean
    Public ReadOnly Property CustomerActive() As Boolean
      Get
        Return _CustomerActive
      End Get
    End Property

    Private _SupplierActive As Boolean
    Public ReadOnly Property SupplierActive() As Boolean
      Get
        Return _SupplierActive
      End Get
    End Property

    ''' <summary>
    ''' Nothing when the CutOffTime column is null.
    ''' </summary>
    Private _CutOffTime As Nullable(Of TimeSpan)
    Public ReadOnly Property CutOffTime() As Nullable(Of TimeSpan)
      Get
        Return _CutOffTime
      End Get
    End Property

    ''' <summary>
    ''' Stays Nothing when the cut-off time is null; otherwise it holds the short-time text built in
    ''' Child_Fetch.
    ''' </summary>
    Private _CutOffTimeAsString As String
    Public ReadOnly Property CutOffTimeAsString() As String
      Get
        Return _CutOffTimeAsString
      End Get
    End Property

#End Region

#Region "Constructors"

    Private Sub New()
      'Prevents direct creation
    End Sub

#End Region

#Region " Public Methods and Shared Functions "

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the lists, can build items from a reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DeliveryMethodLookupInfo

      Return Csla.DataPortal.FetchChild(Of DeliveryMethodLookupInfo)(dr)

    End Function

#End Region

#Region " Child Data Access "

    ''' <summary>
    ''' Load a DeliveryMethodLookupInfo object from the datareader
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      _Id = edr.GetInteger("DeliveryMethodId")
      _Code = edr.GetString("Code")
      _Description = edr.GetString("Description")
      _CustomerActive = edr.GetBoolean("CustomerActive")
      _SupplierActive = edr.GetBoolean("SupplierActive")
      _CutOffTime = edr.GetNullableTimeSpan("CutOffTime")
      ' The time of day is added to today's midnight and formatted with the culture's short time
      ' pattern "t", so 14:30 gives "2:30 PM" under en-US. A null column skips this and leaves the
      ' text unset.
      If edr.IsDBNull("CutOffTime") = False Then _CutOffTimeAsString = Date.Today.Add(edr.GetNullableTimeSpan("CutOffTime").GetValueOrDefault()).ToString("t")
    End Sub
#End Region

  End Class

End Namespace
