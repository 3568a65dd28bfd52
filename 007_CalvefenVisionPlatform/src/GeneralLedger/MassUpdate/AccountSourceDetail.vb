' Loads a filtered set of general ledger accounts for a mass update, with one child object per
' account. AccountSourceDetailList.GetList passes eight filter strings to the stored procedure
' [gl].[AccountMassUpdateWizard]. Each result row becomes an AccountSourceDetail through GetObject
' and Child_Fetch, which read from the same open reader. Every account field is read-only after
' loading except Include, which starts True so that each returned account begins selected. The
' MassUpdateParameter attributes on the segment, sort code, tax code and account type properties
' pair each one with a lookup control type name, and the segment properties also with a
' SegmentPriorityLevel.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Break
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.General



Namespace GeneralLedger.MassUpdate


''' <summary>
''' Implements ISourceDetail through Code, Description, Id and Include. The segment, code, flag and
''' Active properties are specific to accounts and are reachable only through this class.
''' </summary>
<Serializable()> _
Public Class AccountSourceDetail
    Inherits BusinessBase(Of AccountSourceDetail)

    Implements ISourceDetail

#Region " Business Methods "

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String Implements ISourceDetail.Code
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String Implements ISourceDetail.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public ReadOnly Property Id() As Integer Implements ISourceDetail.Id
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The only writable property. It goes through SetProperty, so changing it marks the object
    ''' dirty, unlike the values loaded by LoadProperty in Child_Fetch.
    ''' </summary>
    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    Public Property Include() As Boolean Implements ISourceDetail.Include
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Held as the SegmentPriorityLevel enum even though the source column is an integer;
    ''' Child_Fetch converts it with LoadPropertyConvert.
    ''' </summary>
    Private Shared ReadOnly _Segment1Property As PropertyInfo(Of GeneralLedger.Segment.SegmentPriorityLevel) = RegisterProperty(Of GeneralLedger.Segment.SegmentPriorityLevel)(Function(c) c.Segment1)
    ''' <summary>
    ''' The attribute pairs this property with a lookup control type name, given as a string, and
    ''' with Level1. Segment2 to Segment5 follow the same pattern with Level2 to Level5.
    ''' </summary>
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountSegmentLookUpEdit", GeneralLedger.Segment.SegmentPriorityLevel.Level1)> _
    Public ReadOnly Property Segment1() As GeneralLedger.Segment.SegmentPriorityLevel
        Get
           Return GetProperty(_Segment1Property)
        End Get
    End Property

    Private Shared ReadOnly _Segment2Property As PropertyInfo(Of GeneralLedger.Segment.SegmentPriorityLevel) = RegisterProperty(Of GeneralLedger.Segment.SegmentPriorityLevel)(Function(c) c.Segment2)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountSegmentLookUpEdit", GeneralLedger.Segment.SegmentPriorityLevel.Level2)> _
    Public ReadOnly Property Segment2() As GeneralLedger.Segment.SegmentPriorityLevel
        Get
            Return GetProperty(_Segment2Property)
        End Get
    End Property

    Private Shared ReadOnly _Segment3Property As PropertyInfo(Of GeneralLedger.Segment.SegmentPriorityLevel) = RegisterProperty(Of GeneralLedger.Segment.SegmentPriorityLevel)(Function(c) c.Segment3)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountSegmentLookUpEdit", GeneralLedger.Segment.SegmentPriorityLevel.Level3)> _
    Public ReadOnly Property Segment3() As GeneralLedger.Segment.SegmentPriorityLevel
        Get
            Return GetProperty(_Segment3Property)
        End Get
    End Property

    Private Shared ReadOnly _Segment4Property As PropertyInfo(Of GeneralLedger.Segment.SegmentPriorityLevel) = RegisterProperty(Of GeneralLedger.Segment.SegmentPriorityLevel)(Function(c) c.Segment4)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountSegmentLookUpEdit", GeneralLedger.Segment.SegmentPriorityLevel.Level4)> _
    Public ReadOnly Property Segment4() As GeneralLedger.Segment.SegmentPriorityLevel
        Get
            Return GetProperty(_Segment4Property)
        End Get
    End Property

    Private Shared ReadOnly _Segment5Property As PropertyInfo(Of GeneralLedger.Segment.SegmentPriorityLevel) = RegisterProperty(Of GeneralLedger.Segment.SegmentPriorityLevel)(Function(c) c.Segment5)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountSegmentLookUpEdit", GeneralLedger.Segment.SegmentPriorityLevel.Level5)> _
    Public ReadOnly Property Segment5() As GeneralLedger.Segment.SegmentPriorityLevel
        Get
            Return GetProperty(_Segment5Property)
        End Get
    End Property

    ''' <summary>
    ''' SortCode, TaxCode and AccountType hold integer ids read from the SortCodeId, TaxCodeId and
    ''' AccountTypeId columns. Their MassUpdateParameter gives a control type name but no segment
    ''' level.
    ''' </summary>
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit")> _
    Public ReadOnly Property SortCode() As Integer
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TaxCodeLookupEdit")> _
    Public ReadOnly Property TaxCode() As Integer
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountType)
    <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.AccountTypeLookupEdit")> _
    Public ReadOnly Property AccountType() As Integer
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' The four Allow flags and Active carry no MassUpdateParameter attribute, unlike the segment
    ''' and code properties above; they are loaded read-only from the reader.
    ''' </summary>
    Private Shared ReadOnly _AllowJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJournals)
    Public ReadOnly Property AllowJournals() As Boolean
        Get
            Return GetProperty(_AllowJournalsProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowAutomaticPostingsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowAutomaticPostings)
    Public ReadOnly Property AllowAutomaticPostings() As Boolean
        Get
            Return GetProperty(_AllowAutomaticPostingsProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
    Public ReadOnly Property AllowPurchases() As Boolean
        Get
            Return GetProperty(_AllowPurchasesProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
    Public ReadOnly Property AllowSales() As Boolean
        Get
            Return GetProperty(_AllowSalesProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances are created only by GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns an object populated with the data from the reader
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As AccountSourceDetail
        ' FetchChild creates the object as a CSLA child and calls its private Child_Fetch with the
        ' same reader. The reader must already be positioned on a row, because nothing here
        ' advances it.
        Return DataPortal.FetchChild(Of AccountSourceDetail)(edr)
    End Function

    ''' <summary>
    ''' Reads data from DataReader into this object
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' Column names differ from property names: AccountId feeds Id, AccountCode feeds Code,
            ' and the three code columns end in Id. If the procedure renames a column, this
            ' mapping fails when the row is read.
            LoadProperty(_IdProperty, .GetInteger("AccountId"))
            LoadProperty(_CodeProperty, .GetString("AccountCode"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            ' LoadProperty sets Include to True without marking the object dirty. A freshly
            ' fetched list therefore has every account selected but reports no changes.
            LoadProperty(_IncludeProperty, True)
            ' Each segment column arrives as an integer, and LoadPropertyConvert casts it to
            ' SegmentPriorityLevel before storing it; the same conversion applies to Segment2 to
            ' Segment5 below.
            LoadPropertyConvert(Of GeneralLedger.Segment.SegmentPriorityLevel, Integer)(_Segment1Property, .GetInteger("Segment1"))
            LoadPropertyConvert(Of GeneralLedger.Segment.SegmentPriorityLevel, Integer)(_Segment2Property, .GetInteger("Segment2"))
            LoadPropertyConvert(Of GeneralLedger.Segment.SegmentPriorityLevel, Integer)(_Segment3Property, .GetInteger("Segment3"))
            LoadPropertyConvert(Of GeneralLedger.Segment.SegmentPriorityLevel, Integer)(_Segment4Property, .GetInteger("Segment4"))
            LoadPropertyConvert(Of GeneralLedger.Segment.SegmentPriorityLevel, Integer)(_Segment5Property, .GetInteger("Segment5"))
            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
            LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            LoadProperty(_AllowAutomaticPostingsProperty, .GetBoolean("AllowAutoPosting"))
            LoadProperty(_AllowJournalsProperty, .GetBoolean("AllowJournal"))
            LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
            LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
            LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
        End With
    End Sub

#End Region

End Class

#Region " Mass Update List"

''' <summary>
''' Editable CSLA list of AccountSourceDetail children, filled only by the stored procedure fetch
''' below.
''' </summary>
<Serializable()> _
Public Class AccountSourceDetailList
    Inherits BusinessListBase(Of AccountSourceDetailList, AccountSourceDetail)

#Region " Factory Methods "


    Public Shared Function GetList(ByVal segment1 As String, ByVal segment2 As String, ByVal segment3 As String, ByVal segment4 As String, ByVal segment5 As String, ByVal sortCode As String, ByVal taxCode As String, ByVal accountType As String) As AccountSourceDetailList
        ' Created through FetchChild, so the list itself is marked as a CSLA child object even
        ' though GetList is public, and it cannot be saved on its own.
        Return DataPortal.FetchChild(Of AccountSourceDetailList)(segment1, segment2, segment3, segment4, segment5, sortCode, taxCode, accountType)
    End Function


#End Region

#Region " FETCH "

    Private Sub Child_Fetch(ByVal segment1 As String, ByVal segment2 As String, ByVal segment3 As String, ByVal segment4 As String, ByVal segment5 As String, ByVal sortCode As String, ByVal taxCode As String, ByVal accountType As String)
        ' List change notifications are switched off while rows are added, so binding receives no
        ' event for each added account. They are switched back on after the reader is exhausted.
        RaiseListChangedEvents = False

        ' The connection comes from the Platform connection type of the company connection
        ' manager. The command and reader are nested inside it, so all three are disposed when the
        ' fetch ends or throws.
        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[AccountMassUpdateWizard]"
                With cmd.Parameters
                    ' Each filter string goes through AddTableParameter under the matching
                    ' procedure parameter name. The argument order of GetList must line up with
                    ' these names: sortCode, taxCode and accountType feed the three Id parameters.
                    .AddTableParameter("@Segment1", segment1)
                    .AddTableParameter("@Segment2", segment2)
                    .AddTableParameter("@Segment3", segment3)
                    .AddTableParameter("@Segment4", segment4)
                    .AddTableParameter("@Segment5", segment5)
                    .AddTableParameter("@SortCodeId", sortCode)
                    .AddTableParameter("@TaxCodeId", taxCode)
                    .AddTableParameter("@AccountTypeId", accountType)
                End With

                ' The wrapping reader is handed to each child in turn, and each Read moves to the
                ' next account row. An empty result leaves the list empty without error.
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(AccountSourceDetail.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        RaiseListChangedEvents = True
    End Sub

#End Region

End Class

#End Region
End Namespace
