' Loads the saved purchase transaction headers for one supplier within a date window as a
' read-only list. GetList packs the supplier id and dates into a SupplierTransactionViewCriteria
' and fetches through the CSLA DataPortal. DataPortal_Fetch then runs a stored procedure and, for
' each row, passes the reader and that row's TransactionType to the base class GetObject factory.
' Child_Fetch copies the columns of the current row into the header's properties. The list is
' unlocked and its change events are muted while it fills, and both are restored once the reader
' is done.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Collections.ObjectModel
Imports Csla

Namespace Creditors.Enquiry

  ''' <summary>
  ''' Read-Only Child Object (TransactionView) containing Purchase transaction header
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class PurchaseSavedTransactionHeaderInfo
    Inherits PurchaseTransactionHeaderInfo(Of PurchaseSavedTransactionHeaderInfo)

#Region "Constructor"
    ''' <summary>
    ''' Prevents the creation of objects directly using the <see langword="New"/> keyword.
    ''' </summary>
    Private Sub New()
      ' Use Factory Methods to create object.
    End Sub
#End Region

#Region "Methods"

#Region "Data Access"

    ''' <summary>
    ''' Populates the part of object not covered by base class from the Data Reader.
    ''' </summary>
    ''' <param name="edr">Extended Data Reader positioned on the current row.</param>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      ' Columns are read by name, so these loads do not depend on the column order the procedure
      ' returns.
      LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
      LoadProperty(_IdProperty, edr.GetInteger("TransactionId"))
      LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
      LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
      LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
      LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
      LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
      LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
      LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
      LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
      LoadProperty(_NoteProperty, edr.GetString("Notes"))
      ' Analysis, project and currency each load as an id plus the code and description columns,
      ' so displaying them needs no further lookups.
      LoadProperty(_AnalysisProperty, edr.GetInteger("AnalysisCodeId"))
      LoadProperty(_AnalysisCodeProperty, edr.GetString("AnalysisCodeCode"))
      LoadProperty(_AnalysisDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
      LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
      LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
      LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
      LoadProperty(_CurrencyProperty, edr.GetInteger("CurrencyId"))
      LoadProperty(_CurrencyCodeProperty, edr.GetString("CurrencyCode"))
      LoadProperty(_CurrencyDescriptionProperty, edr.GetString("CurrencyDescription"))
      LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
    End Sub

#End Region

#End Region

  End Class

  ''' <summary>
  ''' Read-Only list of <see cref="PurchaseSavedTransactionHeaderInfo"></see>
  ''' </summary>
  <Serializable()> _
  Public Class PurchaseSavedTransactionHeaderInfoList
    Inherits CalvefenReadOnlyListBase(Of PurchaseSavedTransactionHeaderInfoList, PurchaseSavedTransactionHeaderInfo)

#Region " Constructor "
    Private Sub New()
      ' Use Factory Methods to create object.
    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The criteria constructor takes the dates first and the supplier id last, which is a
    ''' different order from this method's parameters.
    ''' </summary>
    Friend Shared Function GetList(supplierId As Integer, startDate As Date, endDate As Date) As PurchaseSavedTransactionHeaderInfoList
      Return DataPortal.Fetch(Of PurchaseSavedTransactionHeaderInfoList)(New SupplierTransactionViewCriteria(startDate, endDate, supplierId))
    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Populates the collection of objects from the Data Reader
    ''' </summary>
    ''' <param name="criteria">Lookup criteria for the master object.</param>
    Private Overloads Sub DataPortal_Fetch(criteria As SupplierTransactionViewCriteria)
      ' The list is normally read-only, so IsReadOnly is lifted here to let Add work, and change
      ' notifications are turned off so no event is raised for each row added.
      Me.IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          With cmd

            .CommandType = CommandType.StoredProcedure
            .CommandText = "[cr].[getSupplierSavedTransactionHeader]"

            ' Each criteria value is bound to a named procedure parameter, and the parameter type
            ' is inferred from the value's .NET type.
            .Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
            .Parameters.AddWithValue("@StartDate", criteria.StartDate)
            .Parameters.AddWithValue("@EndDate", criteria.EndDate)

            Using edr As New ExtendedSafeDataReader(.ExecuteReader)
              While edr.Read
                ' TransactionType is read from the row here for the factory call, and Child_Fetch
                ' reads it again into the header itself.
                Add(PurchaseTransactionHeaderInfo(Of PurchaseSavedTransactionHeaderInfo).GetObject(edr, edr.GetEnum(Of TransactionType)("TransactionType")))
              End While
            End Using

          End With
        End Using
      End Using

      ' The list is locked again and change events are restored only after every row has been
      ' added.
      Me.IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region


  End Class
End Namespace
