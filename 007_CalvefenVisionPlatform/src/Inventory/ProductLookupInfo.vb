' A read-only lookup row for one product: its code, description and active flag, whether it
' diminishes stock, whether it is a gift card, and flags for whether it may be used in sales,
' purchases, jobs, services and inventory. Instances come either from a data reader row, through
' GetObject, which hands the reader to Child_Fetch via the data portal, or from GetAllObject,
' which builds an in-memory "All Products" entry. Id, Code and Description implement both
' ILookupInfo and IComboCheckedList, and Active implements IComboCheckedList, so one object can be
' used through either interface.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Imports Calvefen.Vision.Platform.Reporting

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductLookupInfo
        Inherits CalvefenReadOnlyBase(Of ProductLookupInfo)
        Implements ILookupInfo
        Implements IComboCheckedList

#Region " Business Properties and Methods "

        ' Define the fields to hold our property values 
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _IsActive As Boolean
        ''' <summary>
        ''' Set from the IsDiminishingStock column, or from the diminishing argument when the All
        ''' Products entry is built.
        ''' </summary>
        Private _DiminishingStock As Boolean
        Private _AllowSales As Boolean
        Private _AllowPurchases As Boolean
        Private _AllowJobs As Boolean
        Private _AllowServices As Boolean
        Private _AllowInventory As Boolean
        Private _IsGiftCard As Boolean

        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _IsActive
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property DiminishingStock() As Boolean
            Get
                Return _DiminishingStock
            End Get
        End Property

        Public ReadOnly Property AllowSales() As Boolean
            Get
                Return _AllowSales
            End Get
        End Property

        Public ReadOnly Property AllowPurchases() As Boolean
            Get
                Return _AllowPurchases
            End Get
        End Property

        Public ReadOnly Property AllowJobs() As Boolean
            Get
                Return _AllowJobs
            End Get
        End Property

        Public ReadOnly Property AllowServices() As Boolean
            Get
                Return _AllowServices
            End Get
        End Property

        Public ReadOnly Property AllowInventory() As Boolean
            Get
                Return _AllowInventory
            End Get
        End Property

        Public ReadOnly Property IsGiftCard() As Boolean
            Get
                Return _IsGiftCard
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of a factory method
        End Sub

        ''' <summary>
        ''' The list fetch methods call this once per row while reading. The data portal creates the
        ''' instance and runs Child_Fetch against the reader's current row, so the reader must
        ''' already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductLookupInfo
            Return DataPortal.FetchChild(Of ProductLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Builds an entry with Id -1, code "0", the description "All Products", and both active
        ''' and diminishing set to True. The Allow flags and IsGiftCard are not set by this
        ''' constructor, so they stay False.
        ''' </summary>
        Public Shared Function GetAllObject() As ProductLookupInfo
            Return New ProductLookupInfo(-1, "0", "All Products", True, True)
        End Function

        ''' <summary>
        ''' Called only by GetAllObject. It runs the parameterless constructor first and then fills
        ''' the five fields it is given.
        ''' </summary>
        Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal active As Boolean, ByVal diminishing As Boolean)
            Me.New()
            _Id = id
            _Code = code
            _Description = description
            _IsActive = active
            _DiminishingStock = diminishing
        End Sub

        ''' <summary>
        ''' Loads a ProductLookupInfo object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="dr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            'load the properties.
            With dr
                ' These column names must match what the list queries select. AllowServices is
                ' read from the column named AllowService, which is the name every list query
                ' selects.
                _Id = .GetInteger("ProductId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _IsActive = .GetBoolean("IsActive")
                _DiminishingStock = .GetBoolean("IsDiminishingStock")
                _AllowSales = .GetBoolean("AllowSales")
                _AllowPurchases = .GetBoolean("AllowPurchases")
                _AllowJobs = .GetBoolean("AllowJobs")
                _AllowServices = .GetBoolean("AllowService")
                _AllowInventory = .GetBoolean("AllowInventory")
                _IsGiftCard = .GetBoolean("IsGiftCard")
            End With
        End Sub

#End Region

    End Class

End Namespace
