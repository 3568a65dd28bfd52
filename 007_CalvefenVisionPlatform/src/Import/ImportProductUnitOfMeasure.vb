' Builds SQL import batches that link products to units of measure from a mapped file. The list's
' fetch matches each row's product code and unit-of-measure code against lookup lists in parallel
' and gets a ProductUnitOfMeasureImport for each match. It then copies the remaining mapped
' columns onto that object, recording failures in InvalidValues. The base class re-checks rules on
' savable items and turns each one into its own transaction script, ending with one cache refresh.
Imports Csla
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Inventory
Imports sb = Calvefen.Vision.Platform
Imports System.Data.SqlClient
Imports System.Text


Namespace Import


#Region "Import Unit Of Measure Base"

    <Serializable()>
    Public Class ProductUnitOfMeasureImportBase
        Inherits CalvefenImportBase(Of ProductUnitOfMeasureImportList, ProductUnitOfMeasureImport)

#Region "Properties"

        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                ' Access is checked against ProductImportBase's type name, not this class's, so
                ' viewing this import needs the product import's permission.
                Return Platform.Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Product"
            End Get
        End Property

#End Region

#Region "Methods"

        Public Overrides Function GetScripts() As List(Of String)
            Dim listScripts As New List(Of String)
            ' The |COLUMNS| placeholder is replaced per item with that item's mapped values.
            Dim script = String.Format("EXEC {0} |COLUMNS| ", "[ic].[importProductUnitOfMeasure]")
            Dim updateCache = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")
            ' This text uses @ProductId, so each batch must declare that variable before appending
            ' it.
            Dim updateChangeLog = String.Format("EXEC {0} 'ic', 'Product', @ProductId, @ProductId, 'U'", "[admin].[changeLogMassUpdate]")

            ' Keys are the product codes that already got a change-log call; for example, two unit
            ' rows for product 12 give the call only in the first of their scripts.
            Dim productDictionary As New Dictionary(Of Integer, String)

            'iterate all data and build scripts
            For Each uomImport In _previewData

                ' Items that are not savable produce no script but still advance the progress
                ' callback below.
                If uomImport.IsSavable Then
                    'start scripting
                    Dim sb As New System.Text.StringBuilder

                    'begin
                    sb.AppendLine("BEGIN")
                    'begin transaction
                    sb.AppendLine("BEGIN TRAN")
                    ' Every item's script is a separate batch, so each one declares its own
                    ' @ProductId.
                    sb.AppendLine(String.Format("DECLARE @ProductId AS INTEGER = {0}", uomImport.ProductCode))


                    If Not productDictionary.ContainsKey(uomImport.ProductCode) Then
                        productDictionary.Add(uomImport.ProductCode, uomImport.ProductCode.ToString)
                        sb.AppendLine(updateChangeLog)
                    End If


                    'create command
                    Dim newScript As String

                    ' The parameter names are passed as text, so the insert references
                    ' @LastModifiedBy and @ApplicationKey rather than literal values.
                    newScript = script.Replace("|COLUMNS|", BuildInsertString(Mappings, uomImport, "@LastModifiedBy", "@ApplicationKey"))
                    sb.AppendLine(newScript)

                    'commit transaction
                    sb.AppendLine("COMMIT TRAN")

                    'close tags
                    sb.AppendLine("END")
                    listScripts.Add(sb.ToString)

                End If

                'notifies the progress on screen
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            Next

            'update cache
            listScripts.Add(updateCache)

            ' The cache refresh always comes last, after every item script; if nothing is savable,
            ' it is the only entry.
            Return listScripts
        End Function

#End Region

#Region "Overrides"

        Public Overrides Sub DoCheckRulesWithLocking()

            ' ToList takes a snapshot of the savable items, and only those are re-validated with
            ' the OnUpdate rule state.
            For Each uomImport In (From obj In GetPreviewData Where obj.IsSavable).ToList
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
                uomImport.CheckRules(ValidationRuleState.OnUpdate)
            Next
        End Sub


