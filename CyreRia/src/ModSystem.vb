Imports MySql.Data.MySqlClient
Imports System.Management
Imports System
Imports System.Math
Imports System.Net.NetworkInformation

''' <summary>
''' Module-level fields hold paths and license state that the methods below read and overwrite, so
''' callers must set strNazovLangIni and strLicenFirma before the ini and license routines that use
''' them.
''' </summary>
Module ModSystem
    ''' <summary>
    ''' erro writes one log file per day into this folder, which sits under the user's Documents
    ''' folder.
    ''' </summary>
    Public strCestaLog As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToString + "\" + "Obmemex" + "\" + "Log" + "\"
    ''' <summary>
    ''' NacitatZIni and UlozitDoIni use Config.ini in this folder when the ini number is 1.
    ''' </summary>
    Public strCestaIni As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToString + "\" + "Obmemex" + "\" + "Config" + "\"
    Public strMenoLogSuboru As String
    ''' <summary>
    ''' Language ini file name, looked up in CurDir()\Language\ when the ini number is 2; it is
    ''' empty until the caller assigns it.
    ''' </summary>
    Public strNazovLangIni As String
    Public strFrmPreUdaj As String
    Public bolVisibleApp As Boolean = False
    Public strDtbMeno As String
    Public strDtbIp As String
    Public strDtbPrMeno As String
    Public strDtbHeslo As String
    Public strSerialNumber As String
    Public strLicenFirma As String
    Public strLicencnyKey As String
    ''' <summary>
    ''' OverLicenciu overwrites this with the digit at index 12 of whatever key it checks, even when
    ''' the check fails.
    ''' </summary>
    Public intLicenUser As Integer
    Public intIdSoft As Integer = 0
    Public bytRestartApp As Byte = 0
    ''' <summary>
    ''' User count that ZistPocetUserLicenciaRetunInteger returns whenever a key fails validation,
    ''' cannot be parsed or has an unknown count digit.
    ''' </summary>
    Public bytLicenUserNereg As Byte = 2

    ''' <summary>
    ''' ANSI entry point: the caller supplies a space-filled buffer in lpReturnedString and its size
    ''' in lpString, and the return value is the number of characters copied into it.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lpString As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Appends a timestamped entry to the daily log file; plac is expected to be a stack trace, and
    ''' only its tail is kept.
    ''' </summary>
    Public Sub erro(ByVal errMsg As String, ByVal plac As String)
        ' Every failure, including an unwritable folder, is swallowed here, so logging never
        ' raises an error back into the caller's own Catch block.
        Try
            Dim timeStamp As DateTime = DateTime.Now
            Dim strPomXlog As String = plac
            ' The last "at " marks the last stack frame, so only that frame is logged rather than
            ' the whole trace.
            Dim intPomZlog As Integer = strPomXlog.LastIndexOf("at ")
            ' The ddMMyyyy date gives a name such as log_31012024.txt, so entries from the same
            ' day share one file.
            strMenoLogSuboru = strCestaLog & "log_" & DateTime.Now.Date.ToString("ddMMyyyy") & ".txt"
            If Not IO.File.Exists(strMenoLogSuboru) Then
                My.Computer.FileSystem.WriteAllText(strMenoLogSuboru, "", False)
            End If
            ' The test is > 0, so a trace that begins with "at " or lacks it entirely logs only
            ' the message.
            If intPomZlog > 0 Then
                strPomXlog = errMsg & vbCrLf & strPomXlog.Substring(intPomZlog) & vbCrLf
            Else
                strPomXlog = errMsg & vbCrLf
            End If
            My.Computer.FileSystem.WriteAllText(strMenoLogSuboru, timeStamp & " :" & strPomXlog, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one key/value pair through the Win32 ini API, with bytCisloIniSuboru choosing the
    ''' file; strCestaKSuboru is read only when that number is 0.
    ''' </summary>
    Public Sub UlozitDoIni(ByVal strSekcia As String, ByVal strNazov As String, ByVal strHodnota As String, ByVal bytCisloIniSuboru As Byte, ByVal strCestaKSuboru As String)
        Try
            Dim strCesta As String

            ' 0 means the explicit path, 1 means Config.ini and 2 means the language file; any
            ' other number writes nothing, and no error is raised.
            If bytCisloIniSuboru = 0 Then
                WritePrivateProfileString(strSekcia, strNazov, strHodnota, strCestaKSuboru)
            ElseIf bytCisloIniSuboru = 1 Then
                strCesta = strCestaIni & "Config.ini"
                WritePrivateProfileString(strSekcia, strNazov, strHodnota, strCesta)
            ElseIf bytCisloIniSuboru = 2 Then
                strCesta = CurDir() & "\Language\" & strNazovLangIni
                WritePrivateProfileString(strSekcia, strNazov, strHodnota, strCesta)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads one ini value of at most intVelkost characters, from the file chosen in the same way
    ''' as in UlozitDoIni, and returns the default when nothing is found.
    ''' </summary>
    Public Function NacitatZIni(ByVal strSekcia As String, ByVal strNazov As String, ByVal strDefaultHodnota As String, ByVal intVelkost As Integer, ByVal bytCisloIniSuboru As Byte, ByVal strCestaKSUboru As String)
        Dim stmp As String
        Dim nPocZnakov As Integer
        Dim strCesta As String
        Try
            ' The API writes into this preallocated string, so it must already be intVelkost
            ' characters long.
            stmp = Space(intVelkost)
            If bytCisloIniSuboru = 0 Then
                nPocZnakov = GetPrivateProfileString(strSekcia, strNazov, strDefaultHodnota, stmp, intVelkost, strCestaKSUboru)
            ElseIf bytCisloIniSuboru = 1 Then
                strCesta = strCestaIni & "Config.ini"
                nPocZnakov = GetPrivateProfileString(strSekcia, strNazov, strDefaultHodnota, stmp, intVelkost, strCesta)
            ElseIf bytCisloIniSuboru = 2 Then
                strCesta = CurDir() & "\Language\" & strNazovLangIni
                nPocZnakov = GetPrivateProfileString(strSekcia, strNazov, strDefaultHodnota, stmp, intVelkost, strCesta)
            End If
            ' Trims the buffer to the count the API returned; with an unknown ini number the count
            ' stays 0, so the default is returned.
            stmp = stmp.Substring(0, nPocZnakov)
            ' An empty stored value is also replaced by the default; if an exception occurs, the
            ' function falls out of the Catch and returns Nothing.
            If stmp = "" Then
                Return strDefaultHodnota
            Else
                Return stmp
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Turns each character into its code multiplied by one of ten multipliers, chosen by position,
    ''' and ends each product with ":"; DeCrypt reverses this with the same set number.
    ''' </summary>
    Public Function Crypt(ByVal strCode As String, ByVal bytCisloKodu As Byte)
        Dim i As Integer
        Dim byt1, byt2, byt3, byt4, byt5, byt6, byt7, byt8, byt9, byt10 As Byte
        Dim strZakodovany As String = ""
        ' Four multiplier sets exist; any other set number leaves every multiplier at 0, so each
        ' encoded character becomes "0".
        If bytCisloKodu = 0 Then
            byt1 = 96
            byt2 = 27
            byt3 = 89
            byt4 = 191
            byt5 = 52
            byt6 = 19
            byt7 = 156
            byt8 = 231
            byt9 = 41
            byt10 = 16
        ElseIf bytCisloKodu = 1 Then
            byt1 = 59
            byt2 = 73
            byt3 = 167
            byt4 = 61
            byt5 = 46
            byt6 = 45
            byt7 = 140
            byt8 = 200
            byt9 = 49
            byt10 = 148
        ElseIf bytCisloKodu = 2 Then
            byt1 = 206
            byt2 = 189
            byt3 = 154
            byt4 = 63
            byt5 = 247
            byt6 = 16
            byt7 = 135
            byt8 = 42
            byt9 = 49
            byt10 = 17
        ElseIf bytCisloKodu = 3 Then
            byt1 = 13
            byt2 = 23
            byt3 = 32
            byt4 = 128
            byt5 = 240
            byt6 = 53
            byt7 = 49
            byt8 = 168
            byt9 = 45
            byt10 = 97

        End If
        Try
            ' Position i uses multiplier (i mod 10)+1, but only for i up to 49; with set 0, "A"
            ' (code 65) at position 0 gives 65*96 = 6240.
            For i = 0 To strCode.Length - 1
                If i = 0 Or i = 10 Or i = 20 Or i = 30 Or i = 40 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt1)
                If i = 1 Or i = 11 Or i = 21 Or i = 31 Or i = 41 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt2)
                If i = 2 Or i = 12 Or i = 22 Or i = 32 Or i = 42 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt3)
                If i = 3 Or i = 13 Or i = 23 Or i = 33 Or i = 43 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt4)
                If i = 4 Or i = 14 Or i = 24 Or i = 34 Or i = 44 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt5)
                If i = 5 Or i = 15 Or i = 25 Or i = 35 Or i = 45 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt6)
                If i = 6 Or i = 16 Or i = 26 Or i = 36 Or i = 46 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt7)
                If i = 7 Or i = 17 Or i = 27 Or i = 37 Or i = 47 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt8)
                If i = 8 Or i = 18 Or i = 28 Or i = 38 Or i = 48 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt9)
                If i = 9 Or i = 19 Or i = 29 Or i = 39 Or i = 49 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt10)
                ' The separator is appended for every character, including those past index 49,
                ' which therefore contribute only ":".
                strZakodovany = strZakodovany + ":"
            Next

        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
        Return strZakodovany
    End Function

    ''' <summary>
    ''' Rebuilds text from Crypt output by collecting the digits between separators and dividing
    ''' each number by the multiplier for its ordinal position.
    ''' </summary>
    Public Function DeCrypt(ByVal strCode As String, ByVal bytCisloKodu As Byte)
        Dim i As Integer
        Dim strZadkodovany As String = ""
        Dim byt1, byt2, byt3, byt4, byt5, byt6, byt7, byt8, byt9, byt10 As Byte
        Dim strPomocna As String = ""
        Dim bytSpocitanie As Byte = 0

        If bytCisloKodu = 0 Then
            byt1 = 96
            byt2 = 27
            byt3 = 89
            byt4 = 191
            byt5 = 52
            byt6 = 19
            byt7 = 156
            byt8 = 231
            byt9 = 41
            byt10 = 16
        ElseIf bytCisloKodu = 1 Then
            byt1 = 59
            byt2 = 73
            byt3 = 167
            byt4 = 61
            byt5 = 46
            byt6 = 45
            byt7 = 140
            byt8 = 200
            byt9 = 49
            byt10 = 148
        ElseIf bytCisloKodu = 2 Then
            byt1 = 206
            byt2 = 189
            byt3 = 154
            byt4 = 63
            byt5 = 247
            byt6 = 16
            byt7 = 135
            byt8 = 42
            byt9 = 49
            byt10 = 17
        ElseIf bytCisloKodu = 3 Then
            byt1 = 13
            byt2 = 23
            byt3 = 32
            byt4 = 128
            byt5 = 240
            byt6 = 53
            byt7 = 49
            byt8 = 168
            byt9 = 45
            byt10 = 97
        End If
        Try
            For i = 0 To strCode.Length - 1
                ' Digits accumulate until a ":" closes the current number; any text after the last
                ' ":" is never decoded.
                If strCode.Substring(i, 1) <> ":" Then
                    strPomocna = strPomocna + strCode.Substring(i, 1)
                Else
                    ' With set 0, "6240:" as the first group gives 6240/96 = 65, which Chr turns
                    ' back into "A".
                    If (bytSpocitanie = 0) Or (bytSpocitanie = 10) Or (bytSpocitanie = 20) Or (bytSpocitanie = 30) Or (bytSpocitanie = 40) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt1)
                    If (bytSpocitanie = 1) Or (bytSpocitanie = 11) Or (bytSpocitanie = 21) Or (bytSpocitanie = 31) Or (bytSpocitanie = 41) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt2)
                    If (bytSpocitanie = 2) Or (bytSpocitanie = 12) Or (bytSpocitanie = 22) Or (bytSpocitanie = 32) Or (bytSpocitanie = 42) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt3)
                    If (bytSpocitanie = 3) Or (bytSpocitanie = 13) Or (bytSpocitanie = 23) Or (bytSpocitanie = 33) Or (bytSpocitanie = 43) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt4)
                    If (bytSpocitanie = 4) Or (bytSpocitanie = 14) Or (bytSpocitanie = 24) Or (bytSpocitanie = 34) Or (bytSpocitanie = 44) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt5)
                    If (bytSpocitanie = 5) Or (bytSpocitanie = 15) Or (bytSpocitanie = 25) Or (bytSpocitanie = 35) Or (bytSpocitanie = 45) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt6)
                    If (bytSpocitanie = 6) Or (bytSpocitanie = 16) Or (bytSpocitanie = 26) Or (bytSpocitanie = 36) Or (bytSpocitanie = 46) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt7)
                    If (bytSpocitanie = 7) Or (bytSpocitanie = 17) Or (bytSpocitanie = 27) Or (bytSpocitanie = 37) Or (bytSpocitanie = 47) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt8)
                    If (bytSpocitanie = 8) Or (bytSpocitanie = 18) Or (bytSpocitanie = 28) Or (bytSpocitanie = 38) Or (bytSpocitanie = 48) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt9)
                    If (bytSpocitanie = 9) Or (bytSpocitanie = 19) Or (bytSpocitanie = 29) Or (bytSpocitanie = 39) Or (bytSpocitanie = 49) Then strZadkodovany = strZadkodovany + Chr(CInt(strPomocna) / byt10)
                    ' The counter counts completed groups rather than input characters, so the
                    ' group number selects the multiplier exactly as the character position did in
                    ' Crypt.
                    bytSpocitanie += 1
                    strPomocna = ""
                End If
            Next

        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
        Return strZadkodovany
    End Function

    ''' <summary>
    ''' Maps the count digit of a valid license key to a number of allowed users, falling back to
    ''' bytLicenUserNereg otherwise.
    ''' </summary>
    Public Function ZistPocetUserLicenciaRetunInteger(strLicKey As String)
        Try
            ' The 13th character is converted to a Byte; a non-digit or a key shorter than 13
            ' characters throws, and the Catch returns the fallback.
            Dim bytZistPocetUser As Byte = strLicKey.Substring(12, 1)

            ' The key is checked against this machine's hardware key and the company name in
            ' strLicenFirma.
            If OverLicenciu(strLicKey, strLicenFirma) = True Then
                If bytZistPocetUser = 1 Then
                    Return 25
                ElseIf bytZistPocetUser = 2 Then
                    Return 50
                ElseIf bytZistPocetUser = 3 Then
                    Return 250
                ElseIf bytZistPocetUser = 4 Then
                    Return 30000
                Else
                    Return bytLicenUserNereg
                End If
            Else
                Return bytLicenUserNereg
            End If
        Catch ex As Exception
            Return bytLicenUserNereg
        End Try
    End Function

    ''' <summary>
    ''' Validates a key by regenerating it from this machine's hardware key, the encoded company
    ''' name and the key's own count digit, then comparing the two strings exactly.
    ''' </summary>
    Public Function OverLicenciu(strLicKey As String, strFirma As String)
        Dim strHWRKey As String = ZistiHWRKey()
        Dim strLicenKey As String
        Dim strCryptHWKey As String = CryptHWKey(strFirma)
        ' No Try guards this method, so a short key or a non-digit here throws to the caller.
        intLicenUser = strLicKey.Substring(12, 1)

        strLicenKey = VygenerujLicencnyKey(strHWRKey, intLicenUser, strCryptHWKey)
        If strLicenKey = strLicKey Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds a key from 12 chosen characters of the 30-digit hardware key, the license count, and
    ''' a product of several numbers derived from the hardware key and the encoded company name.
    ''' </summary>
    Public Function VygenerujLicencnyKey(ByVal strHWRKey As String, ByVal IntPocetLic As Integer, ByVal strFirma As String)
        Dim strNovyKey As String = ""
        Dim intDel As Integer
        Dim intSuciet As Integer = 0
        Dim intZnaky As Integer
        Dim intSplit As Integer
        Try
            ' Sums the 30 digits of the hardware key; a non-digit throws, and the loop stops with
            ' the partial sum already reached.
            For intZnaky = 0 To 29
                intSuciet = intSuciet + CInt(strHWRKey.Substring(intZnaky, 1))
            Next
        Catch ex As Exception
        End Try

        ' Twelve characters taken from fixed positions, with position 21 used twice, form the key
        ' prefix.
        strNovyKey = strNovyKey & strHWRKey.Substring(1, 1) & strHWRKey.Substring(7, 1) & strHWRKey.Substring(4, 1) & strHWRKey.Substring(21, 1) & strHWRKey.Substring(12, 1) & strHWRKey.Substring(18, 1) & strHWRKey.Substring(24, 1) & strHWRKey.Substring(10, 1) & strHWRKey.Substring(21, 1) & strHWRKey.Substring(19, 1) & strHWRKey.Substring(3, 1) & strHWRKey.Substring(8, 1)
        ' Because the prefix is exactly 12 characters, the first digit of the count lands at index
        ' 12, which is where OverLicenciu and ZistPocetUserLicenciaRetunInteger read it back.
        strNovyKey = strNovyKey & IntPocetLic
        ' The three characters at positions 5 to 7 are read as one number; for example, "123"
        ' becomes 123.
        intDel = strHWRKey.Substring(5, 3)
        intZnaky = strFirma.Length
        ' Adds the first and last digits of strFirma, which callers pass as CryptHWKey output, so
        ' both characters are digits.
        intSplit = CInt(strFirma.Substring(0, 1)) + CInt(strFirma.Substring(intZnaky - 1, 1))
        ' With intDel 123, count 1, intSplit 4 and sum 100, the suffix is 123*7*4*100 = 344400;
        ' the product is Integer arithmetic, and no Try surrounds it.
        strNovyKey = strNovyKey & intDel * (IntPocetLic + 6) * intSplit * intSuciet
        Return strNovyKey
    End Function

    ''' <summary>
    ''' Builds a 30-digit machine key from the serial numbers that WMI reports for the baseboard and
    ''' for the BIOS.
    ''' </summary>
    Public Function ZistiHWRKey()
        Dim strHWRKeyAdapter As String
        Dim strHWRKeyDisk As String
        Dim strCryptHWRKeyAdapter As String
        Dim strCryptHWRKeyDisk As String
        Try
            ' Despite the variable names, the first query reads Win32_BaseBoard and the second
            ' reads Win32_BIOS.
            Dim queryGetAdapter As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")
            Dim queryGetDisk As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_BIOS")
            Dim searcher As ManagementObject

            Try
                ' If several objects are returned, the last one's serial wins.
                For Each searcher In queryGetAdapter.Get
                    strHWRKeyAdapter = searcher.GetPropertyValue("SerialNumber").ToString
                    ' Serials shorter than 5 characters, and failed reads, are replaced by fixed
                    ' text, so every machine without a usable serial gets the same key part.
                    If strHWRKeyAdapter.Length < 5 Then
                        strHWRKeyAdapter = "System nezistil adapter"
                    End If
                Next
            Catch ex As Exception
                strHWRKeyAdapter = "System nezistil adapter"
            End Try

            Try
                For Each searcher In queryGetDisk.Get
                    strHWRKeyDisk = searcher.GetPropertyValue("SerialNumber").ToString
                    If strHWRKeyDisk.Length < 5 Then
                        strHWRKeyDisk = "System nezistil bios"
                    End If
                Next
            Catch ex As Exception
                strHWRKeyDisk = "System nezistil bios"
            End Try
            ' CryptHWKey output consists only of digits, which VygenerujLicencnyKey relies on when
            ' it sums the key and reads numbers from it.
            strCryptHWRKeyAdapter = CryptHWKey(strHWRKeyAdapter)
            strCryptHWRKeyDisk = CryptHWKey(strHWRKeyDisk)

            ' Takes 20 digits from index 5 of the encoded baseboard serial and the first 10 digits
            ' of the encoded BIOS serial, giving 30 digits.
            Return strCryptHWRKeyAdapter.Substring(5, 20) + strCryptHWRKeyDisk.Substring(0, 10)
        Catch ex As Exception
            ' Reached, for example, when a query yields no objects: the serial stays Nothing,
            ' CryptHWKey fails and returns "", Substring then throws, and the fixed texts are used
            ' instead.
            strHWRKeyAdapter = "System nezistil adapter"
            strHWRKeyDisk = "System nezistil bios"
            strCryptHWRKeyAdapter = CryptHWKey(strHWRKeyAdapter)
            strCryptHWRKeyDisk = CryptHWKey(strHWRKeyDisk)

            Return strCryptHWRKeyAdapter.Substring(5, 20) + strCryptHWRKeyDisk.Substring(0, 10)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same position-cycled multiplication as Crypt, but with one fixed multiplier set and
    ''' no separators; characters past index 49 add nothing to the result.
    ''' </summary>
    Public Function CryptHWKey(ByVal strCode As String)
        Dim i As Integer
        Dim byt1, byt2, byt3, byt4, byt5, byt6, byt7, byt8, byt9, byt10 As Byte
        Dim strZakodovany As String = ""
        byt1 = 205
        byt2 = 179
        byt3 = 56
        byt4 = 23
        byt5 = 52
        byt6 = 250
        byt7 = 148
        byt8 = 24
        byt9 = 49
        byt10 = 112
        Try
            For i = 0 To strCode.Length - 1
                If i = 0 Or i = 10 Or i = 20 Or i = 30 Or i = 40 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt1)
                If i = 1 Or i = 11 Or i = 21 Or i = 31 Or i = 41 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt2)
                If i = 2 Or i = 12 Or i = 22 Or i = 32 Or i = 42 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt3)
                If i = 3 Or i = 13 Or i = 23 Or i = 33 Or i = 43 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt4)
                If i = 4 Or i = 14 Or i = 24 Or i = 34 Or i = 44 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt5)
                If i = 5 Or i = 15 Or i = 25 Or i = 35 Or i = 45 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt6)
                If i = 6 Or i = 16 Or i = 26 Or i = 36 Or i = 46 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt7)
                If i = 7 Or i = 17 Or i = 27 Or i = 37 Or i = 47 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt8)
                If i = 8 Or i = 18 Or i = 28 Or i = 38 Or i = 48 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt9)
                If i = 9 Or i = 19 Or i = 29 Or i = 39 Or i = 49 Then strZakodovany = strZakodovany & (Asc(strCode.Substring(i, 1)) * byt10)
            Next

        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
        Return strZakodovany

    End Function

End Module
