' An editable child list of contract labour charge rates under a Contract, fetched with one query
' by contract id. It also serves a generic import/export feature through a three-column DataTable.
' ExportData writes one row per item and turns labour-rate ids into upper-case codes. ImportLines
' checks the columns and parses each row, then updates the item with the same labour rate and
' charge type or adds a new one. It removes rows that succeed and writes an Error column on rows
' that fail, then calls ApplyEdit on the owning Contract.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common

    <Serializable()>
    Public NotInheritable Class ContractLabourChargeRateList
        Inherits CalvefenBusinessListBase(Of ContractLabourChargeRateList, ContractLabourChargeRate)
        Implements IImportableList


#Region " Business Properties and Methods "

        Friend ReadOnly Property RootParent() As Contract
            Get
                Return TryCast(Me.Parent, Contract)
            End Get
        End Property

        Protected Overrides Function AddNewCore() As Object

            ' The item is added before it is returned, so AddNew hands back an item that is
            ' already in the list, and its LineNumber and RootParent work straight away.
            Dim newItem As ContractLabourChargeRate = ContractLabourChargeRate.NewObject()

            Me.Add(newItem)

            Return newItem

        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As ContractLabourChargeRate)

            MyBase.InsertItem(index, item)

        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ContractId As Int32) As ContractLabourChargeRateList
            ' FetchChild passes ContractId to the Child_Fetch below.
            Return DataPortal.FetchChild(Of ContractLabourChargeRateList)(ContractId)
        End Function

        Friend Shared Function NewList() As ContractLabourChargeRateList
            Return DataPortal.CreateChild(Of ContractLabourChargeRateList)()
        End Function

        Private Sub Child_Fetch(ContractId As Int32)

            Using mg As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = mg.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names are fixed literals formatted into the text; only
                    ' the contract id goes in as a parameter.
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[ContractLabourChargeRate]", "ContractId")

                    cmd.Parameters.AddWithValue("@Id", ContractId)

                    Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While sdr.Read()

                            ' Each reader row becomes a child through
                            ' ContractLabourChargeRate.GetObject, which reads the current row by
                            ' column name.
                            Dim newObject As ContractLabourChargeRate = ContractLabourChargeRate.GetObject(sdr)
                            Me.Add(newObject)

                        Loop

                    End Using
                End Using
            End Using

        End Sub

#End Region

