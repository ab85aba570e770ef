''' <summary>
''' Every converter traps errors with On Error. If ShowError returns, the function ends with its
''' type's default (0, False, Nothing or DateTime.MinValue) instead of throwing.
''' </summary>
Module mCyvezaConverter

    'Last Reviewed: Complete - 22/10/2018

    Public Function IsNumber(ByVal vValue As Object) As Boolean
        'VERSION:	1.6
        'LAST REVISED:   21/9/2012
        'DESCRIPTION:	Tests if vValue is a number, int, dec, dbl, sgl, lng. NaN stands for - Not a Number
        'CHANGES:		02/04/2007, Previous revision - This function returned the vDefault if it wasn't numeric which isn't the expect behaviour of IsNumber - e.g. "Not IsNumber(vValue) And vValue <> Nothing Then vValue = ToDec(vValue) End If

        On Error GoTo ErrorHandler

        ' DBNull and Nothing are ruled out before IsNumeric, so neither counts as a number.
        IsNumber = Not IsDBNull(vValue) AndAlso vValue IsNot Nothing AndAlso IsNumeric(vValue)
        Exit Function

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToStr(ByVal vValue As Object) As String
        'VERSION:	1.6
        'LAST REVISED:   22/5/2013
        'DESCRIPTION:	Converts to string and cleans up DBNull
        'ADDED:         22/5/2013

        On Error GoTo ErrorHandler

        ' DBNull and Nothing both become "".
        If Not IsDBNull(vValue) And vValue IsNot Nothing Then
            Return CStr(vValue)
        Else
            Return ""
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToCur(ByVal vValue As Object, Optional ByVal bReturnString As Boolean = False) As Object
        'VERSION:	1.6
        'LAST REVISED:   22/5/2013
        'DESCRIPTION:	Converts a number to a currency object, and cleans up DBNull
        'ADDED:         22/5/2013

        'Function accepted strings but no errors were thrown, returned zero. 
        'If you type in the string "rstrstr", it returns 0. There is just no error.
        'However, inserting this value into a database created an error. Hence we're checking for NaN (a letter).

        On Error GoTo ErrorHandler

        If IsNumber(vValue) Then
            If bReturnString Then
                ' Returns a String with grouping and two decimals. For example, 1234.5 gives
                ' "1,234.50" where the current culture groups with commas.
                Return Format(CDbl(vValue), "#,0.00").ToString
            Else
                ' Rounds to two places by formatting and parsing back under the current culture,
                ' so 1234.567 becomes the Double 1234.57.
                Return CDbl(FormatNumber(CDbl(vValue), 2, TriState.UseDefault, TriState.UseDefault))
            End If
        Else 'Not a number
            If bReturnString Then
                Return "0.00"
            Else
                ' The fallback is a boxed Integer, not a Double, so callers that check the
                ' returned type see a different type here.
                Return 0 'return zero
            End If
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToInt(ByVal vValue As Object) As Integer
        'VERSION:	1.6
        'LAST REVISED:   24/2/2011
        'DESCRIPTION:	Converts to integer and cleans up DBNull
        'CHANGES:		Changes - 24/2/2011 - Was "ToInt = <varname>" as a result it set any process to 0. Because it couldn't find the function var used the sub var. }, we set it to 0 anyway }, we might as well pass 0.

        On Error GoTo ErrorHandler

        If IsNumber(vValue) Then
            ' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. A value outside the
            ' Integer range overflows and goes to the error handler.
            Return CInt(vValue)
        Else 'IsNumber is false
            Return 0
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToSgl(ByVal vValue As Object, Optional ByVal iNumDigitsAfterDecimal As Short = -1) As Single
        'VERSION:	1.6
        'LAST REVISED:   22/5/2013
        'DESCRIPTION:	Converts to single, and cleans up DBNull
        'ADDED:         22/5/2013

        On Error GoTo ErrorHandler

        Dim dbl As Single = 0

        If IsNumber(vValue) Then
            dbl = CSng(vValue)
            ' -1 means no rounding. Math.Round on Double accepts 0 to 15 digits, and a larger
            ' value reaches the error handler.
            If iNumDigitsAfterDecimal > -1 Then
                dbl = Math.Round(dbl, iNumDigitsAfterDecimal)
            End If
        End If

        Return dbl

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToDbl(ByVal vValue As Object, Optional ByVal iNumDigitsAfterDecimal As Short = -1) As Double
        'VERSION:	1.6
        'LAST REVISED:   22/5/2013
        'DESCRIPTION:	Converts to double, and cleans up DBNull
        'ADDED:         22/5/2013

        On Error GoTo ErrorHandler

        Dim dbl As Double = 0

        If IsNumber(vValue) Then
            dbl = CDbl(vValue)
            ' Same digit rule as ToSgl: -1 skips rounding, and 0 to 15 digits are accepted.
            If iNumDigitsAfterDecimal > -1 Then
                dbl = Math.Round(dbl, iNumDigitsAfterDecimal)
            End If
        End If

        Return dbl

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToDec(ByVal vValue As Object, Optional ByVal iNumDigitsAfterDecimal As Short = -1) As Decimal
        'VERSION:	1.6
        'LAST REVISED:   04/10/2013
        'DESCRIPTION:	Converts to decimal, and cleans up DBNull
        'CHANGES        04/10/2013 - Cleaned spelling mistake causing return value to be zero; Added a default value to more closely resemble the return value we want, plus it reduces unneeded code.

        On Error GoTo ErrorHandler

        Dim dec As Decimal = New Decimal

        If IsNumber(vValue) Then
            dec = CDec(vValue)
            If iNumDigitsAfterDecimal > -1 Then
                ' Decimal rounding accepts 0 to 28 digits and rounds halves to even, so 2.345 to 2
                ' places gives 2.34.
                dec = Math.Round(dec, iNumDigitsAfterDecimal)
            End If
        End If

        Return dec

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToLng(ByVal vValue As Object) As Long
        'VERSION:	1.7
        'LAST REVISED:  22/5/2013
        'DESCRIPTION:	Converts to long, and cleans up DBNull
        'ADDED:         22/5/2013

        On Error GoTo ErrorHandler

        If IsNumber(vValue) Then
            ' CLng also rounds halves to even, and a value outside the Long range goes to the
            ' error handler.
            Return CLng(vValue)
        Else 'IsNumber is false
            Return 0
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToBool(ByVal vValue As Object) As Boolean
        'VERSION: 		1.6
        'LAST REVISED:   	11/03/2014
        'DESCRIPTION:		Returns true or false depending on vValue
        'CHANGES:           11/03/2014 - Fixed a bug - BUG #132 - Reason - The function returned the input value due to missing "Else" statement

        On Error GoTo ErrorHandler

        If vValue IsNot Nothing Then
            ' The match is case-insensitive but exact. " yes", "2" and DBNull (whose text is "")
            ' all give False, and a Double 1.0 gives True because its text is "1".
            Select Case vValue.ToString.ToUpper
                Case "Y" : Return True
                Case "N" : Return False
                Case "YES" : Return True
                Case "NO" : Return False
                Case "1" : Return True
                Case "0" : Return False
                Case "TRUE" : Return True
                Case "FALSE" : Return False
                Case Else : Return False
            End Select
        End If
        Return False

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToDate(ByVal vValue As Object, Optional ByVal sDateFormat As String = "") As DateTime
        'VERSION:	1.7
        'LAST REVISED:   27/6/2013
        'DESCRIPTION:	Converts to date, and cleans up DBNull, more limited in formatting than the eqivalent date string function.
        'ADDED:         22/5/2013
        'CHANGES:       27/6/2013 - Added "," after Format(dteValue, sDateFormat )" - this removes the comma between the date and time "ddd d MMM, h:mm tt"

        On Error GoTo ErrorHandler

        Dim dteValue As DateTime

        If IsDate(vValue) Then
            dteValue = CDate(vValue)
        Else
            ' Input that is not a date gives the current time, not a fixed default, so callers
            ' cannot tell a bad input from a real current time.
            dteValue = Now()
        End If

        If sDateFormat <> "" Then
            ' The formatted text is parsed back with CDate under the current culture, so the
            ' format must produce text CDate can read. A date-only format such as DTDB gives
            ' midnight.
            dteValue = CDate(Format(dteValue, sDateFormat))
        End If

        Return dteValue

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Function ToDateStr(ByVal vValue As Object, Optional ByVal sFormat As String = "", Optional ByVal sCultureRegion As String = "") As String
        'VERSION:	1.7
        'LAST REVISED:   13/8/2013
        'DESCRIPTION:	Converts to date, and cleans up DBNull, more limited in formatting than the eqivalent date string function.
        'ADDED:         22/5/2013
        'CHANGES:       27/6/2013 - Added "," after Format(dteValue, sDateFormat )" - this removes the comma between the date and time "ddd d MMM, h:mm tt"
        '               13/8/2013 - Added sCultureRegion parameter and changed function to use the ToString overload.

        On Error GoTo ErrorHandler

        Dim dteValue As DateTime
        Dim sDate As String

        If IsDate(vValue) Then
            dteValue = CDate(vValue)
        Else
            dteValue = Now()
            'e.g. sCultureRegion = "en-AU" 
        End If

        If sCultureRegion <> "" Then
            ' An unknown culture name throws, and the function then returns Nothing.
            Dim c As New System.Globalization.CultureInfo(sCultureRegion)
            If sFormat <> "" Then
                sDate = dteValue.ToString(sFormat, c)
            Else
                sDate = dteValue.ToString(c)
            End If
        Else
            If sFormat <> "" Then
                sDate = dteValue.ToString(sFormat)
            Else
                sDate = dteValue.ToString
            End If
        End If

        Return sDate

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Sub CollectionFromString(ByRef cCollection As Collection, ByVal sString As String, ByVal sDelimiter As String, Optional ByVal bAppend As Boolean = False)
        'VERSION:	1.7
        'LAST REVISED:  22/5/2013
        'DESCRIPTION:	Populates a collection object from a single string value
        'ADDED:         27/5/2013
        'CHANGES:       07/04/2019 - Returns to v2.18

        On Error GoTo ErrorHandler

        ' The collection must already exist even when not appending; Nothing leaves the caller
        ' with no collection.
        If cCollection Is Nothing Then Exit Sub

        ' The ByRef parameter is replaced, so the caller's variable points to the new collection
        ' afterwards.
        If bAppend = False Then cCollection = New Collection

        If sString = "" Then Exit Sub

        'Split messages by the delimiter
        Dim arr() As String = sString.Split(sDelimiter)

        'Add each of the messages into the collection
        For i As Integer = 0 To UBound(arr)
            ' Items are added without keys, so duplicates and empty parts are kept. For example,
            ' "a;;b" gives "a", "", "b".
            cCollection.Add(arr(i).ToString, Nothing, Nothing, Nothing)
        Next

