' Converts bill amounts into English words using the Indian grouping of Thousand, Lakh and Crore,
' with two separate approaches inside the page class. NumberToWords is shared: it splits a decimal
' amount into numeric groups, walks them from the highest group down, and calls itself once for
' the paise-style fraction before wrapping the text in the currency name and coin notation read
' from PharmacyStoreBLL. GetInWords works on the digit string of a Long, picks a fixed slicing
' layout by its length, and builds each two-digit or one-digit slice through GetTens and
' GetTwenty, ending with " Rupees only ". The two paths share no state.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain

Partial Class Billing_PrintBill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the words from an array-based group split. The result is the CURRANCY column, a
    ''' space, then the words, plus an " and ... COINNOTATION Only" tail when there is a fractional
    ''' part. Each call, including the recursive one for the fraction, reads the currency table
    ''' once.
    ''' </summary>
    Public Shared Function NumberToWords(ByVal Num As Decimal) As String
        'Declaring the variable  
        Dim onesDigit, tensDigit, hundDigit, armsDigit As Integer
        Dim decAmount As Decimal
        Dim onesWord(9) As String
        Dim tensWord(9) As String
        Dim twentiesWord(7) As String
        Dim specialWord(2) As String
        Dim strNumber As String
        Dim decWords As String
        Dim dtCurrancy As DataTable
        Dim strDecPart As String
        ' Initializing the variables

        dtCurrancy = New DataTable()
        Dim objString As New System.Text.StringBuilder()
        ' Rounds to two decimals so the fraction below is a whole count of hundredths.
        ' Leading-digit and grouping are turned off so the returned string has no separators and
        ' converts back to Decimal.
        Num = FormatNumber(Num, 2, TriState.False, TriState.UseDefault, TriState.False)
        ' The whole part must fit an Int32, and each group index below relies on that range. For
        ' example, 1234.56 gives WholeNum 1234.
        Dim WholeNum As Int32 = Math.Floor(Num)
        armsDigit = WholeNum
        ' Gives the hundredths as a whole number from 1 to 99, or 0; 1234.56 gives 56.
        decAmount = (Num - WholeNum) * 100
        onesWord(0) = ""
        onesWord(1) = "One "
        onesWord(2) = "Two "
        onesWord(3) = "Three "
        onesWord(4) = "Four "
        onesWord(5) = "Five "
        onesWord(6) = "Six "
        onesWord(7) = "Seven "
        onesWord(8) = "Eight "
        onesWord(9) = "Nine "
        tensWord(0) = "Ten "
        tensWord(1) = "Eleven "
        tensWord(2) = "Twelve "
        tensWord(3) = "Thirteen "
        tensWord(4) = "Fourteen "
        tensWord(5) = "Fifteen "
        tensWord(6) = "Sixteen "
        tensWord(7) = "Seventeen "
        tensWord(8) = "Eighteen "
        tensWord(9) = "Nineteen "
        twentiesWord(0) = "Twenty "
        twentiesWord(1) = "Thirty "
        twentiesWord(2) = "Fourty "
        twentiesWord(3) = "Fifty "
        twentiesWord(4) = "Sixty "
        twentiesWord(5) = "Seventy "
        twentiesWord(6) = "Eighty "
        twentiesWord(7) = "Ninety "
        specialWord(0) = "Thousand "
        specialWord(1) = "Lakh "
        specialWord(2) = "Crore "
        Dim arms(4) As Integer
        Dim pos As Integer = 0
        ' A zero whole part returns "Zero" before the fraction or currency is looked at, so 0.50
        ' also yields "Zero".
        If WholeNum = 0 Then
            NumberToWords = "Zero"

            Exit Function
        End If
        'Spliting the Whole number to digits based on the position
        arms(0) = armsDigit Mod 1000
        ' Group layout: arms(0) holds the last three digits, arms(1) the thousands (0-99), arms(2)
        ' the lakhs (0-99) and arms(3) everything from crore up. For 12345678 the steps give 678,
        ' then 12345 minus 12300 = 45, then 123 minus 100 = 23, and finally 1.
        arms(1) = Math.Floor(armsDigit / 1000)
        arms(2) = Math.Floor(armsDigit / 100000)
        arms(1) = arms(1) - (100 * arms(2))
        ' Because WholeNum is an Int32, this top group is at most 214, so its hundreds digit stays
        ' within onesWord.
        arms(3) = Math.Floor(armsDigit / 10000000)
        'to calculate hundred lac position
        arms(2) = arms(2) - (100 * arms(3))

        'If condition to identify the First Position
        Dim iter As Integer
        ' Finds the highest non-zero group, so the loop below starts at the first group that has
        ' words. pos stays 0 when only arms(0) is set.
        For iter = 3 To 0 Step -1
            If arms(iter) <> 0 Then
                pos = iter
                Exit For
            End If
        Next iter

        ' Walks from the highest group down to the units group. Zero groups are skipped entirely,
        ' so no unit word is emitted for them; 1000234 gives Ten Lakh, then nothing for thousands,
        ' then Two Hundred...
        Dim index As Integer = pos
        'Start loop to convert the number digit by digit to words
        Do While index >= 0
            If arms(index) <> 0 Then
                'Using Mod function to read individual digits
                'Calculating units
                onesDigit = arms(index) Mod 10

                '//to read tens
                tensDigit = Math.Floor(arms(index) / 10)

                '//to read hundred
                hundDigit = Math.Floor(arms(index) / 100)
                'Calculating tens position
                tensDigit = tensDigit - (10 * hundDigit)

                'Calculating the words by using the mentioned Array 

                If hundDigit > 0 Then
                    ' hundDigit is the group divided by 100, so for groups 1 to 3 (each below 100)
                    ' only arms(0) and large crore values reach this.
                    objString.Append(onesWord(hundDigit) & "Hundred ")
                End If
                '//adding the tens and the units palce numbers to the above array
                If onesDigit > 0 Or tensDigit > 0 Then
                    ' The leading space plus the trailing space of "Hundred " leaves a double
                    ' space, as in "Two Hundred  and Thirty Four ".
                    If hundDigit > 0 Then
                        objString.Append(" and ")
                    End If
                    ' A tens digit of 0 uses the plain digit word. 1 picks a teen word from
                    ' tensWord indexed by the units digit (tensWord(0) is "Ten"). From 2 up, the
                    ' twentiesWord index is shifted by 2, so 34 becomes twentiesWord(1) "Thirty "
                    ' plus onesWord(4) "Four ".
                    If tensDigit = 0 Then
                        objString.Append(onesWord(onesDigit))
                    ElseIf tensDigit = 1 Then
                        objString.Append(tensWord(onesDigit))
                    Else
                        objString.Append(twentiesWord(tensDigit - 2) + onesWord(onesDigit))
                    End If
                End If
                'special Condition to put the thousand,lakes and crore according to the value
                If index <> 0 Then
                    ' Adds the scale word for the group just written: index 1 is Thousand, 2 is
                    ' Lakh, 3 is Crore. The units group gets none.
                    objString.Append(specialWord(index - 1))
                End If
            End If
            index -= 1
        Loop
        'End Loop

        strDecPart = ""
        If decAmount > 0 Then
            ' The recursive call sees a whole number such as 56 with no fraction, so it returns
            ' the currency name followed by the words, e.g. the currency text plus "Fifty Six ".
            strDecPart = NumberToWords(decAmount)
        End If
        strNumber = ""
        ' Only the first row of the returned table is used. Its CURRANCY and COINNOTATION columns
        ' frame the result, so the table must have at least one row.
        dtCurrancy = New PharmacyStoreBLL().GetCurrency()
        If strDecPart.Trim.Length > 0 Then
            ' Removes the currency name that the recursive call put in front, so the fraction
            ' reads as bare words. The removed length equals the CURRANCY text length because the
            ' trimmed string starts with that name.
            decWords = strDecPart.Trim.Remove(0, dtCurrancy.Rows(0).Item("CURRANCY").ToString.Length)
            ' For 1234.56 this gives the currency name, "One Thousand Two Hundred  and Thirty Four
            ' ", a double space, " and ", " Fifty Six", a space, the coin notation and " Only".
            strNumber = dtCurrancy.Rows(0).Item("CURRANCY") & " " & objString.ToString() & "  " & " and " & decWords & " " & dtCurrancy.Rows(0).Item("COINNOTATION") & " Only"
        Else
            ' A whole amount gets no coin notation and no "Only" suffix; only the currency name
            ' and the words.
            strNumber = dtCurrancy.Rows(0).Item("CURRANCY") & " " & objString.ToString()
        End If

        NumberToWords = strNumber
    End Function

    ''' <summary>
    ''' Converts a Long by the length of its decimal string, using one fixed slice pattern per
    ''' length from 1 to 11 digits. With On Error Resume Next, any failing statement is skipped and
    ''' the method goes on with the next one, so a bad slice leaves word partly built rather than
    ''' throwing. Each branch ends with " Rupees only ".
    ''' </summary>
    Public Function GetInWords(ByVal num As Long) As String
        On Error Resume Next
        ' The TextBox is used only to hold the digit string. Num.ToString has no leading zeros or
        ' separators, so the string length equals the digit count for non-negative values.
        Dim txtBox As New TextBox
        Dim word As String = ""
        Dim digits As Long

        'Setting the textBox to dcimal string value
        txtBox.Text = num.ToString

        ' Numbers longer than 11 digits pass everything except the last nine digits to
        ' GetSubInWords. The last nine digits then go through the 9-digit branch below, since the
        ' text is cut to exactly nine characters.
        If Len(txtBox.Text) > 11 Then
            word = GetSubInWords(Mid(txtBox.Text, 1, Len(txtBox.Text) - 9))
            txtBox.Text = Mid(txtBox.Text, Len(txtBox.Text) - 9 + 1, 9)
        End If

        ' The length blocks are separate If statements, but the text length changes only in the
        ' block above. So for any one value, at most one of these blocks runs.
        If Len(txtBox.Text) = 11 Then

            ' Layout for 11 digits: two digits of Billion, then two each for Crore, Lakh and
            ' Thousand, one for Hundred and the last two for the remainder. Billion here stands
            ' for units of 100 crore.
            digits = CLng(Mid(txtBox.Text, 1, 2))
            ' Two-digit slices from 20 up are the tens word plus the units word. 45 gives
            ' GetTwenty(4) "Forty", a space and GetTens(5) "Five". Slices from 1 to 19 come
            ' straight from GetTens, and 0 adds nothing, including the scale word.
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Billion "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Billion "
            End If

            digits = CLng(Mid(txtBox.Text, 3, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Crore "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Crore "
            End If

            digits = CLng(Mid(txtBox.Text, 5, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 7, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            ' A single digit is always below 20, so only the GetTens branch can add the Hundred
            ' word here.
            digits = CLng(Mid(txtBox.Text, 9, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            ' The final two digits carry no scale word. For 20, 30 and so on, GetTens(0) returns
            ' "", leaving "Twenty " before " Rupees only ".
            digits = CLng(Mid(txtBox.Text, 10, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            ' The suffix is added even when every slice is zero, so a value of zero yields only "
            ' Rupees only ".
            word = word & " Rupees only "
        End If

        ' Ten digits use the same scales as eleven, with a single leading Billion digit, so every
        ' later slice starts one position earlier.
        If Len(txtBox.Text) = 10 Then
            digits = CLng(Mid(txtBox.Text, 1, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Billion "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Billion "
            End If

            digits = CLng(Mid(txtBox.Text, 2, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Crore "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Crore "
            End If

            digits = CLng(Mid(txtBox.Text, 4, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 6, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 8, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 9, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Nine digits begin at Crore: positions 1-2 are Crore, 3-4 Lakh, 5-6 Thousand, 7 Hundred
        ' and 8-9 the remainder.
        If Len(txtBox.Text) = 9 Then
            digits = CLng(Mid(txtBox.Text, 1, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Crore "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Crore "
            End If

            digits = CLng(Mid(txtBox.Text, 3, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 5, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 7, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 8, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Eight digits have a one-digit Crore, and the remaining slices shift left by one against
        ' the 9-digit layout.
        If Len(txtBox.Text) = 8 Then
            digits = CLng(Mid(txtBox.Text, 1, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Crore "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Crore "
            End If

            digits = CLng(Mid(txtBox.Text, 2, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 4, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 6, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 7, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Seven digits start at Lakh. 1234567 gives "Twelve Lakh ", "Thirty Four Thousand ", "Five
        ' Hundred ", "Sixty Seven" and the suffix.
        If Len(txtBox.Text) = 7 Then
            digits = CLng(Mid(txtBox.Text, 1, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 3, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 5, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 6, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Six digits have a one-digit Lakh. 123456 gives "One Lakh Twenty Three Thousand Four
        ' Hundred Fifty Six Rupees only " with the spacing the concatenation produces.
        If Len(txtBox.Text) = 6 Then
            digits = CLng(Mid(txtBox.Text, 1, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Lakh "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Lakh "
            End If

            digits = CLng(Mid(txtBox.Text, 2, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 4, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 5, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Five digits start with a two-digit Thousand slice, as in 12345 giving "Twelve Thousand
        ' Three Hundred Forty Five".
        If Len(txtBox.Text) = 5 Then
            digits = CLng(Mid(txtBox.Text, 1, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 3, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 4, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Four digits use single-digit Thousand and Hundred slices, then the last two digits.
        If Len(txtBox.Text) = 4 Then
            digits = CLng(Mid(txtBox.Text, 1, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Thousand "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Thousand "
            End If

            digits = CLng(Mid(txtBox.Text, 2, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 3, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        ' Three digits are one Hundred digit plus the last two digits.
        If Len(txtBox.Text) = 3 Then
            digits = CLng(Mid(txtBox.Text, 1, 1))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
                word = word & " Hundred "
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
                word = word & " Hundred "
            End If

            digits = CLng(Mid(txtBox.Text, 2, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        If Len(txtBox.Text) = 2 Or Len(txtBox.Text) = 1 Then
            ' For one-digit strings, Mid with a length of 2 returns just the one available
            ' character, so this single call covers both lengths.
            digits = CLng(Mid(txtBox.Text, 1, 2))
            If digits >= 20 Then
                word = word & GetTwenty(digits \ 10)
                word = word & " " & GetTens(digits Mod 10)
            ElseIf digits > 0 Then
                word = word & GetTens(digits)
            End If
            word = word & " Rupees only "
        End If

        If Len(txtBox.Text) = 0 Then
            word = ""
        End If

        ' Result is the words built so far, including any prefix from GetSubInWords, with the
        ' spacing left exactly as concatenated.
        GetInWords = word

    End Function

    ''' <summary>
    ''' Maps 0 to 19 to a word and returns "" for 0 and for anything outside that range. GetInWords
    ''' relies on the "" for 0 so that empty slices and round tens add no word.
    ''' </summary>
    Public Function GetTens(ByVal num As Integer) As String
        On Error Resume Next
        Select Case num
            Case 0
                GetTens = ""
            Case 1
                GetTens = "One"
            Case 2
                GetTens = "Two"
            Case 3
                GetTens = "Three"
            Case 4
                GetTens = "Four"
            Case 5
                GetTens = "Five"
            Case 6
                GetTens = "Six"
            Case 7
                GetTens = "Seven"
            Case 8
                GetTens = "Eight"
            Case 9
                GetTens = "Nine"
            Case 10
                GetTens = "Ten"
            Case 11
                GetTens = "Eleven"
            Case 12
                GetTens = "Twelve"
            Case 13
                GetTens = "Thirteen"
            Case 14
                GetTens = "Fourteen"
            Case 15
                GetTens = "Fifteen"
            Case 16
                GetTens = "Sixteen"
            Case 17
                GetTens = "Seventeen"
            Case 18
                GetTens = "Eighteen"
            Case 19
                GetTens = "Nineteen"
            Case Else
                GetTens = ""
        End Select
    End Function

    ''' <summary>
    ''' Maps a tens digit to its multiple-of-ten word. GetInWords calls it only with digits\10 for
    ''' slices from 20 to 99, so inputs there are 2 to 9.
    ''' </summary>
    Public Function GetTwenty(ByVal num As Integer) As String
        On Error Resume Next
        Select Case num
            Case 0
                GetTwenty = ""
            ' Case 1 gives "One" rather than a tens word. No GetInWords path reaches it, because
            ' slices below 20 go to GetTens instead.
            Case 1
                GetTwenty = "One"
            Case 2
                GetTwenty = "Twenty"
            Case 3
                GetTwenty = "Thirty"
            Case 4
                GetTwenty = "Forty"
            Case 5
                GetTwenty = "Fifty"
            Case 6
                GetTwenty = "Sixty"
            Case 7
                GetTwenty = "Seventy"
            Case 8
                GetTwenty = "Eighty"
            Case 9
                GetTwenty = "Ninety"
            Case Else
                GetTwenty = ""
        End Select
    End Function


End Class
