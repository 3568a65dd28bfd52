' Supplier (CR) and customer (DR) offsets attached to a cashbook line, plus the list that loads
' and saves them. The list runs a stored procedure chosen by party type, looks up the party's
' group currency in the detail cache, and hands each row to the matching offset type's FetchChild.
' Each offset keeps that currency id so CurrencyDetails can be read from the cache. At update-rule
' time an offset reloads its outstanding and unrealised gain/loss figures from its ledger's
' posted-transaction table. On save the list sends every offset to UpdateChild with the owning
' line, and RemoveUnmodifiedOffsets drops default offsets that were never edited or marked for
' processing.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel

Namespace Cashbook.Transaction

#Region " Type Specific Offsets "

    ''' <summary>
    ''' Supplier-side offset; its party type is Supplier and its unrealised values come from
    ''' [trn].[PostCR].
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CashbookLineOffsetCR
        Inherits CashbookLineOffset

#Region " Properties "

        ''' <summary>
        ''' Set only in Child_Fetch from the supplier group's currency id; nothing else in this
        ''' class assigns it.
        ''' </summary>
        Private _CurrencyId As Integer
        Private ReadOnly Property CurrencyId() As Integer
            Get
                Return Me._CurrencyId
            End Get
        End Property

        ''' <summary>
        ''' The currency details are not stored on the object but looked up in the shared detail
        ''' cache on every read, keyed by the currency id captured at fetch.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails() As Platform.Common.CurrencyDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of Platform.Common.CurrencyDetailInfo)(Me.CurrencyId)
            End Get
        End Property

        ''' <summary>
        ''' Always Supplier, the same value Child_Fetch passes to the base OnFetch.
        ''' </summary>
        Protected Overrides ReadOnly Property PartyType() As PartyType
            Get
                Return PartyType.Supplier
            End Get
        End Property

#End Region

#Region " Methods "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Hooks the refresh onto the Id property with priority -5, so it runs ahead of rules
            ' on Id that use the default priority of 0.
            ValidationRules.AddRule(Of CashbookLineOffsetCR)(AddressOf RefreshUnRealisedValues, _IdProperty, -5)

        End Sub

        ''' <summary>
        ''' A loader dressed as a rule: it reads fresh outstanding and unrealised gain/loss figures
        ''' for the offset's transaction and always reports success, so it can never make the object
        ''' invalid.
        ''' </summary>
        Private Shared Function RefreshUnRealisedValues(ByVal target As CashbookLineOffsetCR, _
                                                        ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The database is only queried when the rule is checked in the OnUpdate state, the
            ' offset is marked for processing, its currency is not the base currency and its
            ' exchange rate is not fixed; AndAlso short-circuits, so base-currency or fixed-rate
            ' offsets never open a connection.
            If ValidationRuleState.OnUpdate = target.RuleState _
            AndAlso target.Process _
            AndAlso Not target.CurrencyDetails.IsBaseCurrency _
            AndAlso Not target.ExchangeRateIsFixed Then

                Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                        cmd.CommandType = CommandType.Text
                        ' Every part of the statement is a literal; only the transaction id is
                        ' passed, as the @Id parameter.
                        cmd.CommandText = String.Format("SELECT {0},{1},{2} FROM {3} WHERE {4} = @Id" _
                                                        , "ForeignOutstanding" _
                                                        , "UnRealisedGain" _
                                                        , "UnRealisedLoss" _
                                                        , "[trn].[PostCR]" _
                                                        , "TransactionId")

                        cmd.Parameters.AddWithValue("@Id", target.TransactionId)

                        Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                            ' Only the first matching row is used; if none matches, the previously
                            ' loaded values are left as they were.
                            If edr.Read Then

                                ' LoadProperty sets the values directly, without authorization or
                                ' rule checks, so writing them here does not start another rule
                                ' pass.
                                target.LoadProperty(_OutstandingProperty, edr.GetDecimal("ForeignOutstanding"))
                                target.LoadProperty(_UnRealisedGainProperty, edr.GetDecimal("UnRealisedGain"))
                                target.LoadProperty(_UnRealisedLossProperty, edr.GetDecimal("UnRealisedLoss"))

                            End If
                        End Using
                    End Using
                End Using

            End If

            ' Returns True whether or not a row was found or the query ran.
            Return True

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances come only through the DataPortal factory below.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyId As Integer) As CashbookLineOffsetCR
            Return DataPortal.FetchChild(Of CashbookLineOffsetCR)(edr, currencyId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Records the currency before delegating the row to the base read with Supplier as the
        ''' party type.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyId As Integer)
            Me._CurrencyId = currencyId
            MyBase.OnFetch(edr, PartyType.Supplier)
        End Sub

        ''' <summary>
        ''' Insert and update take the same base path with the owning line as parent; the DataPortal
        ''' picks between them from the object's new state.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As CashbookLine)
            MyBase.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As CashbookLine)
            MyBase.OnInsertUpdate(parent)
        End Sub