#End Region

    End Class

#End Region


#Region "UnitOfMeasure Import List"

    <Serializable()>
    Public Class ProductUnitOfMeasureImportList
        Inherits CalvefenBusinessListBase(Of ProductUnitOfMeasureImportList, ProductUnitOfMeasureImport)

#Region "Data Access"


#Region "Fetch"


        Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)

            ' List-change notifications are turned off during the bulk adds and turned back on
            ' once the loop finishes.
            RaiseListChangedEvents = False

            ' First throws if the mappings have no ProductCode or UnitOfMeasure property, so both
            ' key columns are required.
            Dim codeColumn As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("ProductCode")).FileColumn
            Dim uomColumn As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("UnitOfMeasure")).FileColumn

            'get lookups lists
            Dim productList = CalvefenReadOnlyListBase(Of ProductLookupInfoList, ProductLookupInfo).GetList
            Dim uomLookups = CalvefenReadOnlyListBase(Of UnitOfMeasureLookupInfoList, UnitOfMeasureLookupInfo).GetList

            ' Rows run concurrently, which is why AddAsync is used; items may not keep the file's
            ' row order.
            Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions() With {.MaxDegreeOfParallelism = Calvefen.Vision.Platform.Common.DefaultManager.GetManager.CM.MaxParallelDup}, Sub(item)

                'get individual fields
                Dim productCode As String = Convert.ToString(item(codeColumn))
                Dim uomCode As String = Convert.ToString(item(uomColumn))

                'get uomlookup
                If Not String.IsNullOrWhiteSpace(productCode) AndAlso Not String.IsNullOrWhiteSpace(uomCode) Then

                    ' Codes must match exactly, and rows whose product or unit code is not found
                    ' are skipped without any message.
                    Dim uom As UnitOfMeasureLookupInfo = uomLookups.FirstOrDefault(Function(o) o.Code = uomCode)
                    Dim product As ProductLookupInfo = productList.FirstOrDefault(Function(o) o.Code = productCode)

                    'check for valid uom
                    If product IsNot Nothing AndAlso uom IsNot Nothing Then

                        Dim uomImport As ProductUnitOfMeasureImport = ProductUnitOfMeasureImport.GetUnitOfMeasure(product.Id, uom.Id, Not criteria.UpdateOnly)


                        'check not new only
                        If criteria.UpdateOnly And uomImport.Id <= 0 Then Exit Sub
                        If criteria.UpdateOnly And uomImport.IsNew Then Exit Sub

                        ' SetValue gets this delegate so it can report a bad value against this
                        ' specific item.
                        Dim action As New Action(Of String, String)(AddressOf uomImport.InvalidValues.Add)

                        ' The item is added before its fields are set, so it stays in the list
                        ' even when a mapping fails.
                        AddAsync(uomImport)

                        For Each map In criteria.Mappings.SelectedMappings

                            'check for empty fields
                            If Not String.IsNullOrWhiteSpace(map.FileColumn) AndAlso item(map.FileColumn) IsNot Nothing Then

                                'match fields with controls
                                If Not (map.FileColumn.Equals(codeColumn) Or map.FileColumn.Equals(uomColumn)) Then

                                    Dim value As String = Convert.ToString(item(map.FileColumn))
                                    Dim formattedValue As String = value

                                    Try
                                        map.SetValue(Of ProductUnitOfMeasureImport)(uomImport, value, formattedValue, action, map.ImportClassProperty)

                                    Catch ex As System.Exception
                                        ' An exception is recorded under the property name, and
                                        ' the loop goes on to the next mapping.
                                        uomImport.InvalidValues.Add(map.ImportClassProperty, ex.Message)

                                    End Try

                                End If
                            End If

                        Next

                    End If

                End If

            End Sub)

            RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
