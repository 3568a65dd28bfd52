' Looks up which report class and which reporting platform class print a given transaction type,
' and creates instances of those classes on demand. GetObject sends the transaction type through
' the CSLA data portal to DataPortal_Fetch. That fetch reads the matching
' [core].[TransactionTemplate] row and resolves its two stored type names with Type.GetType. The
' two Get...Instance methods then build a new object from the resolved types on every call.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Transaction.Printing

#Region "Lookup Item"

    <Serializable> _
    Public Class TransactionPrintingDefinition
        Inherits CalvefenReadOnlyBase(Of TransactionPrintingDefinition)

#Region " Business Methods "

        ''' <summary>
        ''' Convert.ToInt32 turns the enum into its underlying number, so the transaction type
        ''' doubles as the identity and each type yields its own Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Convert.ToInt32(_transactionType)
            End Get
        End Property


        Private _transactionType As TransactionType
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return _transactionType
            End Get
        End Property


        Private _reportType As Type
        Public ReadOnly Property ReportType() As Type
            Get
                Return _reportType
            End Get
        End Property


        Private _reportPlatformType As Type
        Public ReadOnly Property ReportPlatformType() As Type
            Get
                Return _reportPlatformType
            End Get
        End Property

        ''' <summary>
        ''' Passing True lets Activator use a non-public parameterless constructor. VB is
        ''' case-insensitive, so _ReportType here is the _reportType field.
        ''' </summary>
        Public Function GetReportInstance() As Object

            Return Activator.CreateInstance(_ReportType, True)

        End Function

        ''' <summary>
        ''' TryCast returns Nothing instead of throwing when the created object does not implement
        ''' IReportingBusinessBase.
        ''' </summary>
        Public Function GetReportPlatformInstance() As IReportingBusinessBase

            Return TryCast(Activator.CreateInstance(_reportPlatformType, True), IReportingBusinessBase)

        End Function

#End Region


#Region " Factory Methods "

        Private Sub New()
            ' Use factory methods and do not use direct creation.
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="TransactionPrintingDefinition" /> object, based on given parameters.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="TransactionPrintingDefinition" /> object.</returns>
        Public Shared Function GetObject(transactionType As Enumerations.TransactionType) As TransactionPrintingDefinition

            Return DataPortal.Fetch(Of TransactionPrintingDefinition)(New SingleCriteria(Of TransactionTemplate, TransactionType)(transactionType))

        End Function

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="TransactionPrintingDefinition" /> object from the database, based on given criteria.
        ''' </summary>
        ''' <param name="criteria">The criteria.</param>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of TransactionTemplate, TransactionType))


            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = connection.Connection.CreateCommand()

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TransactionTypeId", "[core].[TransactionTemplate]", "TransactionTypeId")
                    ' The enum is converted to Int32 so the parameter is sent as a number. The
                    ' table and column names are fixed strings, so only the type id is
                    ' parameterised.
                    command.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(criteria.Value))

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader())

                        ' Only the first matching row is used. With no row the fields keep their
                        ' defaults, leaving both type properties Nothing and TransactionType at
                        ' its zero value.
                        If reader.Read Then
                            _transactionType = criteria.Value
                            ' Type.GetType returns Nothing for a name it cannot resolve, which is
                            ' why the check below tests both results and throws
                            ' InvalidProgramException if either is missing.
                            _reportType = Type.GetType(reader.GetString("ReportFullName"))
                            _reportPlatformType = Type.GetType(reader.GetString("PlatformFullName"))
                            If _reportType Is Nothing OrElse _reportPlatformType Is Nothing Then Throw New InvalidProgramException("Unable to create supporting transaction report objects")
                        End If

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
