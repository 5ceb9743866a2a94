' Formatting helpers: zero-padding of strings, truncation of doubles through their text form,
' month names, and an archive year taken from today's date.
Option Compare Text

Module modProjectRelatedFunction
    ''' <summary>
    ''' Left-pads with zeros to four characters, because the loop runs 4 minus Len times: "7"
    ''' becomes "0007", and four or more characters are returned unchanged.
    ''' </summary>
    Function MakeString(ByVal strString As String) As String

        Try
            MakeString = strString
            If Len(strString) < 4 Then
                For intCount = 3 To Len(strString) Step -1
                    strString = "0" & strString
                Next
            End If
            MakeString = strString
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same scheme for two characters: "5" becomes "05" and "" becomes "00".
    ''' </summary>
    Function Make2DigitString(ByVal strString As String) As String

        Try
            Make2DigitString = strString
            If Len(strString) < 2 Then
                For intCount = 1 To Len(strString) Step -1
                    strString = "0" & strString
                Next
            End If
            Make2DigitString = strString
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Truncates toward zero by cutting the number's text just after the dot: 12.7 becomes "12."
    ''' and then 12, and -3.4 becomes -3. If CStr does not write "." as the decimal separator, the
    ''' value comes back unchanged.
    ''' </summary>
    Function roundDown(ByVal dblValue As Double) As Double
        Dim intPos As Long
        Try
            intPos = InStr(1, CStr(dblValue), ".")

            If intPos > 0 Then
                roundDown = CDbl(Left(dblValue, intPos))
            Else
                roundDown = dblValue
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Information, "Round Down")
        End Try

    End Function
    ''' <summary>
    ''' Same cut plus one: 12.2 gives 13, while a whole number such as 12 has no dot and stays 12.
    ''' </summary>
    Function roundUp(ByVal dblValue As Double) As Double
        Dim intPos As Long
        Try
            intPos = InStr(1, CStr(dblValue), ".")

            If intPos > 0 Then
                roundUp = CDbl(Left(dblValue, intPos)) + 1
            Else
                roundUp = dblValue
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Information, "Round Up")
        End Try

    End Function

    ''' <summary>
    ''' Year 1 only carries the month; the name follows the current culture, e.g. 3 gives "Mar" or
    ''' "March".
    ''' </summary>
    Function GetMonthName(ByVal monthNum As Integer, ByVal abbreviate As Boolean) As String
        If monthNum < 1 OrElse monthNum > 12 Then
            Throw New ArgumentOutOfRangeException("monthNum")
        End If

        Dim tempDate As New DateTime(1, monthNum, 1)
        If abbreviate Then
            Return tempDate.ToString("MMM")
        Else
            Return tempDate.ToString("MMMM")
        End If
    End Function
    ''' <summary>
    ''' In month 5 of year Y this gives Y-2; in months 1 to 3, e.g. month 2, it gives Y-3.
    ''' </summary>
    Function getArchieveYear() As String
        Dim strYear As String = Now.AddYears(-2).Year.ToString
        If Now.Month < 4 Then
            strYear = Now.AddYears(-3).Year.ToString
        End If

        Return strYear
    End Function

End Module
