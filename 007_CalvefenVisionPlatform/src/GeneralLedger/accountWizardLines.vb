' Represents one proposed general-ledger account row produced by the account wizard. It is loaded
' from a data reader and written back only by insert. The owning list calls GetObject once per
' reader row, and the data portal routes that call to Child_Create, which copies the row's columns
' into registered properties and marks the line for creation. Code, description, segments, account
' type, tax code and the journal and auto-posting flags are fixed after load. Create and the
' sales, purchases, jobs and service flags can be changed before saving. On save, Child_Insert
' passes the line to the merge procedure and stores the account id it returns, while update and
' delete raise NotImplementedException.
Imports Csla
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Control

Namespace GeneralLedger

    <Serializable()> _
    Partial Public Class AccountWizardLines
        Inherits CalvefenGeneralBusinessBase(Of AccountWizardLines)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Id starts as the value GetNextId returns at load time. Child_Insert replaces it with the
        ''' account id that the merge procedure hands back.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Each PropertyInfo field registers its property with CSLA's field manager. GetProperty,
        ''' SetProperty, LoadProperty and ReadProperty all reach values through these fields, so
        ''' each registration lambda must point at its own matching property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get

        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Segment1() As Integer
            Get
                Return GetProperty(_Segment1Property)
            End Get
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment1)
        Public ReadOnly Property Segment2() As Integer
            Get
                Return GetProperty(_Segment2Property)
            End Get
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment2)
        Public ReadOnly Property Segment3() As Integer
            Get
                Return GetProperty(_Segment3Property)
            End Get
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment3)
        Public ReadOnly Property Segment4() As Integer
            Get
                Return GetProperty(_Segment4Property)
            End Get
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment4)
        Public ReadOnly Property Segment5() As Integer
            Get
                Return GetProperty(_Segment5Property)
            End Get
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Segment5)
        Public ReadOnly Property AccountType() As Integer
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get

        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountType)
        ''' <summary>
        ''' Create decides whether Child_Insert writes this line at all. Child_Create loads it as
        ''' True, so every line is saved unless a caller clears the flag first.
        ''' </summary>
        Public Property Create() As Boolean
            Get
                Return GetProperty(_CreateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CreateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CreateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Create)
        Public ReadOnly Property AllowJournal() As Boolean
            Get
                Return GetProperty(_AllowJournalProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowJournalProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJournal)
        Public ReadOnly Property AllowAutoPosting() As Boolean
            Get
                Return GetProperty(_AllowAutoPostingProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowAutoPostingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowAutoPosting)
        ''' <summary>
        ''' The sales, purchases, jobs and service flags have setters so they can be adjusted per
        ''' line before saving. Whatever value each flag holds at insert time is the value sent to
        ''' the merge procedure.
        ''' </summary>
        Public Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowSalesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Public Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowPurchasesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
#End Region