ErrorHandler:
        Call ShowError(Err, "")
    End Sub

    Public Function StringFromCollection(ByRef oCollection As Object, ByVal sDelimiter As String, Optional ByVal bUseTag As Boolean = False, Optional ByVal bStartAtZero As Boolean = False) As String
        'VERSION:	1.8
        'LAST REVISED:  22/06/2015
        'DESCRIPTION:	Returns a delimited string or collection values
        'ADDED:         27/5/2013
        'CHANGES:		22/07/2013 - Added to condition 'Not gnWizardDataCollectionObject Is Nothing' hope it won't mater.
        '               22/07/2013   Returns System.__ComObject sometimes if gnWizardDataCollectionObject is empty. So I added second condition 'AndAlso gnWizardDataCollectionObject.count > 0'
        '               21/02/2014 - Fixed an error with the IF statement, it needed P of Object evaluated before Switch evaluated, hence the If IsNothing T Tst Then Return ""
        '               22/06/2015 - Added new overload to fix bugs with ToReportDataset
        '               21/07/2016 - BUG #308 Fixed StringFromCollection issue where it wasn't returning the remaining uninterupted strings.

        On Error GoTo ErrorHandler

        Dim sString As String = ""

        If oCollection Is Nothing Then Return ""

        Dim iStart As Integer = 1
        Dim iEnd As Integer = 0

        ' The default walks a 1-based Collection from 1 to Count; zero-based lists need 0 to
        ' Count-1.
        If bStartAtZero Then
            iStart = 0
            iEnd = -1
        End If

        For i As Integer = iStart To oCollection.Count + iEnd
            If bUseTag Then
                ' With bUseTag, every item must expose a Tag member, because the access is
                ' late-bound.
                sString &= oCollection.Item(i).Tag & sDelimiter
            Else
                sString &= oCollection.Item(i).ToString & sDelimiter
            End If
        Next

        ' Only one trailing delimiter is removed. For example, "a", "b" with ";" gives "a;b;" and
        ' then "a;b".
        TrimEnd(sString, sDelimiter)

        Return sString