#Region " Import "

        ''' <summary>
        ''' These column names are shared by the template, the export, the column check and the
        ''' import parsing.
        ''' </summary>
        Public Class ImportFormat
            Public Const LABOUR_RATE As String = "LabourRate"
            Public Const CHARGE_TYPE As String = "ChargeType"
            Public Const CHARGE_RATE As String = "ChargeRate"
        End Class


        Public ReadOnly Property CanImportLines As Boolean Implements IImportableList.CanImportLines
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ImportLinesLayout As DataTable Implements IImportableList.ImportLinesLayout
            Get
                Return GetTemplate()
            End Get
        End Property

        ''' <summary>
        ''' The labour rate travels as a text code, the charge type as an enum name and the charge
        ''' rate as a Decimal.
        ''' </summary>
        Private Function GetTemplate() As DataTable

            Dim issuesDT As DataTable = New DataTable()

            With issuesDT.Columns

                .Add(ImportFormat.LABOUR_RATE, GetType(String))
                .Add(ImportFormat.CHARGE_TYPE, GetType(String))
                .Add(ImportFormat.CHARGE_RATE, GetType(Decimal))

            End With

            Return issuesDT

        End Function

        Public Function ExportData() As DataTable Implements IImportableList.ExportData

            Dim dt As DataTable = GetTemplate()

            Dim LabourRateLookupList = JobCosting.LabourRateLookupInfoList.GetList().Cast(Of ILookupInfo).ToList()
            ' The dictionary maps lookup Id to upper-case code; ToDictionary throws if the lookup
            ' list has the same Id twice.
            Dim LabourRateDic = LabourRateLookupList.ToDictionary(Function(e) e.Id, Function(k) k.Code.ToUpper())

            For Each ce In Me
                Dim code = ""
                ' If the id is not in the lookup, TryGetValue resets code to Nothing, so that
                ' row's labour-rate cell is left empty.
                LabourRateDic.TryGetValue(ce.LabourRate, code)
                ' ChargeType.ToString writes the enum member name, which is the form the import
                ' reads back with ParseEnum.
                dt.Rows.Add(code, ce.ChargeType.ToString(), ce.ChargeRate)
            Next ce

            Return dt

        End Function

        Private Sub ValidateDataTable(lines As DataTable)

            Dim cols As DataColumnCollection = lines.Columns

            Dim missingCols As String = ""

            If (Not cols.Contains(ImportFormat.LABOUR_RATE)) Then
                ' Each missing name is appended with a trailing comma.
                missingCols = String.Format("{0}{1},", missingCols, ImportFormat.LABOUR_RATE)
            End If
            If (Not cols.Contains(ImportFormat.CHARGE_TYPE)) Then
                missingCols = String.Format("{0}{1},", missingCols, ImportFormat.CHARGE_TYPE)
            End If
            If (Not cols.Contains(ImportFormat.CHARGE_RATE)) Then
                missingCols = String.Format("{0}{1},", missingCols, ImportFormat.CHARGE_RATE)
            End If

            If Not String.IsNullOrWhiteSpace(missingCols) Then
                ' Substring drops the final comma; for example, "ChargeType,ChargeRate," becomes
                ' "ChargeType,ChargeRate".
                Throw New System.Exception($"Error in import file.{Environment.NewLine} The following required column(s) could not be found : {missingCols.Substring(0, missingCols.Length - 1)}")
            End If

        End Sub

        Public Sub ImportLines(ImportLines As DataTable) Implements IImportableList.ImportLines
            ' CanImportLines always returns True here, so this exit is never taken.
            If (Not CanImportLines) Then Exit Sub

            ' The column check runs before the table is changed, so a file with a missing column
            ' throws with no Error column added.
            Call ValidateDataTable(ImportLines)

            Dim labRateDict = JobCosting.LabourRateLookupInfoList.GetDictionary()

            Dim col As New DataColumn("Error", GetType(String))
            ' The Error column is added to the caller's table; a table that already has an Error
            ' column makes Columns.Add throw.
            ImportLines.Columns.Add(col)

            ' rowIndex is the current row's position in ImportLines.Rows. Rows that succeed are
            ' removed and only failed rows advance the index. For rows A ok, B failed, C ok: A is
            ' removed at 0, B gets its error at 0 and rowIndex becomes 1, then C is removed at 1.
            Dim rowIndex As Int32 = 0
            Dim raiseEvents As Boolean = MyBase.RaiseListChangedEvents

            Try

                ' List-changed events are suppressed for the whole import and restored in the
                ' Finally block.
                MyBase.RaiseListChangedEvents = False

                Dim rateChargeItem As ContractLabourChargeRate = Nothing

                Using sdr As New Core.Data.ExtendedSafeDataReader(ImportLines.CreateDataReader())

                    Do While sdr.Read()

                        Dim result As New Text.StringBuilder

                        result.Clear()

                        Try
                            Dim labourRateValue As String = "", chargeTypeValue As String = ""
                            ' ParseInteger resolves the labour-rate code through labRateDict;
                            ' parse problems from all three fields are appended to result.
                            Dim labourRate = sdr.ParseInteger(ImportFormat.LABOUR_RATE, result, labRateDict, labourRateValue)
                            Dim chargeType = sdr.ParseEnum(Of Enumerations.ContractChargeType?)(ImportFormat.CHARGE_TYPE, result, chargeTypeValue)
                            Dim ChargeRate = sdr.ParseDecimal(ImportFormat.CHARGE_RATE, result)

                            ' Matching and assignment happen only when all three fields parsed
                            ' without a message.
                            If (result.Length <= 0) Then

                                Dim newCreated As Boolean = False

                                Try
                                    ' Matching on labour rate plus charge type means a re-imported
                                    ' row updates the existing item in place instead of adding a
                                    ' duplicate.
                                    rateChargeItem = Me.FirstOrDefault(Function(o)
                                                                           Return o.LabourRate = labourRate.Value And
                                                                                  o.ChargeType = chargeType.Value
                                                                       End Function)

                                    If (rateChargeItem Is Nothing) Then
                                        rateChargeItem = Me.AddNew
                                        newCreated = True
                                    End If

                                    ' Each field is assigned only when CheckReadOnly returns True
                                    ' for that column and item.
                                    If (Commands.CommonCommands.CheckReadOnly(result, ImportFormat.LABOUR_RATE, rateChargeItem, labourRate)) Then
                                        rateChargeItem.LabourRate = labourRate
                                    End If

                                    If (Commands.CommonCommands.CheckReadOnly(result, ImportFormat.CHARGE_TYPE, rateChargeItem, chargeType)) Then
                                        rateChargeItem.ChargeType = chargeType
                                    End If

                                    If (Commands.CommonCommands.CheckReadOnly(result, ImportFormat.CHARGE_RATE, rateChargeItem, ChargeRate)) Then
                                        rateChargeItem.ChargeRate = ChargeRate
                                    End If

                                    If (result.Length = 0) Then
                                        ' A fully successful row is removed from the input table,
                                        ' so the rows left at the end are the failed ones.
                                        ImportLines.Rows.RemoveAt(rowIndex)
                                    Else
                                        If newCreated Then
                                            ' A failed row takes back an item it had just added,
                                            ' but an existing item keeps any fields already
                                            ' assigned.
                                            Me.Remove(rateChargeItem)
                                        End If
                                    End If
                                Catch ex As System.Exception
                                    If newCreated Then
                                        Me.Remove(rateChargeItem)
                                    End If
                                    ' An exception during assignment is recorded on the row, and a
                                    ' newly added item is removed first.
                                    result.AppendLine(ex.Message)
                                End Try
                            End If
                        Catch ex As System.Exception
                            result.AppendLine(ex.Message)
                        End Try

                        If (result.Length > 0) Then
                            ' The failed row keeps its data and gets the collected messages in
                            ' Error.
                            ImportLines.Rows(rowIndex)(col) = result.ToString
                            rowIndex = rowIndex + 1
                        End If

                    Loop

                End Using

            Finally
                ' The caller's event setting is restored even if parsing or assignment throws.
                MyBase.RaiseListChangedEvents = raiseEvents
            End Try

            ' The list must be parented by a Contract here, or RootParent is Nothing and this call
            ' throws.
            RootParent.ApplyEdit()

        End Sub

#End Region


    End Class

End Namespace