#Region " Methods "

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' GetObject reads only from the reader's current row, so the caller must already have
        ''' advanced it with Read. CreateChild passes the reader on to Child_Create and returns the
        ''' new child.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As AccountWizardLines

            Return DataPortal.CreateChild(Of AccountWizardLines)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Because this runs through DataPortal.CreateChild, the object counts as a new child, and
        ''' a later save goes to Child_Insert rather than Child_Update. Column names must match
        ''' those returned by [gl].[getAccountWizard]. The AccountCode column feeds Code, and
        ''' AccountTypeId feeds AccountType.
        ''' </summary>
        Protected Sub Child_Create(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                ' The id is not taken from the reader. It comes from GetNextId, so each line has
                ' an identifier before it exists in the database, and that identifier is what the
                ' merge procedure receives as @AccountId.
                LoadProperty(_IdProperty, GetNextId)
                LoadProperty(_CodeProperty, .GetString("AccountCode"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_Segment1Property, .GetInteger("Segment1"))
                LoadProperty(_Segment2Property, .GetInteger("Segment2"))
                LoadProperty(_Segment3Property, .GetInteger("Segment3"))
                LoadProperty(_Segment4Property, .GetInteger("Segment4"))
                LoadProperty(_Segment5Property, .GetInteger("Segment5"))
                LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_AllowJournalProperty, .GetBoolean("AllowJournal"))
                LoadProperty(_AllowAutoPostingProperty, .GetBoolean("AllowAutoPosting"))
                LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))


                ' default values
                LoadProperty(_CreateProperty, True)

            End With

        End Sub
        ''' <summary>
        ''' Writes the line through [gl].[mergeAccount] and copies the returned id back into Id.
        ''' When Create is False, no connection is opened, nothing is written, and Id keeps its
        ''' load-time value.
        ''' </summary>
        Protected Overrides Sub Child_Insert()
            ' only insert accounts that have been marked for creation
            If Create = True Then

                Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                    Using cmd As SqlCommand = cm.Connection.CreateCommand

                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[gl].[mergeAccount]"

                        ' @AccountId is an InputOutput parameter. The load-time id goes in, and
                        ' the procedure's account id comes back and is read after ExecuteNonQuery.
                        cmd.Parameters.AddWithValue("@AccountId", ReadProperty(_IdProperty)).Direction = ParameterDirection.InputOutput
                        ' @LastModifiedOn is an output-only parameter, and its returned value is
                        ' not read back into this object.
                        cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now).Direction = ParameterDirection.Output

                        With cmd
                            .Parameters.AddWithValue("@Segment1", ReadProperty(_Segment1Property))
                            .Parameters.AddWithValue("@Segment2", ReadProperty(_Segment2Property))
                            .Parameters.AddWithValue("@Segment3", ReadProperty(_Segment3Property))
                            .Parameters.AddWithValue("@Segment4", ReadProperty(_Segment4Property))
                            .Parameters.AddWithValue("@Segment5", ReadProperty(_Segment5Property))

                            ' These values are sent the same way on every insert: the account is
                            ' active, the alternative code and document folder are empty, and the
                            ' sort and analysis code ids are 0. The class has no properties for
                            ' any of them.
                            .Parameters.AddWithValue("@IsActive", True)
                            .Parameters.AddWithValue("@Description", ReadProperty(_DescriptionProperty))
                            .Parameters.AddWithValue("@AlternativeCode", String.Empty)
                            .Parameters.AddWithValue("@SortCodeId", 0)
                            .Parameters.AddWithValue("@AnalysisCodeId", 0)
                            .Parameters.AddWithValue("@TaxCodeId", ReadProperty(_TaxCodeProperty))
                            .Parameters.AddWithValue("@AllowJournal", ReadProperty(_AllowJournalProperty))
                            .Parameters.AddWithValue("@AllowAutoPosting", ReadProperty(_AllowAutoPostingProperty))
                            .Parameters.AddWithValue("@AllowPurchases", ReadProperty(_AllowPurchasesProperty))
                            .Parameters.AddWithValue("@AllowSales", ReadProperty(_AllowSalesProperty))
                            .Parameters.AddWithValue("@AllowJobs", ReadProperty(_AllowJobsProperty))
                            .Parameters.AddWithValue("@AllowService", ReadProperty(_AllowServiceProperty))
                            .Parameters.AddWithValue("@DocumentFolder", String.Empty)
                            ' LastModifiedBy is taken from the current principal's UserName, so a
                            ' principal of the platform's type must be in place when the list is
                            ' saved.
                            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            ' @ApplicationKey is sent as the same fixed literal on every insert.
                            .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                            .ExecuteNonQuery()
                            ' The id is reloaded only after the procedure has run. CInt raises an
                            ' exception if the output value cannot be converted, for example when
                            ' it comes back as DBNull.
                            LoadProperty(_IdProperty, CInt(.Parameters("@AccountId").Value))
                        End With

                    End Using

                End Using

            End If


        End Sub

        ''' <summary>
        ''' After a successful save, the child data portal marks each line as no longer new. Editing
        ''' a line and saving the list again therefore reaches this method and throws.
        ''' </summary>
        Protected Overrides Sub Child_Update()
            Throw New NotImplementedException("The account wizard does not support updating records")
        End Sub

        ''' <summary>
        ''' Deleting a line through the child data portal always raises NotImplementedException.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Throw New NotImplementedException("The account wizard does not support deleting records")

        End Sub
#End Region


    End Class

End Namespace