#End Region

    End Class

    ''' <summary>
    ''' Customer-side offset, the mirror of the supplier one, but with party type Customer and
    ''' unrealised values read from [trn].[PostDR].
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CashbookLineOffsetDR
        Inherits CashbookLineOffset

#Region " Properties "

        ''' <summary>
        ''' Set only in Child_Fetch from the customer group's currency id.
        ''' </summary>
        Private _CurrencyId As Integer
        Private ReadOnly Property CurrencyId() As Integer
            Get
                Return Me._CurrencyId
            End Get
        End Property

        Public Overrides ReadOnly Property CurrencyDetails() As Platform.Common.CurrencyDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of Platform.Common.CurrencyDetailInfo)(Me.CurrencyId)
            End Get
        End Property


        Protected Overrides ReadOnly Property PartyType() As PartyType
            Get
                Return PartyType.Customer
            End Get
        End Property

#End Region

#Region " Methods "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()


            ' Same priority -5 hook on Id as the supplier offset, so it runs before
            ' default-priority rules.
            ValidationRules.AddRule(Of CashbookLineOffsetDR)(AddressOf RefreshUnRealisedValues, _IdProperty, -5)
        End Sub

        Private Shared Function RefreshUnRealisedValues(ByVal target As CashbookLineOffsetDR, _
                                                        ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The same four conditions as the supplier rule decide whether [trn].[PostDR] is
            ' queried.
            If ValidationRuleState.OnUpdate = target.RuleState _
            AndAlso target.Process _
            AndAlso Not target.CurrencyDetails.IsBaseCurrency _
            AndAlso Not target.ExchangeRateIsFixed Then

                Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = String.Format("SELECT {0},{1},{2} FROM {3} WHERE {4} = @Id" _
                                                        , "ForeignOutstanding" _
                                                        , "UnRealisedGain" _
                                                        , "UnRealisedLoss" _
                                                        , "[trn].[PostDR]" _
                                                        , "TransactionId")

                        cmd.Parameters.AddWithValue("@Id", target.TransactionId)

                        Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                            ' Only the first row is read; with no row the current values stay.
                            If edr.Read Then

                                target.LoadProperty(_OutstandingProperty, edr.GetDecimal("ForeignOutstanding"))
                                target.LoadProperty(_UnRealisedGainProperty, edr.GetDecimal("UnRealisedGain"))
                                target.LoadProperty(_UnRealisedLossProperty, edr.GetDecimal("UnRealisedLoss"))

                            End If
                        End Using
                    End Using
                End Using

            End If

            ' Always True, so the refresh never breaks validity.
            Return True

        End Function

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyId As Integer) As CashbookLineOffsetDR
            Return DataPortal.FetchChild(Of CashbookLineOffsetDR)(edr, currencyId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Records the customer currency, then passes the row to the base read with Customer as the
        ''' party type.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal currencyId As Integer)
            Me._CurrencyId = currencyId
            MyBase.OnFetch(edr, PartyType.Customer)
        End Sub

        ''' <summary>
        ''' Insert and update share the base OnInsertUpdate with the owning line.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As CashbookLine)

            MyBase.OnInsertUpdate(parent)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As CashbookLine)

            MyBase.OnInsertUpdate(parent)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Holds supplier and customer offsets together as the base offset type.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CashbookLineOffsetList
        Inherits CalvefenBusinessListBase(Of CashbookLineOffsetList, CashbookLineOffset)

#Region " Public Methods "

        ''' <summary>
        ''' Whether any offset is marked to be processed with the line.
        ''' </summary>
        Friend Function OffsetsMarkedForProcess() As Boolean
            ' False for an empty list.
            Return Me.Any(Function(o) o.Process)
        End Function

        ''' <summary>
        ''' This is purely to remove unused CashbookLineOffset
        ''' which are initially created for use as default creation
        ''' values.  These are only required to be saved in the database
        ''' upon a correct save event of the line
        ''' </summary>
        Friend Sub RemoveUnmodifiedOffsets()

            ' List change events are switched off during the bulk removal so bound controls are
            ' not told about each removal.
            Me.RaiseListChangedEvents = False

            Try
                ' An offset is dropped only when it is both unchanged and not marked for
                ' processing. ToList takes a snapshot first, because removing from Items while
                ' still enumerating them would break the enumeration.
                Me.Items.Cast(Of CashbookLineOffset)() _
                    .Where(Function(obj) Not obj.IsDirty AndAlso Not obj.Process) _
                    .ToList() _
                    .ForEach(Function(o) Me.Remove(o))

                ' Clearing DeletedList means the offsets removed here never get a delete on the
                ' next save.
                Me.DeletedList.Clear()

            Finally

                ' Finally restores events even if a removal throws.
                Me.RaiseListChangedEvents = True

            End Try

        End Sub

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As CashbookLineOffsetList
            Return DataPortal.CreateChild(Of CashbookLineOffsetList)()
        End Function

        Friend Shared Function GetList(ByVal Id As Integer, ByVal PartyId As Integer, ByVal type As PartyType, ByVal ProcessingDate As Date) As CashbookLineOffsetList
            Return DataPortal.FetchChild(Of CashbookLineOffsetList)(Id, PartyId, type, ProcessingDate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the offsets for one line and party as of the processing date, with list events off
        ''' while rows are added.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal Id As Integer, ByVal PartyId As Integer, ByVal type As PartyType, ByVal ProcessingDate As Date)

            Me.RaiseListChangedEvents = False

            Try

                Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                        cmd.CommandType = CommandType.StoredProcedure

                        ' Both procedures take the line id and processing date; they differ only
                        ' in the name of the party parameter.
                        If type = PartyType.Customer Then

                            cmd.CommandText = "[cb].[getCashbookLineCustomerOffsets]"

                            cmd.Parameters.AddWithValue("@CashbookLineId", Id)
                            cmd.Parameters.AddWithValue("@CustomerId", PartyId)
                            cmd.Parameters.AddWithValue("@ProcessingDate", ProcessingDate)

                        ElseIf type = PartyType.Supplier Then

                            cmd.CommandText = "[cb].[getCashbookLineSupplierOffsets]"

                            cmd.Parameters.AddWithValue("@CashbookLineId", Id)
                            cmd.Parameters.AddWithValue("@SupplierId", PartyId)
                            cmd.Parameters.AddWithValue("@ProcessingDate", ProcessingDate)

                        End If

                        Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                            With edr

                                While .Read

                                    If type = PartyType.Customer Then

                                        ' PartyId is the same on every row, so every customer
                                        ' offset in the list gets the same group currency.
                                        Dim currencyId As Integer = DetailInfoCache.GetCache().GetObject(Of Debtors.CustomerDetailInfo)(PartyId).Group.Currency.Id

                                        Me.Add(CashbookLineOffsetDR.GetObject(edr, currencyId))

                                    ElseIf type = PartyType.Supplier Then

                                        ' Likewise, every supplier offset shares the supplier
                                        ' group's currency.
                                        Dim currencyId As Integer = DetailInfoCache.GetCache().GetObject(Of Creditors.SupplierDetailInfo)(PartyId).Group.Currency.Id

                                        Me.Add(CashbookLineOffsetCR.GetObject(edr, currencyId))

                                    End If

                                End While
                            End With

                        End Using
                    End Using
                End Using

            Finally

                ' Events are turned back on even if the fetch fails part-way.
                Me.RaiseListChangedEvents = True

            End Try

        End Sub

        ''' <summary>
        ''' Each live offset is sent to UpdateChild with the line as parent, which matches the
        ''' CashbookLine parameter of the offsets' Child_Insert and Child_Update.
        ''' </summary>
        Public Overloads Sub Child_Update(ByVal cb As Cashbook, _
                                          ByVal line As CashbookLine, _
                                          ByVal IsPosted As Boolean)

            Me.RaiseListChangedEvents = False

            Try

                For Each Offset As CashbookLineOffset In Me

                    DataPortal.UpdateChild(Offset, line)

                Next

            Finally
                Me.RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

    End Class

#End Region

End Namespace
