' Loads the candidate accounts the wizard proposes for a chosen set of segments, tax code and
' permission flags, and saves the chosen ones as a batch. GetList packs its twelve arguments into
' a serializable WizardCriteria. The data portal then hands that object to DataPortal_Fetch, which
' passes each value to [gl].[getAccountWizard] and turns every returned row into an
' AccountWizardLines child. Saving runs DataPortal_Update inside a transaction scope, where each
' line's own insert logic decides whether it is written.
Imports Csla
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Control
Namespace GeneralLedger

    <Serializable()> _
    Public Class AccountWizardList
        Inherits CalvefenBusinessListBase(Of AccountWizardList, AccountWizardLines)

#Region " Business Methods "

#End Region

#Region " Constructors "

        Private Sub New() ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The arguments map one to one onto the WizardCriteria constructor in the same order, with
        ''' TaxCode becoming TaxCodeId.
        ''' </summary>
        Public Shared Function GetList(ByVal Segment1 As Integer, ByVal Segment2 As Integer, ByVal Segment3 As Integer, ByVal Segment4 As Integer, ByVal Segment5 As Integer, ByVal TaxCode As Integer, ByVal AllowJournal As Boolean, ByVal AllowAutoPosting As Boolean, ByVal AllowSales As Boolean, ByVal AllowPurchases As Boolean, ByVal AllowJobs As Boolean, ByVal AllowService As Boolean) As AccountWizardList
            Return DataPortal.Fetch(Of AccountWizardList)(New WizardCriteria(Segment1, Segment2, Segment3, Segment4, Segment5, TaxCode, AllowJournal, AllowAutoPosting, AllowSales, AllowPurchases, AllowJobs, AllowService))
        End Function

        ''' <summary>
        ''' WizardCriteria is serializable and cannot be changed after construction, so it can
        ''' travel through the data portal to wherever DataPortal_Fetch runs. The portal matches the
        ''' fetch method by this criteria type.
        ''' </summary>
        <Serializable()> _
        Private Class WizardCriteria
            Inherits CriteriaBase

            Private _segment1 As Integer

            Public ReadOnly Property Segment1 As Integer
                Get
                    Return _segment1
                End Get
            End Property
            Private _segment2 As Integer

            Public ReadOnly Property Segment2 As Integer
                Get
                    Return _segment2
                End Get
            End Property
            Private _segment3 As Integer

            Public ReadOnly Property Segment3 As Integer
                Get
                    Return _segment3
                End Get
            End Property
            Private _segment4 As Integer

            Public ReadOnly Property Segment4 As Integer
                Get
                    Return _segment4
                End Get
            End Property
            Private _segment5 As Integer

            Public ReadOnly Property Segment5 As Integer
                Get
                    Return _segment5
                End Get
            End Property
            Private _taxCodeId As Integer

            Public ReadOnly Property TaxCodeId As Integer
                Get
                    Return _taxCodeId
                End Get
            End Property

            Private _allowJournal As Boolean
            Public ReadOnly Property AllowJournal As Boolean
                Get
                    Return _allowJournal
                End Get
            End Property
            Private _allowAutoPosting As Boolean
            Public ReadOnly Property AllowAutoPosting As Boolean
                Get
                    Return _allowAutoPosting
                End Get
            End Property
            Private _allowSales As Boolean
            Public ReadOnly Property AllowSales As Boolean
                Get
                    Return _allowSales
                End Get
            End Property
            Private _allowPurchases As Boolean
            Public ReadOnly Property AllowPurchases As Boolean
                Get
                    Return _allowPurchases
                End Get
            End Property
            Private _allowJobs As Boolean
            Public ReadOnly Property AllowJobs As Boolean
                Get
                    Return _allowJobs
                End Get
            End Property
            Private _allowService As Boolean
            Public ReadOnly Property AllowService As Boolean
                Get
                    Return _allowService
                End Get
            End Property

            ''' <summary>
            ''' The parameter order must match the call in GetList. Swapping two Integer or Boolean
            ''' arguments would compile and silently send the values to the wrong procedure
            ''' parameters.
            ''' </summary>
            Public Sub New(ByVal Segment1 As Integer, ByVal Segment2 As Integer, ByVal Segment3 As Integer, ByVal Segment4 As Integer, ByVal Segment5 As Integer, ByVal TaxCodeId As Integer, ByVal AllowJournal As Boolean, ByVal AllowAutoPosting As Boolean, ByVal AllowSales As Boolean, ByVal AllowPurchases As Boolean, ByVal AllowJobs As Boolean, ByVal AllowService As Boolean)
                _segment1 = Segment1
                _segment2 = Segment2
                _segment3 = Segment3
                _segment4 = Segment4
                _segment5 = Segment5
                _taxCodeId = TaxCodeId
                _allowJournal = AllowJournal
                _allowAutoPosting = AllowAutoPosting
                _allowSales = AllowSales
                _allowPurchases = AllowPurchases
                _allowJobs = AllowJobs
                _allowService = AllowService
            End Sub
        End Class


#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal finds this method by its WizardCriteria parameter type, which is why it
        ''' can remain Private.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As WizardCriteria)

            ' ListChanged events are switched off while rows are added, so bound controls see no
            ' event for each row. They are switched back on only after the reader and connection
            ' have been disposed.
            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getAccountWizard]"

                    cmd.Parameters.AddWithValue("@Segment1", criteria.Segment1)
                    cmd.Parameters.AddWithValue("@Segment2", criteria.Segment2)
                    cmd.Parameters.AddWithValue("@Segment3", criteria.Segment3)
                    cmd.Parameters.AddWithValue("@Segment4", criteria.Segment4)
                    cmd.Parameters.AddWithValue("@Segment5", criteria.Segment5)
                    cmd.Parameters.AddWithValue("@TaxCodeId", criteria.TaxCodeId)
                    cmd.Parameters.AddWithValue("@AllowJournal", criteria.AllowJournal)
                    cmd.Parameters.AddWithValue("@AllowAutoPosting", criteria.AllowAutoPosting)
                    cmd.Parameters.AddWithValue("@AllowSales", criteria.AllowSales)
                    cmd.Parameters.AddWithValue("@AllowPurchases", criteria.AllowPurchases)
                    cmd.Parameters.AddWithValue("@AllowJobs", criteria.AllowJobs)
                    cmd.Parameters.AddWithValue("@AllowService", criteria.AllowService)

                    ' Each Read advances the reader before GetObject reads the current row. An
                    ' empty result set leaves the list empty.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read
                            Me.Add(AccountWizardLines.GetObject(dr))
                        Loop

                    End Using

                End Using

            End Using

            Me.RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' The TransactionScope with a 600-second timeout wraps every insert, so if any line's
        ''' insert throws, none of the writes commit.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)> _
        Protected Overrides Sub DataPortal_Update()


            ' The manager is held open across the whole loop, so each child's own
            ' GetCompanyManager call runs nested inside it, within the same transaction scope.
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                For Each al As AccountWizardLines In Me

                    ' UpdateChild sends each new line to Child_Insert, which skips lines whose
                    ' Create is False. Lines already saved and then changed go to Child_Update,
                    ' which throws.
                    DataPortal.UpdateChild(al)

                Next

            End Using


        End Sub
#End Region

    End Class

End Namespace