ErrorHandler:
        Call ShowError(Err, "")
    End Function

    Public Sub TrimStart(ByRef sString As String, ByVal sStartCharacter As String)
        'VERSION:	1.6
        'LAST REVISED:  1/01/2012
        'DESCRIPTION:	This function trims the text characters from the start of the string.
        'CHANGES:		Allowed sCharacters to be equal to a string to remove not a single character as previously designed.

        On Error GoTo ErrorHandler

        ' Removes at most one occurrence, so "--x" with "-" gives "-x".
        If Left(sString, Len(sStartCharacter)) = sStartCharacter Then
            sString = Mid(sString, Len(sStartCharacter) + 1, Len(sString) - Len(sStartCharacter))
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Sub

    Public Sub TrimEnd(ByRef sString As String, ByVal sEndCharacter As String)
        'VERSION:	1.7
        'LAST REVISED:   22/5/2013
        'DESCRIPTION:	This function trims the text characters from the end of the string.
        'ADDED:         22/5/2013
        'CHANGES:       11/10/2013 - note the echo of the command removes the characters while tracking back the string until reached sString value.

        On Error GoTo ErrorHandler

        ' Removes at most one occurrence from the end, like TrimStart.
        If Right(sString, Len(sEndCharacter)) = sEndCharacter Then
            sString = Mid(sString, 1, Len(sString) - Len(sEndCharacter))
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Sub

    Public Function ConvertBytes(ByVal bytes As Int64, Optional ByVal bDecimalPlaces As Byte = 2) As String
        'Purpose: To convert bytes into a readable format
        'Parameters: bytes = Number of bytes
        'Returns: File size in a readable format (MB, KB or Bytes)
        'LAST REVISED:   04/04/2019
        'CHANGES:       04/04/2019 - Added bDecimalPlaces

        On Error GoTo ErrorHandler

        Dim i As Double

        If bytes >= 1024 Then ' Enough for a KB
            ' Convert to KB
            i = FormatNumber(bytes / 1024, bDecimalPlaces)

            If i >= 1024 Then 'Enough for a MB
                'Convert to MB
                Return CDbl(FormatNumber(i / 1024, bDecimalPlaces)) & " MB"
            Else
                'Amount in KB
                Return i & " KB"
            End If
        Else
            ' Return the number of bytes
            Return bytes & " Bytes"
        End If

ErrorHandler:
        Call ShowError(Err, "")
    End Function

End Module
