' Holds one read-only print template row: which report and platform types to use, the printer and
' paper bin, copy count, output, archive and export choices, the report template and e-mail
' recipients. Instances are built only through GetObject, which hands the current reader row to
' the CSLA data portal as a child fetch. The portal then calls Child_Fetch on a fresh instance
' made by the private constructor. Each value is registered once as a shared PropertyInfo, set
' only by LoadProperty during that fetch and read back through GetProperty. In cloud mode the
' fetch blanks the printer and switches archiving off, whatever the stored row holds.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.Transaction

    <Serializable()> _
    Friend Class TransactionTemplateInfo
        Inherits CalvefenReadOnlyBase(Of TransactionTemplateInfo)

#Region "Business Methods"

        ''' <summary>
        ''' Overrides the base class Id, so the base type identifies each template by the
        ''' TransactionTemplateId column loaded in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ReportFullName column, whose name differs from this property's.
        ''' </summary>
        Private Shared ReadOnly _ReportTypeFullNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportTypeFullName)
        Public ReadOnly Property ReportTypeFullName As String
            Get
                Return GetProperty(_ReportTypeFullNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the PlatformFullName column.
        ''' </summary>
        Private Shared ReadOnly _PlatformTypeFullNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PlatformTypeFullName)
        Public ReadOnly Property PlatformTypeFullName As String
            Get
                Return GetProperty(_PlatformTypeFullNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Always an empty string in cloud mode, because Child_Fetch overwrites the stored value.
        ''' </summary>
        Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)
        Public ReadOnly Property Printer As String
            Get
                Return GetProperty(_PrinterProperty)
            End Get
        End Property

        Private Shared ReadOnly _PaperBinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaperBin)
        Public ReadOnly Property PaperBin As String
            Get
                Return GetProperty(_PaperBinProperty)
            End Get
        End Property

        Private Shared ReadOnly _CopiesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Copies)
        Public ReadOnly Property Copies As Integer
            Get
                Return GetProperty(_CopiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not loaded when the stored OutputMethod is below 1, so the getter then returns the
        ''' registered default for this enum.
        ''' </summary>
        Private Shared ReadOnly _OutputMethodProperty As PropertyInfo(Of Platform.Core.Enumerations.TransactionPrintOutputMethod) = RegisterProperty(Of Platform.Core.Enumerations.TransactionPrintOutputMethod)(Function(c) c.OutputMethod)
        Public ReadOnly Property OutputMethod As Platform.Core.Enumerations.TransactionPrintOutputMethod
            Get
                Return GetProperty(_OutputMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReportTemplateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReportTemplate)
        Public ReadOnly Property ReportTemplate As String
            Get
                Return GetProperty(_ReportTemplateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ArchiveMethodId column and forced to None in cloud mode.
        ''' </summary>
        Private Shared ReadOnly _ArchiveDocumentProperty As PropertyInfo(Of Platform.Core.Enumerations.TransactionPrintArchiveDocument) = RegisterProperty(Of Platform.Core.Enumerations.TransactionPrintArchiveDocument)(Function(c) c.ArchiveDocument)
        Public ReadOnly Property ArchiveDocument As Platform.Core.Enumerations.TransactionPrintArchiveDocument
            Get
                Return GetProperty(_ArchiveDocumentProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _EmailAddressesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddresses)
        Public ReadOnly Property EmailAddresses As String
            Get
                Return GetProperty(_EmailAddressesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExportFormatProperty As PropertyInfo(Of Platform.Core.Enumerations.TransactionPrintExportFormat) = RegisterProperty(Of Platform.Core.Enumerations.TransactionPrintExportFormat)(Function(c) c.ExportFormat)
        Public ReadOnly Property ExportFormat As Platform.Core.Enumerations.TransactionPrintExportFormat
            Get
                Return GetProperty(_ExportFormatProperty)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The caller must already have positioned the reader on a row with Read; the list fetch
        ''' calls this once for each row inside its read loop.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As TransactionTemplateInfo
            Return DataPortal.FetchChild(Of TransactionTemplateInfo)(edr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Copies the current row column by column; every column name here must match what the
        ''' template-list stored procedure returns, or the read of that column fails.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("TransactionTemplateId"))
            LoadProperty(_ReportTypeFullNameProperty, edr.GetString("ReportFullName"))
            LoadProperty(_PlatformTypeFullNameProperty, edr.GetString("PlatformFullName"))
            LoadProperty(_CopiesProperty, edr.GetInteger("Copies"))
            LoadProperty(_PrinterProperty, edr.GetString("Printer"))
            LoadProperty(_PaperBinProperty, edr.GetString("PaperBin"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Values of 0 or below skip the enum conversion: a stored 0 leaves OutputMethod at its
            ' default, while a stored 2 is read as the member whose value is 2.
            If edr.GetInteger("OutputMethod") >= 1 Then
                LoadProperty(_OutputMethodProperty, edr.GetEnum(Of Platform.Core.Enumerations.TransactionPrintOutputMethod)("OutputMethod"))
            End If
            LoadProperty(_ArchiveDocumentProperty, edr.GetEnum(Of Platform.Core.Enumerations.TransactionPrintArchiveDocument)("ArchiveMethodId"))
            LoadProperty(_ExportFormatProperty, edr.GetEnum(Of Platform.Core.Enumerations.TransactionPrintExportFormat)("ExportFormat"))
            LoadProperty(_ReportTemplateProperty, edr.GetString("ReportTemplate"))
            LoadProperty(_EmailAddressesProperty, edr.GetString("EmailAddresses"))
            ' Runs after every other load so it overrides the row: in cloud mode Printer becomes
            ' an empty string and ArchiveDocument becomes None.
            If UserDefaultManager.CloudMode Then
                LoadProperty(_PrinterProperty, "")
                LoadProperty(_ArchiveDocumentProperty, Platform.Core.Enumerations.TransactionPrintArchiveDocument.None)
            End If
        End Sub

#End Region

    End Class

End Namespace
