' Validates tax identifiers, SWIFT codes and IBANs as CSLA rule handlers. Each public method takes
' the business object and RuleArgs, reads the named property through CallByName, and returns False
' with e.Severity and e.Description set when the value fails. ValidTaxFileNumber picks one private
' national check from the database country held by the user default manager, so the same property
' is checked as an ABN, IRD, Irish or UK number depending on that setting. ValidIBAN delegates to
' CheckIBAN, which reports through a StatusData object and looks up per-country lengths and
' patterns in a shared IBANData table built on first use. Empty values pass every public rule.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Primitive
Imports System.Text.RegularExpressions

Namespace Validation

    Public Class CountryRules

#Region " Class Declarations "

        ''' <summary>
        ''' One row of the IBAN table: a three-letter country code, the two-letter prefix the IBAN
        ''' starts with, the full IBAN length, a pattern for the characters after the first four,
        ''' and a display layout.
        ''' </summary>
        Private Class IBANData

            Private __CountryCode As String
            Public ReadOnly Property CountryCode() As String
                Get
                    Return Me.__CountryCode
                End Get
            End Property

            Private __IBANCountryCode As String
            ''' <summary>
            ''' CheckIBAN finds a row by comparing this value with the first two characters of the
            ''' uppercased, space-free IBAN.
            ''' </summary>
            Public ReadOnly Property IBANCountryCode() As String
                Get
                    Return Me.__IBANCountryCode
                End Get
            End Property

            Private __Length As Int32
            ''' <summary>
            ''' Total IBAN length, including the two-letter prefix and the two check digits;
            ''' CheckIBAN rejects any other length once spaces are removed.
            ''' </summary>
            Public ReadOnly Property Length() As Int32
                Get
                    Return Me.__Length
                End Get
            End Property

            Private __RegexStructure As String
            ''' <summary>
            ''' Matched with Regex.IsMatch against the IBAN minus its first four characters; the
            ''' pattern has no anchors, so a match anywhere in that remainder is enough.
            ''' </summary>
            Public ReadOnly Property RegexStructure() As String
                Get
                    Return Me.__RegexStructure
                End Get
            End Property

            Private __Layout As String
            Public ReadOnly Property Layout() As String
                Get
                    Return Me.__Layout
                End Get
            End Property

            Public Sub New(ByVal CountryCode As String, ByVal IBANCountryCode As String, ByVal Length As Int32, ByVal RegexStructure As String, ByVal Layout As String)
                Me.__CountryCode = CountryCode
                Me.__IBANCountryCode = IBANCountryCode
                Me.__Length = Length
                Me.__RegexStructure = RegexStructure
                Me.__Layout = Layout
            End Sub

        End Class

        ''' <summary>
        ''' Result of CheckIBAN: Valid decides the rule outcome, and Message becomes the rule
        ''' description when Valid is False.
        ''' </summary>
        Private Class StatusData

            Private __Valid As Boolean
            Public ReadOnly Property Valid() As Boolean
                Get
                    Return Me.__Valid
                End Get
            End Property

            Private __Message As String
            Public ReadOnly Property Message() As String
                Get
                    Return Me.__Message
                End Get
            End Property

            Public Sub New(ByVal Valid As Boolean, ByVal Message As String)
                Me.__Valid = Valid
                Me.__Message = Message
            End Sub

        End Class

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Private so the class is never instantiated; every member is Shared and used through the
        ''' class name.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' CSLA rule handler for a tax number property. The check applied depends on the database
        ''' country: AUS uses the ABN check, NZL the IRD check, IRL the Irish check and GBR the UK
        ''' check.
        ''' </summary>
        Public Shared Function ValidTaxFileNumber(ByVal target As Object, ByVal e As RuleArgs) As Boolean

            ' A missing or empty value passes here, so the country checks below only see non-empty
            ' text; Convert.ToString turns Nothing into an empty string.
            If String.IsNullOrEmpty(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))) = True Then Return True

            ' The country comes from the user default manager, not from target, so the same object
            ' can be judged differently under different database countries.
            Dim country As String = Common.UserDefaultManager.GetManager.CM.DatabaseCountry

            If country = CountryInfo.AUS.Code Then
                Return CountryRules.ValidABN(target, e)
            ElseIf country = CountryInfo.NZL.Code Then
                Return CountryRules.ValidIRD(target, e)
            ElseIf country = CountryInfo.IRL.Code Then
                Return CountryRules.ValidIrishTaxNumber(target, e)
            ElseIf country = CountryInfo.GBR.Code Then
                Return CountryRules.ValidUKTaxNumber(target, e)
            End If

            ' Countries without a rule accept any value.
            Return True

        End Function

        ''' <summary>
        ''' Format check only; no check-digit calculation is done for UK numbers.
        ''' </summary>
        Private Shared Function ValidUKTaxNumber(ByVal target As Object, ByVal e As RuleArgs) As Boolean

            If target IsNot Nothing Then

                Dim TaxNumber As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim
                ' Severity is set to Error before the test and lowered to Warning only on failure,
                ' so a failed UK number is reported as a warning rather than an error.
                e.Severity = RuleSeverity.Error
                ' Example: GB 123 4567 89 has 14 characters: GB, then word-character groups of 3,
                ' 4 and 2, each preceded by a single space, so it passes. The same number without
                ' spaces is 11 characters long and fails.
                If (TaxNumber.Length <> 14 OrElse Not System.Text.RegularExpressions.Regex.Match(TaxNumber, "^GB\ \w{3} \w{4} \w{2}").Success) Then
                    Dim name As String = "Number"

                    If target.GetType Is GetType(Common.Company) Then
                        name = "VAT Number"
                    ElseIf target.GetType Is GetType(Debtors.Customer) Then
                        name = "Tax Number"
                    End If

                    e.Severity = RuleSeverity.Warning
                    e.Description = "The tax number may not be valid for the UK."
                    Return False
                End If

            End If
            Return True

        End Function

        ''' <summary>
        ''' 8 digits number and one or two letters in a company number (8 to 9 characters) or
        ''' 7 digits and one or two letters for self-assessment or
        ''' 7 digits and "w" at the start of the number for VAT
        ''' Ex: 1A23456B, 12345678AB, 0A12345B, W1234567
        ''' </summary>
        Private Shared Function ValidIrishTaxNumber(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            ' isValid starts True and is cleared by any failing branch; errMessage carries the
            ' reason that is appended to the description.
            Dim errMessage As String = String.Empty
            Dim isValid As Boolean = True

            If target IsNot Nothing Then
                Dim TaxNumber As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim
                ' Error is the default severity; a failure below lowers it to Warning before
                ' returning False.
                e.Severity = RuleSeverity.Error

                If System.Text.RegularExpressions.Regex.Match(TaxNumber, "^IE\d{7}[a-zA-Z]{1,2}$").Success Then
                    ' This is the new (June 2013) format for tax numbers.
                    ' Starts with IE followed by 7 digits & 1 or 2 characters
                    ' Trim the starting IE before validating the check digit
                    If Not CheckMod23Irish(TaxNumber.Substring(2)) Then
                        errMessage = "Check digit is wrong."
                        isValid = False
                    End If
                ElseIf System.Text.RegularExpressions.Regex.Match(TaxNumber, "^IE\d[a-zA-Z]\d{5}?[a-zA-Z]$").Success Then
                    ' This is the previous format.
                    ' Starts with a digit, followed by a character then 5 digits and 1 character.
                    ' Pad with a 0 (zero) and shift the character..
                    Dim checkAgainstNumber As String = TaxNumber.Replace("IE", String.Empty)
                    ' After IE is removed, for example from IE1A23456B, the five digits at index
                    ' 2, the leading digit and the final letter are rearranged behind a 0 into
                    ' 0234561B. This gives the seven digits and check letter that CheckMod23Irish
                    ' expects; the letter at index 1 is not part of the check.
                    checkAgainstNumber = "0" + checkAgainstNumber.Substring(2, 5) + checkAgainstNumber.Substring(0, 1) + checkAgainstNumber.Substring(7, 1)
                    If Not CheckMod23Irish(checkAgainstNumber) Then
                        errMessage = "Check digit is wrong."
                        isValid = False
                    End If
                Else
                    ' Anything not starting with IE in one of the two patterns fails, including
                    ' numbers typed without the IE prefix.
                    errMessage = "It must be in proper format."
                    isValid = False
                End If

                If Not isValid Then
                    Dim name As String = "Number"

                    If target.GetType Is GetType(Common.Company) Then
                        name = "Company Number"
                    ElseIf target.GetType Is GetType(Debtors.Customer) Then
                        name = "Tax Number"
                    End If

                    ' Failures are reported as warnings, with the label chosen from the type of
                    ' target and the reason from the failed branch, e.g. "The Tax Number is not
                    ' valid for Ireland. Check digit is wrong."
                    e.Severity = RuleSeverity.Warning
                    e.Description = String.Format("The {0} is not valid for Ireland. {1}", name, errMessage)
                End If

            End If

            Return isValid
        End Function

        ''' <summary>
        ''' Irish check-letter test on a string whose first seven characters are digits and whose
        ''' eighth is the check letter, with an optional ninth letter. Callers guarantee this shape,
        ''' since Convert.ToInt32 would throw on a letter in the first seven places.
        ''' </summary>
        Private Shared Function CheckMod23Irish(ByVal TaxNumber As String) As Boolean
            Dim MaxLength As Integer = TaxNumber.Length
            Dim Sum As Integer = 0
            Dim Remainder As Integer
            Dim CheckCharacter As String = ""

            ' Weights run from 8 down to 2 across the seven digits. Example: 1234567 gives
            ' 8+14+18+20+20+18+14 = 112.
            For z As Integer = 0 To 6
                Sum += Convert.ToInt32(TaxNumber.Substring(z, 1)) * (8 - z)
            Next

            If MaxLength = 9 Then
                ' A ninth letter counts as its alphabet position (A = 1) times 9; with a trailing
                ' A, 112 becomes 121.
                Sum += (Asc(TaxNumber.Substring(8).ToUpper) - 64) * 9
            End If

            Remainder = Sum Mod 23
            ' A remainder of 0 maps to 23, so the check letter is always one of A to W: 112 mod 23
            ' = 20 gives T, and 121 mod 23 = 6 gives F.
            Remainder = Convert.ToInt32(IIf(Remainder = 0, 23, Remainder))

            CheckCharacter = Chr(64 + Remainder).ToString

            ' Only the eighth character is compared, case-insensitively, so 1234567T and 1234567t
            ' both pass.
            Return (CheckCharacter = TaxNumber.Substring(7, 1).ToUpper)
        End Function

        ''' <summary>
        ''' True if target has passed the check agains an ABN 11.
        ''' The primary ABN code.
        ''' </summary>
        ''' <remarks>If passed value is not the ABN format (11 digits), business rules broken.</remarks>
        Private Shared Function ValidABN(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            ' Separators are stripped, the first digit is reduced by one, and the eleven digits
            ' are weighted 10, 1, 3, 5 and so on up to 19; the number is valid when the weighted
            ' sum is a multiple of 89.
            If target IsNot Nothing Then

                ' Hyphens, dots, commas, semicolons, colons and spaces are removed, so 51 824 753
                ' 556 and 51-824-753-556 are checked as the same digits.
                Dim abn As String = Regex.Replace(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim, "[-.,;: ]", "")
                Dim weighting As Integer() = New Integer() {10, 1, 3, 5, 7, 9, 11, 13, 15, 17, 19}
                Dim total As Integer

                e.Severity = RuleSeverity.Error

                If abn.Length >= 1 Then
                    Dim firstDigit As Integer = 0
                    ' A first character that is not a digit leaves firstDigit at 0, the same as a
                    ' leading 0; either way the prefix becomes -1, which the length and digit
                    ' checks below reject.
                    Integer.TryParse(abn.Substring(0, 1), firstDigit)
                    abn = String.Format("{0}{1}", firstDigit - 1, abn.Substring(1))
                End If

                ' Only exactly eleven digits reach the checksum; input that is empty after
                ' stripping also lands in the else branch.
                If abn.Length = 11 AndAlso Regex.Match(abn, "^\d{11}").Success Then

                    total = 0
                    For i As Integer = 0 To abn.Length - 1
                        total += Convert.ToInt32(abn.Substring(i, 1)) * weighting(i)
                    Next

                    ' Example: 51 824 753 556 becomes 41824753556, and 4×10 + 1×1 + 8×3 + 2×5 +
                    ' 4×7 + 7×9 + 5×11 + 3×13 + 5×15 + 5×17 + 6×19 = 534 = 6 × 89, so it passes.
                    If (total Mod 89) <> 0 Then

                        e.Description = "The ABN is not valid."
                        Return False
                    End If
                Else
                    e.Description = "The ABN is not valid, it must be 11 digits."
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' True if target has passed the check agains IRD number.
        ''' 8 digits number in IRD no.(9 digits) or 7 digits for self-assessment.
        ''' </summary>
        ''' <remarks>If passed value is not the IRD format (8 or 9 digits), business rules broken.</remarks>
        Private Shared Function ValidIRD(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            ' After stripping the same separators as the ABN check, an 8- or 9-digit value in
            ' range has its last digit taken as the check digit and the rest weighted. A second
            ' set of weights is tried only when the first set gives a computed check of 10.
            If target IsNot Nothing Then

                Dim ird As String = Regex.Replace(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim, "[-.,;: ]", "")
                Dim weighting As Integer() = New Integer() {3, 2, 7, 6, 5, 4, 3, 2}
                Dim CheckNumber As Integer
                Dim total As Integer

                e.Severity = RuleSeverity.Error
                ' The length test, together with the anchored digit patterns, means the whole
                ' value must be digits.
                If (ird.Length = 8 OrElse ird.Length = 9) AndAlso (Regex.Match(ird, "^\d{8}").Success OrElse Regex.Match(ird, "^\d{9}").Success) Then
                    ' The range excludes 8-digit values with a leading zero (under 10,000,000) and
                    ' 9-digit values above 150,000,000.
                    If Convert.ToInt32(ird) < 10000000 OrElse Convert.ToInt32(ird) > 150000000 Then
                        e.Description = "The IRD is not valid."
                        Return False
                    End If

                    ' Example: 49-091-850 strips to 49091850, with check digit 0 and base 4909185.
                    CheckNumber = Convert.ToInt32(ird.Substring(ird.Length - 1))
                    ird = ird.Substring(0, ird.Length - 1)

                    ' An 8-digit input leaves seven base digits, which are left-padded to eight so
                    ' both lengths use the same eight weights; 4909185 becomes 04909185.
                    If ird.Length = 7 Then
                        ird = "0" & ird
                    End If

                    ' Primary weights on 04909185: 0×3 + 4×2 + 9×7 + 0×6 + 9×5 + 1×4 + 8×3 + 5×2 =
                    ' 154.
                    total = 0
                    For i As Integer = 0 To ird.Length - 1
                        total += Convert.ToInt32(ird.Substring(i, 1)) * weighting(i)
                    Next

                    ' Mod binds tighter than subtraction, so the test is on r = total Mod 11. r =
                    ' 0 with check digit 0 passes directly (154 Mod 11 = 0 in the example).
                    ' Otherwise 11 - r must equal the check digit, and r = 0 with a non-zero check
                    ' digit fails because 11 never equals a single digit.
                    If total Mod 11 <> 0 OrElse CheckNumber <> 0 Then
                        If 11 - total Mod 11 <> CheckNumber Then
                            If 11 - total Mod 11 = 10 Then
                                ' When 11 - r is 10 (r = 1), the sum is redone with the secondary
                                ' weights and the expected digit becomes (11 - r2) Mod 11, which
                                ' maps r2 = 0 to 0; a result of 10 can never match a digit and
                                ' fails.
                                weighting = New Integer() {7, 4, 3, 2, 5, 2, 7, 6}
                                total = 0
                                For j As Integer = 0 To ird.Length - 1
                                    total += Convert.ToInt32(ird.Substring(j, 1)) * weighting(j)
                                Next
                                If (11 - total Mod 11) Mod 11 <> CheckNumber Then
                                    e.Description = "The IRD is not valid."
                                    Return False
                                End If
                            Else
                                e.Description = "The IRD is not valid."
                                Return False
                            End If
                        End If
                    End If
                Else
                    ' Wrong length, or any non-digit left after stripping, fails here.
                    e.Description = "The IRD is not valid, it must be 8 or 9 digits."
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Validate the SWIFT code based on the structure and the characters used. After a user gives input the white spaces will be removed 
        ''' </summary>
        Public Shared Function ValidSWIFT(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            ' Only whitespace is forgiven. After trimming and removing inner spaces, the code must
            ' be 8 or 11 characters: six uppercase letters, then two letters or digits, optionally
            ' followed by three more.
            If target IsNot Nothing Then
                Dim SWIFT As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim
                e.Severity = RuleSeverity.Error

                'Relax if there's no swift code whatsoever
                If String.IsNullOrEmpty(SWIFT) Then Return True

                If String.IsNullOrWhiteSpace(SWIFT) AndAlso SWIFT.Length > 0 Then
                    e.Description = "White space is not allowed for the SWIFT code field"
                    Return False
                End If

                'we will consider SWIFT code which has white space between its characters still a valid SWIFT code, so white spaces needs to be removed 
                SWIFT = System.Text.RegularExpressions.Regex.Replace(SWIFT, "\s", "")

                ' Example: ABCD EF12 XYZ loses its spaces to become ABCDEF12XYZ, 11 characters,
                ' which then matches the pattern below.
                If SWIFT.Length <> 8 AndAlso SWIFT.Length <> 11 Then
                    e.Description = "The SWIFT Code needs to be 8 or 11 characters long."
                    Return False
                End If

                ' No upper-casing is done, so lowercase letters fail this pattern even when the
                ' length test passed.
                If Not Regex.IsMatch(SWIFT, "^[A-Z]{6}[A-Z0-9]{2}([A-Z0-9]{3})?$") Then
                    e.Description = "The structure of the SWIFT code is not correct"
                    Return False
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Wraps CheckIBAN for CSLA. Only an invalid status sets severity and description, so a
        ''' blank value, which CheckIBAN marks valid, passes without a message.
        ''' </summary>
        Public Shared Function ValidIBAN(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            If target IsNot Nothing Then

                Dim iban As String = Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)).Trim

                Dim IBANStatus As StatusData = CheckIBAN(iban)
                If IBANStatus.Valid = False Then
                    e.Severity = RuleSeverity.Error
                    e.Description = IBANStatus.Message
                    Return False
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Backing field for IBANList; it stays Nothing until the property is first read.
        ''' </summary>
        Private Shared _IBANList As List(Of IBANData) = Nothing
        Private Shared ReadOnly Property IBANList() As List(Of IBANData)
            Get
                ' The table is built on first access, and the same list is returned afterwards.
                If CountryRules._IBANList Is Nothing Then
                    CountryRules._IBANList = New List(Of IBANData)

                    With CountryRules._IBANList
                        ' Each row gives the three-letter code, IBAN prefix, total length, pattern
                        ' for the part after the first four characters, and a layout where k marks
                        ' check digits, n digits, a letters and c letters or digits.
                        .Add(New IBANData("ALB", "AL", 28, "[0-9]{8}[a-zA-Z0-9]{16}", "ALkk nnnn nnnn cccc cccc cccc cccc"))
                        .Add(New IBANData("DZA", "DZ", 24, "[0-9]{20}", "DZkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("AND", "AD", 24, "[0-9]{8}[a-zA-Z0-9]{12}", "ADkk nnnn nnnn cccc cccc cccc"))
                        .Add(New IBANData("AGO", "AO", 25, "[0-9]{21}", "AOkk nnnn nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("AUT", "AT", 20, "[0-9]{16}", "ATkk nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("AZE", "AZ", 28, "[a-zA-Z0-9]{4}[0-9]{20}", "AZkk cccc nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("BHR", "BH", 22, "[A-Z]{4}[a-zA-Z0-9]{14}", "BHkk aaaa cccc cccc cccc cc"))
                        .Add(New IBANData("BEL", "BE", 16, "[0-9]{12}", "BEkk nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("BEN", "BJ", 28, "[A-Z]{1}[0-9]{23}", "BJkk annn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("BIH", "BA", 20, "[0-9]{16}", "BAkk nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("BRA", "BR", 29, "[0-9]{23}[A-Z]{1}[a-zA-Z0-9]{1}", "BRkk nnnn nnnn nnnn nnnn nnnn nnna c"))
                        .Add(New IBANData("BGR", "BG", 22, "[A-Z]{4}[0-9]{6}[a-zA-Z0-9]{8}", "BGkk aaaa nnnn nncc cccc cc"))
                        .Add(New IBANData("BFA", "BF", 27, "[0-9]{23}", "BFkk nnnn nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("BDI", "BI", 16, "[0-9]{12}", "BIkk nnnn nnnn nnnn"))
                        .Add(New IBANData("CMR", "CM", 27, "[0-9]{23}", "CMkk nnnn nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("CPV", "CV", 25, "[0-9]{21}", "CVkk nnnn nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("CRI", "CR", 21, "[0-9]{17}", "CRkk nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("HRV", "HR", 21, "[0-9]{17}", "HRkk nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("CYP", "CY", 28, "[0-9]{8}[a-zA-Z0-9]{16}", "CYkk nnnn nnnn cccc cccc cccc cccc"))
                        .Add(New IBANData("CZE", "CZ", 24, "[0-9]{20}", "CZkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("DNK", "DK", 18, "[0-9]{14}", "DKkk nnnn nnnn nnnn nn"))
                        .Add(New IBANData("DOM", "DO", 28, "[A-Z]{4}[0-9]{20}", "DOkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("EST", "EE", 20, "[0-9]{16}", "EEkk nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("FRO", "FO", 18, "[0-9]{14}", "FOkk nnnn nnnn nnnn nn"))
                        .Add(New IBANData("FIN", "FI", 18, "[0-9]{14}", "FIkk nnnn nnnn nnnn nn"))
                        .Add(New IBANData("FRA", "FR", 27, "[0-9]{10}[a-zA-Z0-9]{11}[0-9]{2}", "FRkk nnnn nnnn nncc cccc cccc cnn"))
                        .Add(New IBANData("GEO", "GE", 22, "[a-zA-Z0-9]{2}[0-9]{16}", "GEkk ccnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("DEU", "DE", 22, "[0-9]{18}", "DEkk nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("GIB", "GI", 23, "[A-Z]{4}[a-zA-Z0-9]{15}", "GIkk aaaa cccc cccc cccc ccc"))
                        .Add(New IBANData("GRC", "GR", 27, "[0-9]{7}[a-zA-Z0-9]{16}", "GRkk nnnn nnnc cccc cccc cccc ccc"))
                        .Add(New IBANData("GRL", "GL", 18, "[0-9]{14}", "GLkk nnnn nnnn nnnn nn"))
                        .Add(New IBANData("GTM", "GT", 28, "[a-zA-Z0-9]{24}", "GTkk cccc cccc cccc cccc cccc cccc"))
                        .Add(New IBANData("HUN", "HU", 28, "[0-9]{24}", "HUkk nnnn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("ISL", "IS", 26, "[0-9]{22}", "ISkk nnnn nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("IRN", "IR", 26, "[0-9]{22}", "IRkk nnnn nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("IRL", "IE", 22, "[a-zA-Z0-9]{4}[0-9]{14}", "IEkk cccc nnnn nnnn nnnn nn"))
                        .Add(New IBANData("ISR", "IL", 23, "[0-9]{19}", "ILkk nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("ITA", "IT", 27, "[A-Z]{1}[0-9]{10}[a-zA-Z0-9]{12}", "ITkk annn nnnn nnnc cccc cccc ccc"))
                        .Add(New IBANData("CIV", "CI", 28, "[A-Z]{1}[0-9]{23}", "CIkk annn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("JOR", "JO", 30, "[A-Z]{4}[0-9]{22}", "JOkk aaaa nnnn nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("KAZ", "KZ", 20, "[0-9]{3}[a-zA-Z0-9]{13}", "KZkk nnnc cccc cccc cccc"))
                        .Add(New IBANData("KWT", "KW", 30, "[A-Z]{4}[a-zA-Z0-9]{22}", "KWkk aaaa cccc cccc cccc cccc cccc cc"))
                        .Add(New IBANData("LVA", "LV", 21, "[A-Z]{4}[a-zA-Z0-9]{13}", "LVkk aaaa cccc cccc cccc c"))
                        .Add(New IBANData("LBN", "LB", 28, "[0-9]{4}[a-zA-Z0-9]{20}", "LBkk nnnn cccc cccc cccc cccc cccc"))
                        .Add(New IBANData("LIE", "LI", 21, "[0-9]{5}[a-zA-Z0-9]{12}", "LIkk nnnn nccc cccc cccc c"))
                        .Add(New IBANData("LTU", "LT", 20, "[0-9]{16}", "LTkk nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("LUX", "LU", 20, "[0-9]{3}[a-zA-Z0-9]{13}", "LUkk nnnc cccc cccc cccc"))
                        .Add(New IBANData("MKD", "MK", 19, "[0-9]{3}[a-zA-Z0-9]{10}[0-9]{2}", "MKkk nnnc cccc cccc cnn"))
                        .Add(New IBANData("MDG", "MG", 27, "[0-9]{23}", "MGkk nnnn nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("MLI", "ML", 28, "[A-Z]{1}[0-9]{23}", "MLkk annn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("MLT", "MT", 31, "[A-Z]{4}[0-9]{5}[a-zA-Z0-9]{18}", "MTkk aaaa nnnn nccc cccc cccc cccc ccc"))
                        .Add(New IBANData("MRT", "MR", 27, "[0-9]{23}", "MRkk nnnn nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("MUS", "MU", 30, "[A-Z]{4}[0-9]{19}[A-Z]{3}", "MUkk aaaa nnnn nnnn nnnn nnnn nnna aa"))
                        .Add(New IBANData("MCO", "MC", 27, "[0-9]{10}[a-zA-Z0-9]{11}[0-9]{2}", "MCkk nnnn nnnn nncc cccc cccc cnn"))
                        .Add(New IBANData("MDA", "MD", 24, "[a-zA-Z0-9]{2}[0-9]{18}", "MDkk ccnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("MNE", "ME", 22, "[0-9]{18}", "MEkk nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("MOZ", "MZ", 25, "[0-9]{21}", "MZkk nnnn nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("NLD", "NL", 18, "[A-Z]{4}[0-9]{10}", "NLkk aaaa nnnn nnnn nn"))
                        .Add(New IBANData("NOR", "NO", 15, "[0-9]{11}", "NOkk nnnn nnnn nnn"))
                        .Add(New IBANData("PAK", "PK", 24, "[a-zA-Z0-9]{4}[0-9]{16}", "PKkk cccc nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("PSE", "PS", 29, "[a-zA-Z0-9]{4}[0-9]{21}", "PSkk cccc nnnn nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("POL", "PL", 28, "[0-9]{24}", "PLkk nnnn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("PRT", "PT", 25, "[0-9]{21}", "PTkk nnnn nnnn nnnn nnnn nnnn n"))
                        .Add(New IBANData("QAT", "QA", 29, "[A-Z]{4}[a-zA-Z0-9]{21}", "QAkk aaaa cccc cccc cccc cccc cccc c"))
                        .Add(New IBANData("ROU", "RO", 24, "[A-Z]{4}[a-zA-Z0-9]{16}", "ROkk aaaa cccc cccc cccc cccc"))
                        .Add(New IBANData("SMR", "SM", 27, "[A-Z]{1}[0-9]{10}[a-zA-Z0-9]{12}", "SMkk annn nnnn nnnc cccc cccc ccc"))
                        .Add(New IBANData("SAU", "SA", 24, "[0-9]{2}[a-zA-Z0-9]{18}", "SAkk nncc cccc cccc cccc cccc"))
                        .Add(New IBANData("SEN", "SN", 28, "[A-Z]{1}[0-9]{23}", "SNkk annn nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("SRB", "RS", 22, "[0-9]{18}", "RSkk nnnn nnnn nnnn nnnn nn"))
                        .Add(New IBANData("SVK", "SK", 24, "[0-9]{20}", "SKkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("SVN", "SI", 19, "[0-9]{15}", "SIkk nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("ESP", "ES", 24, "[0-9]{20}", "ESkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("SWE", "SE", 24, "[0-9]{20}", "SEkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("CHE", "CH", 21, "[0-9]{5}[a-zA-Z0-9]{12}", "CHkk nnnn nccc cccc cccc c"))
                        .Add(New IBANData("TUN", "TN", 24, "[0-9]{20}", "TNkk nnnn nnnn nnnn nnnn nnnn"))
                        .Add(New IBANData("TUR", "TR", 26, "[0-9]{5}[a-zA-Z0-9]{17}", "TRkk nnnn nccc cccc cccc cccc cc"))
                        .Add(New IBANData("ARE", "AE", 23, "[0-9]{19}", "AEkk nnnn nnnn nnnn nnnn nnn"))
                        .Add(New IBANData("GBR", "GB", 22, "[A-Z]{4}[0-9]{14}", "GBkk aaaa nnnn nnnn nnnn nn"))
                        .Add(New IBANData("VGB", "VG", 24, "[a-zA-Z0-9]{4}[0-9]{16}", "VGkk cccc nnnn nnnn nnnn nnnn"))

                    End With
                End If
                Return CountryRules._IBANList
            End Get
        End Property

        ''' <summary>
        ''' Returns a status rather than a Boolean so the caller can show the reason. Tests run in
        ''' order (blank, whitespace, illegal characters, basic shape, rejected check digits, known
        ''' country, length, country pattern, then the mod-97 checksum), and the first failure
        ''' decides the message.
        ''' </summary>
        Private Shared Function CheckIBAN(ByVal iban As String) As StatusData

            ' Blank counts as valid; this message is never shown, because ValidIBAN only reads
            ' Message on failure.
            If String.IsNullOrEmpty(iban) Then Return New StatusData(True, "The IBAN is blank")

            If String.IsNullOrWhiteSpace(iban) AndAlso iban.Length > 0 Then Return New StatusData(False, "White space is not allowed for the IBAN field")

            ' Inner spaces are removed and letters uppercased, so a grouped, lowercase IBAN is
            ' checked in its compact uppercase form.
            iban = System.Text.RegularExpressions.Regex.Replace(iban, "\s", "").ToUpper
            ' \W catches punctuation and other non-word characters left after space removal.
            If System.Text.RegularExpressions.Regex.IsMatch(iban, "\W") Then
                Return New StatusData(False, "The IBAN contains illegal characters.")

            ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(iban, "^\D\D\d\d.+") Then

                ' Requires two non-digit characters, two digits and at least one more character.
                Return New StatusData(False, "The structure of IBAN is wrong.")

            ElseIf System.Text.RegularExpressions.Regex.IsMatch(iban, "^\D\D00.+|^\D\D01.+|^\D\D99.+") Then

                ' Check digits 00, 01 and 99 are rejected before any lookup.
                Return New StatusData(False, "The check digits of IBAN are wrong.")

            Else

                Dim IBANCountryCode As String = iban.Substring(0, 2)

                ' Lookup by the two-letter prefix; a prefix not in IBANList fails with a message
                ' naming it.
                Dim countryIBANData As IBANData = CountryRules.IBANList.Where(Function(id As IBANData) id.IBANCountryCode = IBANCountryCode).FirstOrDefault()
                If countryIBANData Is Nothing Then
                    Return New StatusData(False, String.Format("IBAN for country {0} currently is not avaliable.", IBANCountryCode))

                ElseIf iban.Length <> countryIBANData.Length Then

                    ' Length is compared after space removal; for GB the table requires 22, as in
                    ' GB82WEST12345698765432.
                    Return New StatusData(False, String.Format("The IBAN of {0} needs to be {1} characters long.", IBANCountryCode, countryIBANData.Length))

                ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(iban.Remove(0, 4), countryIBANData.RegexStructure) Then

                    ' The country pattern sees only the part after the check digits, e.g.
                    ' WEST12345698765432 against [A-Z]{4}[0-9]{14}.
                    Return New StatusData(False, "The country specific structure of IBAN is wrong.")

                Else

                    ' The first four characters move to the end: GB82WEST12345698765432 becomes
                    ' WEST12345698765432GB82.
                    Dim newIBANCode As String = iban.ToUpper.Substring(4) & iban.Substring(0, 4)
                    ' Each non-digit is replaced by its character code minus 55, so A = 10 through
                    ' Z = 35; the example becomes 3214282912345698765432161182.
                    newIBANCode = System.Text.RegularExpressions.Regex.Replace(newIBANCode, "\D", Function(m As Match) (Asc(m.Value.Chars(0)) - 55).ToString())

                    ' The long digit string is reduced mod 97 seven digits at a time, prefixing
                    ' each chunk with the previous remainder (at most two digits) so every parsed
                    ' value fits in Int32. Example: 3214282 gives 90, 909123456 gives 74,
                    ' 749876543 gives 1, and 12161182 gives 1.
                    Dim processedIBAN As Integer = 0
                    While newIBANCode.Length >= 7
                        processedIBAN = Integer.Parse(processedIBAN & newIBANCode.Substring(0, 7)) Mod 97
                        newIBANCode = newIBANCode.Substring(7)
                    End While
                    ' Folds in any digits left over; when the length is a multiple of seven the
                    ' leftover is empty and the remainder stays unchanged.
                    processedIBAN = Integer.Parse(processedIBAN & newIBANCode) Mod 97

                    ' A final remainder of 1 is the only accepted checksum result; the example
                    ' reaches 1 and passes.
                    If processedIBAN <> 1 Then
                        Return New StatusData(False, "The IBAN is incorrect.")

                    Else
                        Return New StatusData(True, "The IBAN seems to be correct.")

                    End If

                End If

            End If

        End Function

#End Region

    End Class

End Namespace
