' Holds one read-only periodic bill header for debtor enquiries: its keys, its codes and
' descriptions for analysis code, project, sales representative and schedule, its totals, its
' audit stamps and its expiry settings. Callers get an instance only through GetObject, which
' passes an ExtendedSafeDataReader to DataPortal.FetchChild. CSLA then creates the object through
' the private constructor and runs Child_Fetch against the reader's current row. Child_Fetch
' copies each column into a registered property with LoadProperty, and each public property reads
' its value back with GetProperty. Active has no column of its own and is worked out during the
' fetch from the expiry method, the expiry date or the remaining occurrences.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Marked Serializable because CSLA business objects are serialized when the data portal runs
    ''' remotely or when an object is cloned.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PeriodicBillsHeaderInfo
        Inherits CalvefenReadOnlyBase(Of PeriodicBillsHeaderInfo)

#Region " Business Methods "

#Region " Property Registration "


        ''' <summary>
        ''' Overrides the Id declared in CalvefenReadOnlyBase, and its value comes from the
        ''' PeriodicBillId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each PropertyInfo is registered once for the type through a lambda that names the
        ''' property, which gives CSLA the property name. GetProperty and LoadProperty use this
        ''' shared metadata to reach the value stored in a given instance, so a property and its
        ''' registration must be renamed together.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
                        RegisterProperty(Of Integer)(Function(c) c.Id)


        ''' <summary>
        ''' Filled from the PeriodicBillNumber column, because the reader has no column named
        ''' TransactionNumber.
        ''' </summary>
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.Reference)


        ''' <summary>
        ''' CreatedOn and CreatedBy are copied as they are read, with no conversion, and so are
        ''' LastModifiedOn and LastModifiedBy further down.
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)

        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.CreatedBy)

        ''' <summary>
        ''' Read with GetDecimal from the Total column and kept as Decimal, so no floating-point
        ''' rounding is added here.
        ''' </summary>
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = _
                RegisterProperty(Of Decimal)(Function(c) c.Total)


        ''' <summary>
        ''' Holds the numeric key from AnalysisCodeId, while AnalysisCode and AnalysisDescription
        ''' come from their own columns in the same row.
        ''' </summary>
        Public ReadOnly Property Analysis() As Integer
            Get
                Return GetProperty(_AnalysisProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Analysis)


        Public ReadOnly Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.AnalysisCode)

        Public ReadOnly Property AnalysisDescription() As String
            Get
                Return GetProperty(_AnalysisDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.AnalysisDescription)


        ''' <summary>
        ''' Loaded from the DiscountPercentage column.
        ''' </summary>
        Public ReadOnly Property Discount() As Decimal
            Get
                Return GetProperty(_DiscountProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DiscountProperty As PropertyInfo(Of Decimal) = _
                RegisterProperty(Of Decimal)(Function(c) c.Discount)


        ''' <summary>
        ''' Loaded from the DeliveryInstructions column.
        ''' </summary>
        Public ReadOnly Property Instructions() As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
        End Property
        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.Instructions)

        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)

        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        ''' <summary>
        ''' Holds the key from ProjectId, and the project code and description that follow are
        ''' separate columns of the same row.
        ''' </summary>
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Project)


        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.ProjectCode)

        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.ProjectDescription)


        ''' <summary>
        ''' Holds the key from SalesRepresentativeId, with the code and name loaded from their own
        ''' columns.
        ''' </summary>
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)


        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)

        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

        Public ReadOnly Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        ''' <summary>
        ''' Copied directly from the NextDueOn column and not calculated from StartDate or the
        ''' schedule in this class.
        ''' </summary>
        Public ReadOnly Property NextDueOn() As DateTime
            Get
                Return GetProperty(_NextDueOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NextDueOnProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.NextDueOn)


        ''' <summary>
        ''' Holds the key from ScheduleId, with the schedule code and description loaded alongside
        ''' it.
        ''' </summary>
        Public ReadOnly Property Schedule() As Integer
            Get
                Return GetProperty(_ScheduleProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ScheduleProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Schedule)


        Public ReadOnly Property ScheduleCode() As String
            Get
                Return GetProperty(_ScheduleCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ScheduleCodeProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.ScheduleCode)

        Public ReadOnly Property ScheduleDescription() As String
            Get
                Return GetProperty(_ScheduleDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ScheduleDescriptionProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.ScheduleDescription)

        ''' <summary>
        ''' Decides which branch Child_Fetch uses to set Active. ExpiryDate and RemainingOccurrences
        ''' are loaded whatever the method is, but only the one that matches the method affects
        ''' Active.
        ''' </summary>
        Public ReadOnly Property ExpiryMethod() As Enumerations.ExpiryMethod
            Get
                Return GetProperty(_ExpiryMethodProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ExpiryMethodProperty As PropertyInfo(Of Enumerations.ExpiryMethod) = _
                RegisterProperty(Of Enumerations.ExpiryMethod)(Function(c) c.ExpiryMethod)


        Public ReadOnly Property ExpiryDate() As DateTime
            Get
                Return GetProperty(_ExpiryDateProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ExpiryDateProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.ExpiryDate)


        ''' <summary>
        ''' Occurrences and RemainingOccurrences are separate columns, and only RemainingOccurrences
        ''' feeds Active.
        ''' </summary>
        Public ReadOnly Property Occurrences() As Integer
            Get
                Return GetProperty(_OccurrencesProperty)
            End Get
        End Property
        Protected Shared ReadOnly _OccurrencesProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Occurrences)

        Public ReadOnly Property RemainingOccurrences() As Integer
            Get
                Return GetProperty(_RemainingOccurrencesProperty)
            End Get
        End Property
        Protected Shared ReadOnly _RemainingOccurrencesProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.RemainingOccurrences)


        ''' <summary>
        ''' Never loaded straight from a column. Child_Fetch sets it from the expiry rules, and for
        ''' any expiry method the Select Case does not list, it keeps the Boolean default, False.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
                        RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Loaded from the HasDocument column as a Boolean.
        ''' </summary>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = _
                        RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The data portal can still build the object through this private constructor when
        ''' FetchChild runs.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Builds one header from the row the reader is on now. Nothing in this class calls Read on
        ''' the reader, so the caller chooses the row and moves on to the next one.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PeriodicBillsHeaderInfo
            Return DataPortal.FetchChild(Of PeriodicBillsHeaderInfo)(edr)
        End Function

#End Region

#Region " Data Access Portal "

        ''' <summary>
        ''' Runs when the data portal calls it with the reader given to GetObject. LoadProperty
        ''' stores each value directly, because the public properties are read-only and have no
        ''' setters.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' Every column is looked up by name, so these names must match the result set that
                ' fills the reader. Several of them differ from the property names.
                LoadProperty(_IdProperty, .GetInteger("PeriodicBillId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PeriodicBillNumber"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_DiscountProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_NextDueOnProperty, .GetDateTime("NextDueOn"))
                LoadProperty(_ScheduleProperty, .GetInteger("ScheduleId"))
                LoadProperty(_ScheduleCodeProperty, .GetString("ScheduleCode"))
                LoadProperty(_ScheduleDescriptionProperty, .GetString("ScheduleDescription"))
                ' The enum is read from the ExpiryMethodId column.
                LoadProperty(_ExpiryMethodProperty, .GetEnum(Of Platform.Core.Enumerations.ExpiryMethod)("ExpiryMethodId"))
                LoadProperty(_ExpiryDateProperty, .GetDateTime("ExpiryDate"))
                LoadProperty(_OccurrencesProperty, .GetInteger("Occurrences"))
                LoadProperty(_RemainingOccurrencesProperty, .GetInteger("RemainingOccurrences"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                ' The expiry method is read from the reader a second time instead of from the
                ' loaded ExpiryMethod property. Both reads use the same column, so they pick the
                ' same branch. A value that matches no Case leaves Active unset.
                Select Case .GetEnum(Of Core.Enumerations.ExpiryMethod)("ExpiryMethodId")

                    Case Core.Enumerations.ExpiryMethod.Never
                        ' A bill that never expires is always active, whatever its expiry date or
                        ' remaining count.
                        LoadProperty(_ActiveProperty, True)

                    Case Core.Enumerations.ExpiryMethod.ExpiryDate
                        ' Uses strict less-than, so a bill whose expiry date equals the system
                        ' date counts as inactive. The check uses the SystemDate from
                        ' UserDefaultManager.GetManager.CM rather than the machine clock, and it
                        ' compares full DateTime values, so a time part on either side changes the
                        ' result.
                        LoadProperty(_ActiveProperty, UserDefaultManager.GetManager.CM.SystemDate < .GetDateTime("ExpiryDate"))

                    Case Core.Enumerations.ExpiryMethod.Occurrences
                        ' Any count other than zero is active. A remaining count of 3 gives True,
                        ' 0 gives False, and a negative count would also give True.
                        LoadProperty(_ActiveProperty, .GetInteger("RemainingOccurrences") <> 0)

                End Select

            End With

        End Sub

#End Region

    End Class

End Namespace
