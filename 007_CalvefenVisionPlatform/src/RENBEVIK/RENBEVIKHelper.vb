Imports System.Windows.Forms
Imports System.IO

Namespace RENBEVIK
Public Module RENBEVIKHelper

  Friend Function IsImportFile(ByVal File As String) As Boolean

    ' The prefix test is case-insensitive and applies to the file name only, not the folder. The
    ' length check stops Substring throwing on short names: "ebosgl01.xml" matches, but
    ' "RENBEVIK.xml" does not.
    Return (System.IO.Path.GetFileName(File).Length >= 6) AndAlso (System.IO.Path.GetFileName(File).Substring(0, 6).ToUpper = "EBOSGL")

  End Function

  Friend Function HasValidImportFiles() As Boolean

    ' An empty or missing folder counts as not valid, so there is never a successful check with
    ' nothing to import.
    If HasImportFiles() Then

      For Each FileName As String In ImportFiles()
        ' Any load, parse or lookup exception marks the whole set invalid, and the first failing
        ' file stops the loop.
        Try
          Dim Doc As XDocument = XDocument.Load(FileName)
          If Not IsValidCalvefenFile(Doc) Then Return False
          If Not IsValidSiteNo(Doc) Then Return False
          If Not AllSuppliersValid(Doc) Then Return False
        Catch ex As Exception
          Return False
        End Try
      Next

      Return True
    Else
      Return False
    End If

  End Function

  Public Function ImportInputPathExists() As Boolean

    Return DefaultInfo.GetCachedObject.ImportInputPathExists

  End Function

  Public Function ImportFilesExist() As Boolean

    Return Directory.EnumerateFiles(DefaultInfo.GetCachedObject.ImportInputPath).Any(Function(obj) IsImportFile(obj))

  End Function

  ''' <summary>
  ''' Retrieves a list of textfiles from the directory specified in the Default.ImportInputPath property
  ''' </summary>
  Public Function ImportFiles() As IEnumerable(Of String)

    Return Directory.EnumerateFiles(DefaultInfo.GetCachedObject.ImportInputPath).Where(Function(obj) IsImportFile(obj))

  End Function

  ''' <summary>
  ''' Test if the input path exists and has import files to process
  ''' </summary>
  ''' <remarks></remarks>
  Public Function HasImportFiles() As Boolean

    Return ImportInputPathExists() AndAlso ImportFilesExist()

  End Function

  ''' <summary>
  ''' Tests an xml document to see if it is valid calvefen import file
  ''' </summary>
  ''' <remarks></remarks>
  Public Function IsValidCalvefenFile(ByVal doc As XDocument) As Boolean

    ' A missing root element or TYPE attribute gives Nothing, which never equals "CALVEFEN". The
    ' comparison ignores case.
    Return doc.<HOFILE>?.@TYPE?.ToUpper = "CALVEFEN"

  End Function

  ''' <summary>
  ''' Tests the store attribute of th header record is for a valid store on the system
  ''' </summary>
  ''' <remarks></remarks>
  Public Function IsValidSiteNo(ByVal doc As XDocument) As Boolean

    ' Stores with non-numeric numbers are skipped, and numbers are compared as integers, so "007"
    ' matches "7". A non-numeric STORE value throws here, which HasValidImportFiles treats as an
    ' invalid file.
    Return DefaultInfo.GetCachedObject.StoreMaps.Where(Function(obj) IsNumeric(obj.StoreNumber)).Any(Function(obj) Convert.ToInt32(obj.StoreNumber.Trim) = Convert.ToInt32(SiteNo(doc)))

  End Function

  ''' <summary>
  ''' Returns the value of the store attribute in the header record of the file
  ''' </summary>
  ''' <remarks></remarks>
  Public Function SiteNo(ByVal doc As XDocument) As String

    Dim FileHOFile As IEnumerable(Of XElement) = doc.<HOFILE>
    If FileHOFile Is Nothing Then Return Nothing

    Dim Header As IEnumerable(Of XElement) = FileHOFile.<HEADER>
    If Header Is Nothing Then Return Nothing

    ' Only the first HEADER element is read. First throws when there is none.
    Dim HeaderDoc As XElement = Header.First
    If HeaderDoc Is Nothing Then Return Nothing

    ' Returns Nothing when the STORE attribute is absent; otherwise the value is trimmed.
    Return HeaderDoc.@STORE?.Trim


  End Function

  Public Function AllSuppliersValid(ByVal doc As XDocument) As Boolean

    Return InvalidSuppliers(doc).Count = 0

  End Function

  'Function will get all purchase transactions (from the file) and list all suppliers (from file) not in the codeset
  Public Function InvalidSuppliers(ByVal doc As XDocument) As IEnumerable(Of String)

    Dim Result As IEnumerable(Of String)

    ' Suppliers are checked only when both settings are on. Otherwise the result is empty and
    ' every file passes this check.
    If (DefaultInfo.GetCachedObject.ImportPurchaseTransactions = True) AndAlso (DefaultInfo.GetCachedObject.IncludeAllSuppliers = True) Then
      ' Distinct lists each unknown supplier once, however many transactions use it.
      Dim FileSupplierCodes As IEnumerable(Of String) = (From obj In doc.<HOFILE>.<TRANSACTION> Where obj.@appn_cd = "ISDI0011" Select obj.@sup_id).Distinct

      Dim DefineDataSupplierCodes As IEnumerable(Of String) = (From obj In Creditors.SupplierLookupInfoList.GetList() Select obj.Code)

      ' Except uses the default string comparer, so file codes must match defined codes exactly,
      ' including case.
      Result = FileSupplierCodes.Except(DefineDataSupplierCodes)

    Else
      Result = New List(Of String)
    End If

    Return Result


  End Function


End Module
End Namespace
