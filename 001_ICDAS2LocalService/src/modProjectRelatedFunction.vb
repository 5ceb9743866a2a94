' Shared helpers for the service. Some pad numeric strings with zeros, truncate or bump decimals
' through their text form, convert to binary, compute an XOR checksum and format dates. The rest
' write plain text files in Application.StartupPath, each named by kind, date and, for some, an
' equipment id. Creating a new day's data, error or alarm file also deletes the file of that kind
' dated exactly 30 days back. The diagnosis and alarm writers skip a message that already appears
' in that day's file. WriteConfigFile stores an encrypted business unit code in Config.ini, and
' CheckActivation decrypts each line of that file looking for a match.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Net.NetworkInformation
Imports Microsoft.VisualBasic.Strings
Imports System.Text
Imports System.Windows.Forms

Module modProjectRelatedFunction
    ''' <summary>
    ''' Left-pads with zeros to four characters. The loop runs from 3 down to the current length,
    ''' which is 4 minus the length, so "7" becomes "0007" and "" becomes "0000". Strings of four or
    ''' more characters come back as given.
    ''' </summary>
    Public Function MakeString(ByVal strString As String) As String

        Dim intLength, intCounter As Integer

        Try

            MakeString = strString
            If Len(strString) < 4 Then

                intLength = Len(strString)

                For intCounter = 3 To intLength Step -1

                    strString = "0" & strString

                Next

            End If

            MakeString = strString

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Pads to any width. The loop counts from intLength - 1 down to the current length, adding
    ''' intLength minus length zeros, so ("42", 5) gives "00042". Input already at or over the width
    ''' is returned untouched.
    ''' </summary>
    Public Function MakeString(ByVal strString As String, ByVal intLength As Integer) As String

        Dim intLen, intCounter As Integer

        Try

            MakeString = strString
            If Len(strString) < intLength Then

                intLen = Len(strString)

                For intCounter = intLength - 1 To intLen Step -1

                    strString = "0" & strString

                Next

            End If

            MakeString = strString

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Two-character form: "5" becomes "05", "" becomes "00", and anything of length 2 or more is
    ''' unchanged.
    ''' </summary>
    Public Function Make2DigitString(ByVal strString As String) As String

        Dim intLength, intCounter As Integer

        Try
            Make2DigitString = strString
            If Len(strString) < 2 Then

                intLength = Len(strString)

                For intCounter = 1 To intLength Step -1

                    strString = "0" & strString

                Next

            End If

            Make2DigitString = strString

        Catch ex As Exception

        End Try

    End Function

    Public Function GetAlarmDesc(ByVal intAlarmCode As Integer)

        Dim strAlarmDesc As Object = ""

        Return strAlarmDesc

    End Function

    ''' <summary>
    ''' Truncates toward zero by cutting the number's text just after the first "." character. For
    ''' example, 12.75 gives "12." and then 12, and -2.5 gives "-2." and then -2. A value whose text
    ''' has no "." is returned as is.
    ''' </summary>
    Public Function roundDown(ByVal dblValue As Double) As Double

        Dim intindex As Long

        Try

            intindex = InStr(1, dblValue, ".", CompareMethod.Text)
            If intindex > 0 Then
                ' The kept text, such as "12.", becomes a Double again through the implicit
                ' conversion that Option Strict Off permits.
                roundDown = Left(dblValue, intindex)
            Else
                roundDown = dblValue
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Cuts the fraction the same way and then adds one, so 12.25 gives "12." + 1 = 13 and -2.5
    ''' gives -1. Whole numbers have no "." and come back unchanged rather than incremented.
    ''' </summary>
    Public Function roundUp(ByVal dblValue As Double) As Double

        Dim intindex As Long

        Try

            intindex = InStr(1, dblValue, ".", CompareMethod.Text)
            If intindex > 0 Then
                roundUp = Left(dblValue, intindex) + 1
            Else
                roundUp = dblValue
            End If

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Builds the binary text by repeated halving, putting each remainder in front: 6 gives "0",
    ''' then "10", then "110". Zero yields "0" because the first digit is taken before the loop.
    ''' </summary>
    Public Function DecimalToBinary(ByVal DecimalNum As Long) As String

        Dim intNum As Long
        Dim strBin As String

        intNum = DecimalNum
        ' Str$ puts a leading space before non-negative numbers, so Trim$ is needed.
        strBin = Trim$(Str$(intNum Mod 2))

        Do
            intNum = intNum \ 2
            If intNum = 0 Then Exit Do
            strBin = Trim$(Str$(intNum Mod 2)) & strBin
        Loop

        DecimalToBinary = strBin

    End Function

    ''' <summary>
    ''' Returns the XOR of every ASCII byte of the command as uppercase hex with no leading zeros.
    ''' For example, "AB" gives 0x41 Xor 0x42 = 3, returned as "3". A one-character or empty command
    ''' leaves the sum at 0 and returns "0". Any exception returns an empty string.
    ''' </summary>
    Public Function GetCRCCheksum(ByVal command As String) As String

        Try

            Dim intCheckSum As Integer = 0
            Dim length As Integer = command.Length
            Dim retByte As String()
            ' ASCIIEncoding gives one byte per character and turns non-ASCII characters into "?",
            ' so an array sized to the string length holds every byte.
            retByte = New String(length - 1) {}
            Dim encoding As New ASCIIEncoding
            Dim byteArr As Byte() = encoding.GetBytes(command)
            Dim i As Integer
            For i = 0 To byteArr.Length - 1
                retByte(i) = String.Format("{0:X}", byteArr(i))
                ' At index 1 the sum is seeded from bytes 0 and 1 together; each later byte is
                ' then folded in one at a time.
                If (i >= 1) Then
                    If (i = 1) Then
                        intCheckSum = Convert.ToInt32(retByte(0), 16) Xor Convert.ToInt32(retByte(i), 16)
                    Else
                        intCheckSum = intCheckSum Xor Convert.ToInt32(retByte(i), 16)
                    End If
                End If
            Next i
            Return intCheckSum.ToString("X")

        Catch ex As Exception
            GetCRCCheksum = String.Empty
        End Try

    End Function

    ''' <summary>
    ''' intLogData picks the log: 0 is a monthly general log with the message upper-cased, 1 a daily
    ''' data log and 2 a daily error log with no equipment id. Other values write nothing. The MMM
    ''' part of each file name comes from the current culture.
    ''' </summary>
    Public Sub WriteLogFile(ByVal strMsg As String, ByVal intLogData As Integer, Optional ByVal strLogEquipmentId As String = "")

        Dim sw As StreamWriter

        Try

            If intLogData = 0 Then

                If File.Exists(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & "-" & strLogEquipmentId & ".ini") = True Then

                    sw = File.AppendText(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & "-" & strLogEquipmentId & ".ini")

                Else

                    sw = File.CreateText(Application.StartupPath & "\LogFile-" & Now.ToString("MMM-yyyy") & "-" & strLogEquipmentId & ".ini")

                End If

                sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & strMsg.ToUpper)

            End If

            If intLogData = 1 Then

                If File.Exists(Application.StartupPath & "\DataLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini") = True Then

                    sw = File.AppendText(Application.StartupPath & "\DataLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")
                    sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Records Date Time : " & strMsg)

                Else

                    ' Pruning happens only when a day's data file is first created, and only the
                    ' file dated exactly 30 days back is checked. Files from days with no logging
                    ' thirty days later are never removed.
                    sw = File.CreateText(Application.StartupPath & "\DataLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")
                    sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Records Date Time : " & strMsg)

                    'Delete File if File Exists after 30 Days
                    If File.Exists(Application.StartupPath & "\DataLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini") Then

                        File.Delete(Application.StartupPath & "\DataLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")

                    End If

                End If

            End If

            If intLogData = 2 Then

                If File.Exists(Application.StartupPath & "\ErrorLogFile-" & Now.ToString("dd-MMM-yyyy") & ".ini") Then
                    sw = File.AppendText(Application.StartupPath & "\ErrorLogFile-" & Now.ToString("dd-MMM-yyyy") & ".ini")
                    sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Error Message : " & strMsg)
                Else
                    ' Error logs are pruned by the same rule: only at creation, and only the file
                    ' dated exactly 30 days earlier.
                    sw = File.CreateText(Application.StartupPath & "\ErrorLogFile-" & Now.ToString("dd-MMM-yyyy") & ".ini")
                    sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Error Message : " & strMsg)

                    'Delete File if File Exists after 30 Days
                    If File.Exists(Application.StartupPath & "\ErrorLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & ".ini") Then

                        File.Delete(Application.StartupPath & "\ErrorLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & ".ini")

                    End If
                End If

            End If

            ' One Close serves whichever branch opened the writer and flushes the line to disk.
            sw.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends a timestamped line to the daily diagnosis file unless the same text already appears
    ''' in it, so a repeated message is kept once per day.
    ''' </summary>
    Public Sub WriteDiagnosisFile(ByVal strMsg As String)

        Dim sw As StreamWriter = Nothing
        Dim intLook As Integer
        Dim strHtml As String

        Try

            If Not File.Exists(Application.StartupPath & "\DiagnosisFile-" & Now.ToString("dd-MMM-yyyy") & ".ini") Then
                sw = File.CreateText(Application.StartupPath & "\DiagnosisFile-" & Now.ToString("dd-MMM-yyyy") & ".ini")
                sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & " : " & strMsg)
            Else
                strHtml = File.ReadAllText(Application.StartupPath & "\DiagnosisFile-" & Now.ToString("dd-MMM-yyyy") & ".ini")
                ' The check is a substring search over the whole file, so a message contained
                ' inside an earlier, longer one also counts as already logged.
                intLook = strHtml.IndexOf(strMsg)
                If intLook < 0 Then
                    sw = File.AppendText(Application.StartupPath & "\DiagnosisFile-" & Now.ToString("dd-MMM-yyyy") & ".ini")
                    sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & " : " & strMsg)
                End If
            End If

            ' sw stays Nothing when the message was already present, hence the check before Close.
            If Not IsNothing(sw) Then
                sw.Close()
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Daily alarm log per equipment id, with the same once-per-day duplicate check as
    ''' WriteDiagnosisFile. When the message is already in the file, nothing is written.
    ''' </summary>
    Public Sub WriteAlarmLogFile(ByVal strMsg As String, Optional ByVal strLogEquipmentId As String = "")

        Dim sw As StreamWriter
        Dim intLook As Integer
        Dim strHtml As String

        Try

            If File.Exists(Application.StartupPath & "\AlarmLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini") Then
                strHtml = File.ReadAllText(Application.StartupPath & "\AlarmLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")
                intLook = strHtml.IndexOf(strMsg)
                If intLook < 0 Then
                    sw = File.AppendText(Application.StartupPath & "\AlarmLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")
                    sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Alarm Query : " & strMsg)
                End If
            Else
                ' Creating the day's file also deletes the alarm file dated exactly 30 days
                ' earlier for the same equipment id.
                sw = File.CreateText(Application.StartupPath & "\AlarmLogFile-" & Now.ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")
                sw.WriteLine("System Date Time : " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ChrW(9) & "Alarm Query : " & strMsg)

                'Delete File if File Exists after 30 Days
                If File.Exists(Application.StartupPath & "\AlarmLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini") Then

                    File.Delete(Application.StartupPath & "\AlarmLogFile-" & Now.AddDays(-30).ToString("dd-MMM-yyyy") & "-" & strLogEquipmentId & ".ini")

                End If
            End If

            sw.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends an upper-cased, timestamped line to the fixed file QUALEMEX.ini, creating it on
    ''' first use. Unlike the other logs, its timestamp uses the yyyy-MMM-dd order.
    ''' </summary>
    Public Sub WriteDogleFile(ByVal strMsg As String)

        Dim sw As StreamWriter

        Try

            If Not File.Exists(Application.StartupPath & "\QUALEMEX.ini") Then

                sw = File.CreateText(Application.StartupPath & "\QUALEMEX.ini")

            Else
                sw = File.AppendText(Application.StartupPath & "\QUALEMEX.ini")
            End If

            sw.WriteLine(Now.ToString("yyyy-MMM-dd HH:mm:ss") & ChrW(9) & strMsg.ToUpper)
            sw.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes the encrypted code only when Config.ini does not exist yet. An existing file is left
    ''' unchanged, so the first code written stays the one CheckActivation finds.
    ''' </summary>
    Public Sub WriteConfigFile(ByVal strBusinessUnitCode As String)

        Dim sw As StreamWriter

        Try

            If Not File.Exists(Application.StartupPath & "\Config.ini") Then

                sw = File.CreateText(Application.StartupPath & "\Config.ini")
                sw.WriteLine(clsCryptography.Encrypt(strBusinessUnitCode))

            End If

            sw.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends the string as given, one line per call, to RollBack.ini, creating the file when it
    ''' is absent.
    ''' </summary>
    Public Sub WriteRollBackFile(ByVal strRollBackString As String)

        Dim sw As StreamWriter

        Try

            If Not File.Exists(Application.StartupPath & "\RollBack.ini") Then

                sw = File.CreateText(Application.StartupPath & "\RollBack.ini")

            Else
                sw = File.AppendText(Application.StartupPath & "\RollBack.ini")
            End If

            sw.WriteLine(strRollBackString)
            sw.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns True as soon as one decrypted line of Config.ini equals the given code. Any
    ''' exception, such as a missing Config.ini, gives False.
    ''' </summary>
    Public Function CheckActivation(ByVal strBusinessUnitCode As String) As Boolean

        Dim sr As StreamReader
        Dim strTempResult As String

        Try

            CheckActivation = False
            sr = File.OpenText(Application.StartupPath & "\Config.ini")

            Do While sr.Peek() <> -1

                strTempResult = clsCryptography.Decrypt(sr.ReadLine)
                If strTempResult = strBusinessUnitCode Then
                    CheckActivation = True
                    Exit Function
                End If

            Loop

            sr.Close()

        Catch ex As Exception
            CheckActivation = False
        End Try

    End Function

    ''' <summary>
    ''' Formats without zero padding: month 3, day 5 and time 09:07:02 give "/3/5 9:7:2" after the
    ''' year. DBNull returns the literal text "NUll", and strings are parsed by CDate under the
    ''' current culture.
    ''' </summary>
    Public Function TranslateDateTime(ByVal strValue As Object) As String

        Dim dtDate As DateTime

        If Not IsDBNull(strValue) Then

            dtDate = CDate(strValue)
            TranslateDateTime = dtDate.Year & "/" & dtDate.Month & "/" & dtDate.Day & " " & Hour(dtDate) & ":" & Minute(dtDate) & ":" & Second(dtDate)

        Else

            TranslateDateTime = "NUll"

        End If

    End Function

End Module
