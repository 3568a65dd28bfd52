Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity
  ''' <summary>
  ''' Editable tax year holding a description and its child tax periods. Saves go through a single
  ''' merge procedure, and deletes are guarded by rules.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TaxYear : Inherits CalvefenBusinessBase(Of TaxYear) : Implements ILockableObject

    ''' <summary>
    ''' For a new object this holds the value from GetNextId until a save replaces it with the Id
    ''' returned by the database.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return MyBase.GetProperty(_IdProperty)
      End Get
    End Property

    <Validation.Required(), Validation.StringLength(50)>
    Public Property Description As String
      Get
        Return MyBase.GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        MyBase.SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Public ReadOnly Property TaxPeriods As TaxPeriodList
      Get
        Return MyBase.GetProperty(_TaxPeriodsProperty)
      End Get
    End Property

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    ''' <summary>
    ''' The authorisation check runs before the data portal is reached. A caller without Add rights
    ''' gets a SecurityException naming the action and the type.
    ''' </summary>
    Friend Shared Function NewObject(criteria As NewTaxYearCriteria) As TaxYear

      If Not CanAdd() Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(TaxYear).Name))
      End If

      Return DataPortal.Create(Of TaxYear)(criteria)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Id, description and a new period list are all seeded from the same criteria before the base
    ''' create runs.
    ''' </summary>
    Private Sub DataPortal_Create(criteria As NewTaxYearCriteria)

      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_DescriptionProperty, criteria.Description)
      LoadProperty(_TaxPeriodsProperty, TaxPeriodList.NewList(criteria))

      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' The procedure returns two result sets: the year row first, then its periods. If there is no
    ''' year row, DoesNotExistException is thrown and the periods are never read.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of TaxYear, Integer))

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[getTaxYear]"

          cmd.Parameters.AddWithValue("@TaxYearId", criteria.Value)

          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

            If dr.Read() Then

              With dr
                LoadProperty(_IdProperty, .GetInteger("TaxYearId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
              End With

              ' Moves the reader to the second result set, so TaxPeriodList.GetList reads period
              ' rows instead of the year row.
              dr.NextResult()

              LoadProperty(_TaxPeriodsProperty, TaxPeriodList.GetList(dr))
            Else

              Throw New Core.Exception.DoesNotExistException(GetType(TaxYear))

            End If
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate inside a transaction scope, so the year row and its
    ''' child periods are written within one transaction.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()

      DoInsertUpdate()

    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' The delete rules run before any connection is opened. Either rule throws and stops the
    ''' delete. The log entry is written before the delete command.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of TaxYear, Integer))

      'Make sure we can actually do this
      CanDeleteRule.CanDeleteTaxYear(criteria.Value)

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[deleteTaxYear]"

          cmd.Parameters.AddWithValue("@TaxYearId", criteria.Value)

          cmd.ExecuteNonQuery()

        End Using
      End Using

    End Sub

    ''' <summary>
    '''  Class that holds the rules for whether a tax year and its canbe deleted
    '''  Consider a business with a tax year running from 2013 to 2014
    '''  Then it switches to a year running from 2014 to 2015.
    '''  If the 2014-2015 was deleted, there would be a gap - and existing transactions 
    '''  would no longer be recallable. Therefore, the most recent tax year is the only
    '''  one that can be deleted, and only if no tax periods are closed
    ''' </summary>
    Private Class CanDeleteRule

      Private Sub New()
      End Sub

      ''' <summary>
      ''' The most-recent check runs first, so a year that is not the latest is rejected without
      ''' loading its periods.
      ''' </summary>
      Public Shared Sub CanDeleteTaxYear(id As Integer)

        CanDeleteMostRecentYear(id)
        CanDeleteNoClosedPeriodsInYear(id)

      End Sub


      ''' <summary>
      ''' The highest TaxYearId is treated as the most recent year. For example, with ids 3, 4 and 5
      ''' only 5 passes this check.
      ''' </summary>
      Private Shared Sub CanDeleteMostRecentYear(id As Integer)

        Dim maxId As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT MAX({0}) FROM {1}", "TaxYearId", "[ba].[TaxYear]"))

        If maxId <> id Then
          Throw New Core.Exception.CalvefenInformationException("Cannot delete this tax year as it is not the most recent.")
        End If
      End Sub
      Private Shared Sub CanDeleteNoClosedPeriodsInYear(id As Integer)
        ' Reloads the whole year, including its periods. A single closed period is enough to block
        ' the delete.
        Dim year As TaxYear = Core.CalvefenGeneralBusinessBase(Of TaxYear).GetObject(id)
        Dim taxPeriods As TaxPeriodList = year.TaxPeriods
        Dim closedPeriod As TaxPeriod = taxPeriods.FirstOrDefault(Function(p) p.IsClosed = True)

        If closedPeriod IsNot Nothing Then
          Throw New Core.Exception.CalvefenInformationException("Cannot delete a tax year once a tax period in that year has been closed.")
        End If

      End Sub

    End Class

#End Region

#Region " Common "

    ''' <summary>
    ''' One merge procedure serves both insert and update. Id and LastModifiedOn are InputOutput
    ''' parameters, so the database can return the assigned key and the stored timestamp.
    ''' </summary>
    Private Sub DoInsertUpdate()

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[mergeTaxYear]"

          Dim paramId = cmd.Parameters.AddWithValue("@TaxYearId", Me.Id)
          paramId.Direction = ParameterDirection.InputOutput

          Dim paramLastModifiedDateTime = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
          paramLastModifiedDateTime.Direction = ParameterDirection.InputOutput

          With cmd
            .Parameters.AddWithValue("@Description", Me.Description)
            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

            .ExecuteNonQuery()

            ' Replaces the provisional Id with the key returned by the merge, before any child or
            ' log entry uses it.
            LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))

            _LastModifiedDateTime = DirectCast(paramLastModifiedDateTime.Value, Date)
            _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

            ' IsNew is still true here during an insert, so the creation audit fields are copied
            ' from the modification values only for new years.
            If Me.IsNew Then
              _CreationDateTime = _LastModifiedDateTime
              _CreatedBy = _LastModifiedBy
            End If

            ' Children are saved after the header. Passing Me gives them access to the Id that has
            ' just been saved.
            FieldManager.UpdateChildren(Me)

            ' The logged action is Create or Edit depending on IsNew, using the final Id.
            ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Edit))

          End With
        End Using
      End Using

    End Sub

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Registered property definitions behind Id, Description and TaxPeriods. GetProperty,
    ''' SetProperty and LoadProperty all key on these.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _TaxPeriodsProperty As PropertyInfo(Of TaxPeriodList) = RegisterProperty(Of TaxPeriodList)(Function(c) c.TaxPeriods)

#End Region


#Region "ILockableObject"

    ''' <summary>
    ''' Both explicit ILockableObject members forward to the public Description and Id.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

#End Region

  End Class

End Namespace
