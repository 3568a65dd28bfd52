' Binds a licence to one SQL Server instance and database by storing both names and comparing
' them, ignoring case, with what the common connection reports. A private CSLA command opens that
' connection through ConnectionManager. It takes the database name from the connection and the
' server name from SELECT @@SERVERNAME. Validate and the two shared lookup functions each run this
' command afresh. Validate passes only when both names match, and InvalidConstraintInfo reports
' the licensed server name when they do not.
Imports System.Xml
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data

Namespace Licensing.ConstraintTypes

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing.ConstraintTypes
    ''' Class	 : SqlServerConstraint
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    '''   Constrains the company licence to a single SQL server.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class SqlServerConstraint
        Inherits ConstraintBase

#Region " SqlServerConstraint - Member Variables "

        ''' <summary>
        ''' Both names start empty so the setters and Validate can call Equals and ToUpper on them
        ''' before any XML is loaded.
        ''' </summary>
        Private _SqlServerName As String = String.Empty
        Private _databaseName As String = String.Empty

#End Region

#Region " SqlServerConstraint - Constructor "

        ''' <exclude /> 
        Friend Sub New()
            _Name = "SQL Server Constraint"
            _Description = "The SQL Server Constraint constrains the user to a specified SQL Server."
            _InValidMessage = "The SQL Server name is invalid."
        End Sub

#End Region

#Region " SqlServerConstraint - Public Properties  "

        ''' <summary>
        ''' Gets or sets the SQL Server.
        ''' </summary>
        ''' 
        Public Property SqlServerName() As String

            Get

                Return Me._SqlServerName

            End Get

            Set(ByVal Value As String)

                ' Only a real change raises the dirty flag.
                If Me._SqlServerName.Equals(Value) = False Then

                    Me._SqlServerName = Value
                    Me._IsDirty = True

                End If

            End Set

        End Property

        ''' <summary>
        ''' Gets or sets the name of the database.
        ''' </summary>
        ''' 
        Public Property DatabaseName() As String

            Get

                Return Me._databaseName

            End Get

            Set(ByVal Value As String)

                If Me._databaseName.Equals(Value) = False Then

                    Me._databaseName = Value

                End If

            End Set

        End Property
#End Region

#Region " ConstraintBase - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides Sub FromXml(ByVal XmlData As String)

            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)
            ' If the root element is not Constraint, this returns Nothing and the node overload
            ' throws ArgumentNullException.
            Me.FromXml(doc.SelectSingleNode("/Constraint"))

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub FromXml( _
            ByVal ItemNode As XmlNode)

            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Get the SQL Server Name.
            Dim labelNode As XmlNode = ItemNode.SelectSingleNode("SqlServerName/text()")

            ' Each element is optional. A missing one keeps the current value of its field and
            ' does not affect the other field.
            If labelNode IsNot Nothing Then
                _SqlServerName = labelNode.Value
            End If

            ' Get the Database Name.
            labelNode = ItemNode.SelectSingleNode("DatabaseName/text()")

            If labelNode IsNot Nothing Then
                _databaseName = labelNode.Value
            End If

        End Sub

        ''' <exclude /> 
        Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint

            Get

                If Me.Validate() = False Then
                    ' Only the server name is reported, even when the mismatch is in the database
                    ' name.
                    Return New InvalidSiteLicenseConstraint(Me._Name, Me._SqlServerName, InvalidSiteLicenseConstraintTypes.SqlServerName)
                Else
                    Return Nothing
                End If


            End Get

        End Property

        ''' <exclude /> 
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                .WriteStartElement("Constraint")
                .WriteElementString("Name", _Name)
                .WriteElementString("Type", Me.GetType().ToString())
                .WriteElementString("Description", _Description)
                ' These element names match the ones FromXml selects, so written data reads back
                ' into the same fields.
                .WriteElementString("SqlServerName", _SqlServerName)
                .WriteElementString("DatabaseName", _databaseName)
                .WriteEndElement()

            End With

        End Sub

#End Region

#Region " ConstraintBase - Validation and Constraint Checking Logic "

        ''' <exclude /> 
        Friend Overrides Function Validate() As Boolean

            ' One command supplies both names, so the server and the database come from a single
            ' connection.
            Dim constraintInfo As GetSqlServerNameCommand = DataPortal.Execute(Of GetSqlServerNameCommand)(New GetSqlServerNameCommand)

            ' Both comparisons must pass. A licence for SQL01 and Sales matches sql01 and SALES,
            ' but the right server with a different database fails.
            If Me._SqlServerName.ToUpper.Equals _
                       (constraintInfo.SqlServerName.ToUpper) AndAlso _
                Me._databaseName.ToUpper.Equals _
                                (constraintInfo.DatabaseName.ToUpper) _
           Then
                Return True
            Else
                Return False
            End If

        End Function

#End Region

#Region " SqlServerConstraint - Retrieval Commands  "

        ''' <exclude /> 
        Friend Shared Function GetCommonSqlServerName() As String
            ' Each shared function runs its own command, so calling both opens the connection and
            ' queries it twice.
            Return DataPortal.Execute(Of GetSqlServerNameCommand)(New GetSqlServerNameCommand).SqlServerName
        End Function

        ''' <exclude /> 
        Friend Shared Function GetCommonDatabaseName() As String
            Return DataPortal.Execute(Of GetSqlServerNameCommand)(New GetSqlServerNameCommand).DatabaseName
        End Function

        ''' <exclude /> 
        <Serializable()> _
        Private Class GetSqlServerNameCommand
            Inherits CommandBase

            Private _SqlServerName As String = String.Empty
            Private _databaseName As String

            Public ReadOnly Property SqlServerName() As String
                Get
                    Return Me._SqlServerName
                End Get
            End Property

            Public ReadOnly Property DatabaseName() As String
                Get
                    Return Me._databaseName
                End Get
            End Property

            ' DataPortal Implementation Methods.
            Protected Overrides Sub DataPortal_Execute()

                ' The Using block disposes the manager when it finishes. Which server and database
                ' GetCommonManager connects to is decided outside this class.
                Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager()
                    ' Database is the current database of the open connection.
                    Me._databaseName = mgr.Connection.Database

                    Using cmd As SqlCommand = mgr.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = "SELECT @@SERVERNAME"
                        ' Convert.ToString turns a NULL @@SERVERNAME into an empty string, and
                        ' upper-casing here keeps GetCommonSqlServerName's result in the same case
                        ' that Validate compares.
                        Me._SqlServerName = Convert.ToString(cmd.ExecuteScalar).ToUpper
                    End Using

                End Using

            End Sub

        End Class

#End Region

    End Class

End Namespace
