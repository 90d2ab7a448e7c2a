' Stores and reads string values under HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE by walking
' backslash-separated key paths one segment at a time, and builds a registration check on top of
' that. The expected registration code comes from a short identifier taken from the PNP device ID
' of the disk holding the application directory. That identifier is run through a running checksum
' over a 36-character code book, and the result is compared with the RegCode value saved under the
' Reg key. A password-seeded character shift, replayable through VB's Rnd generator, turns the
' install time into text before it is saved. Each routine catches its own exceptions, appends them
' to ErrInfo and returns a default result (empty string, Nothing, False or zero) instead of
' throwing.
Imports Microsoft.Win32
Imports System.Management

Module modRegistry
    Private Enum UpgradeType
        UpgradeNow
        UpgradeNever
    End Enum

    Private Enum FlashExitType
        BuyNow
        RemindMeLater
    End Enum

    Private FlashExitOption As FlashExitType
    Private UpgradeOption As UpgradeType

    Private Const mySoftware As String = "GetLostData"
    Private Const rEnableLUA As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
    Private Const rProjectAddr As String = "Software\GetLostData\Project"
    Public Const rRegAddr As String = "Software\GetLostData\Reg"
    Public Const rSysDateAddr As String = "Software\GetLostData\SysDate"
    Public Const rLanguageAddr As String = "Software\GetLostData\Language"
    Public rInstallDate As String
    Public bRegistered As Boolean

    ''' <summary>
    ''' These values only choose the base key in the Select Case blocks. Any other value leaves the
    ''' key Nothing, so SaveRegKey logs the resulting exception and GetRegKey returns "".
    ''' </summary>
    Enum enRegRoot
        HKEY_CURRENT_USER = -2147483647
        HKEY_LOCAL_MACHINE = -2147483646
    End Enum

    ''' <summary>
    ''' Names are compared case-insensitively and the loop stops at the first match. A key with no
    ''' subkeys gives n = 0, so the loop body never runs and the result is False.
    ''' </summary>
    Private Function SubKeyExist(ByVal regKey As RegistryKey, ByVal strSubKey As String) As Boolean
        Dim fIsExist As Boolean
        Dim i As Integer, n As Integer
        Try
            i = 0
            n = regKey.SubKeyCount
            Do While Not (fIsExist Or i = n)
                If regKey.GetSubKeyNames(i).ToLower = strSubKey.ToLower Then
                    fIsExist = True
                End If
                i = i + 1
            Loop
            SubKeyExist = fIsExist
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<SubKeyExist>: " & ex.ToString & vbCrLf
            SubKeyExist = False
        End Try
    End Function

    ''' <summary>
    ''' Opens the path for writing and creates any missing segment on the way. For
    ''' "Software\GetLostData\Reg" it opens or creates "Software", recurses with "GetLostData\Reg",
    ''' then reaches "Reg" as the leaf. The caller owns the returned leaf key and must close it.
    ''' </summary>
    Private Function GetAddSubKey(ByVal regKey As RegistryKey, ByVal strKey As String) As RegistryKey
        Dim subKey As RegistryKey
        Try
            If InStr(strKey, "\") > 0 Then
                If SubKeyExist(regKey, Left(strKey, InStr(strKey, "\") - 1)) Then
                    subKey = regKey.OpenSubKey(Left(strKey, InStr(strKey, "\") - 1), True)
                    GetAddSubKey = GetAddSubKey(subKey, Mid(strKey, InStr(strKey, "\") + 1))
                Else
                    subKey = regKey.CreateSubKey(Left(strKey, InStr(strKey, "\") - 1))
                    GetAddSubKey = GetAddSubKey(subKey, Mid(strKey, InStr(strKey, "\") + 1))
                End If
                ' The key of this segment is closed once the rest of the path is open below it.
                subKey.Close()
            Else
                ' The leaf is first probed read-only and closed at once, and the result is then
                ' replaced by a writable or newly created key below.
                GetAddSubKey = regKey.OpenSubKey(strKey)
                If Not GetAddSubKey Is Nothing Then GetAddSubKey.Close()
                If SubKeyExist(regKey, strKey) Then
                    GetAddSubKey = regKey.OpenSubKey(strKey, True)
                Else
                    GetAddSubKey = regKey.CreateSubKey(strKey)
                End If
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GetAddSubKey>: " & ex.ToString & vbCrLf
            GetAddSubKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The value is always written as a string. If the path cannot be opened, regKey stays Nothing,
    ''' SetValue throws, and the exception is logged, so nothing is written.
    ''' </summary>
    Public Sub SaveRegKey(ByVal enRoot As enRegRoot, ByVal strKey As String, _
            ByVal strItem As String, ByVal strVal As String)
        Dim regKey As RegistryKey = Nothing

        Try
            Select Case enRoot
                Case enRegRoot.HKEY_CURRENT_USER
                    regKey = GetAddSubKey(Registry.CurrentUser, strKey)
                Case enRegRoot.HKEY_LOCAL_MACHINE
                    regKey = GetAddSubKey(Registry.LocalMachine, strKey)
            End Select
            regKey.SetValue(strItem, strVal)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<SaveRegKey>: " & ex.ToString & vbCrLf
        Finally
            If Not regKey Is Nothing Then regKey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Read-only counterpart of GetAddSubKey. As soon as a segment is missing, the function result
    ''' keeps its default of Nothing, and no key is created.
    ''' </summary>
    Private Function GetSubKey(ByVal regKey As RegistryKey, ByVal strKey As String) As RegistryKey
        Dim subKey As RegistryKey
        Try
            If InStr(strKey, "\") > 0 Then
                subKey = regKey.OpenSubKey(Left(strKey, InStr(strKey, "\") - 1))
                If Not subKey Is Nothing Then
                    GetSubKey = GetSubKey(subKey, Mid(strKey, InStr(strKey, "\") + 1))
                    ' Each intermediate key is closed only after its child has been opened, so
                    ' only the returned leaf stays open for the caller.
                    subKey.Close()
                End If
            Else
                GetSubKey = regKey.OpenSubKey(strKey)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GetSubKey>: " & ex.ToString & vbCrLf
            GetSubKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the key path does not exist or an error occurs. Otherwise the object from
    ''' GetValue is converted to String.
    ''' </summary>
    Public Function GetRegKey(ByVal enRoot As enRegRoot, ByVal strKey As String, _
                    ByVal strItem As String) As String
        Dim regKey As RegistryKey = Nothing

        GetRegKey = ""
        Try
            Select Case enRoot
                Case enRegRoot.HKEY_CURRENT_USER
                    regKey = GetSubKey(Registry.CurrentUser, strKey)
                Case enRegRoot.HKEY_LOCAL_MACHINE
                    regKey = GetSubKey(Registry.LocalMachine, strKey)
            End Select
            If Not regKey Is Nothing Then
                GetRegKey = regKey.GetValue(strItem)
            End If
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GetRegKey>: " & ex.ToString & vbCrLf
        Finally
            If Not regKey Is Nothing Then regKey.Close()
        End Try
    End Function

    ''' <summary>
    ''' Registration holds only when the stored RegCode equals the code recomputed from the current
    ''' disk identifier, so a saved code matches only on the disk it was generated for.
    ''' </summary>
    Public Function IsRegistered() As Boolean
        Dim strRegCode As String = ""
        Dim strUserName As String = ""
        Try
            strRegCode = GetRegKey(enRegRoot.HKEY_LOCAL_MACHINE, rRegAddr, "RegCode")
            strUserName = GenRegCode(GetHardDiskSerialNumber())
            If strRegCode <> strUserName Then Return (False)
            Return (True)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<IsRegistered>: " & ex.ToString & vbCrLf
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Produces a code of the form XXXX-XXXX-XXXX, whose characters come from the code book below.
    ''' </summary>
    Public Function GenRegCode(ByVal strUN As String) As String
        Dim nCheckSum As Integer
        Dim strCode, strUserName As String

        Try
            strCode = ""
            Dim strCodeBook As String = "5F12JK6R4Y3HIBP7A9WZ8S0VOXCDGLTEMNQU"
            strUserName = ""
            strUserName = strUN.ToUpper

            ' Short inputs are padded with "A" up to 13 characters; for example, "DISK1" gains
            ' eight "A"s. Thirteen characters give 12 adjacent pairs and therefore the 12
            ' characters the dashed result needs.
            If strUserName.Length < 13 Then
                For i As Integer = 1 To 13 - strUserName.Length
                    strUserName = strUserName & "A"
                Next
            End If

            For i As Integer = 1 To (strUserName.Length - 1)
                ' InStr gives a 1-based position in the code book, or 0 for a character that is
                ' not in it. Each pair adds both positions to nCheckSum, which is never reset, so
                ' every output character depends on all earlier ones.
                Dim strTemp As Integer = InStr(1, strCodeBook, Mid(strUserName.ToUpper, i, 1))
                Dim strTemp1 As Integer = InStr(1, strCodeBook, Mid(strUserName.ToUpper, i + 1, 1))
                nCheckSum = nCheckSum + (strTemp + strTemp1)
                ' Worked example: positions 3 and 5 give a sum of 8, and 8 Mod 36 + 1 selects the
                ' 9th code book character. A next pair at positions 5 and 2 raises the sum to 15,
                ' which selects the 16th character.
                strCode = strCode & Mid(strCodeBook, nCheckSum Mod strCodeBook.Length + 1, 1)
            Next

            ' Only the first 12 generated characters are used, so input characters beyond the
            ' thirteenth do not affect the result.
            Return (String.Concat(Left(strCode, 4), "-", _
                            Mid(strCode, 5, 4), "-", _
                            Mid(strCode, 9, 4)))

        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GenRegCode>: " & ex.ToString & vbCrLf
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' NeverUpgrade is stored as the enum's numeric text, "0" for UpgradeNow. InstallDate holds the
    ''' current date-time text, ciphered with mySoftware as the password.
    ''' </summary>
    Public Sub SetRegistration()
        Try
            UpgradeOption = UpgradeType.UpgradeNow
            SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, rProjectAddr, "NeverUpgrade", UpgradeOption)
            SaveRegKey(enRegRoot.HKEY_LOCAL_MACHINE, rSysDateAddr, "InstallDate", Cipher(mySoftware, DateAndTime.Now))
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<SetRegistration>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    Public Sub GetRegistration()
        Try
            ' If the stored text cannot be converted by CInt, the exception is logged and
            ' UpgradeOption keeps its previous value.
            UpgradeOption = CInt(GetRegKey(enRegRoot.HKEY_LOCAL_MACHINE, rProjectAddr, "NeverUpgrade"))
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GetRegistration>: " & ex.ToString & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Folds the password into one Integer by XORing each character code, shifted left by two
    ''' separate amounts. shiftA runs 0, 7, 14, 2, 9, 16, 4 (steps of 7 Mod 19), and shiftB runs 0,
    ''' 13, 3, 16, 6 (steps of 13 Mod 23). The same password therefore always gives the same seed.
    ''' </summary>
    Private Function NumericPassword(ByVal Password As String) As Integer
        Dim PassChar, ChPasswd, Passcode, shiftA, shiftB As Integer

        ChPasswd = Password.Length
        PassChar = 0
        Try
            For i As Integer = 1 To ChPasswd
                PassChar = Asc(Mid$(Password, i, 1))
                Passcode = Passcode Xor CInt(PassChar * 2 ^ shiftA)
                Passcode = Passcode Xor CInt(PassChar * 2 ^ shiftB)
                shiftA = (shiftA + 7) Mod 19
                shiftB = (shiftB + 13) Mod 23
            Next i
            Return (Passcode)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<NumericPassword>: " & ex.ToString & vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Printable ASCII runs from 32 through 126, which is 95 characters; NUM_ASC is that count.
    ''' </summary>
    Const MIN_ASC = 32
    Const MAX_ASC = 126
    Const NUM_ASC = 95

    Public Function Cipher(ByVal Password As String, ByVal from_text As String) As String
        ' Cipher creates a ciphertext from the plain text.
        Dim numpass, Num_Character As Integer
        Dim cipher_text, next_char As String
        Dim textChar As Integer
        Dim i As Integer

        cipher_text = ""
        Try
            numpass = NumericPassword(Password)

            ' Rnd(-1) followed by Randomize with the seed restarts the generator, so Decipher with
            ' the same password replays the same Rnd sequence. The two calls must stay in this
            ' order in both routines.
            Rnd(-1)
            Randomize(Number:=numpass)

            Num_Character = from_text.Length

            For i = 1 To Num_Character
                next_char = Mid$(from_text, i, 1)
                textChar = Asc(next_char)
                ' Characters outside 32..126 are dropped from the output and consume no Rnd value,
                ' so the sequence stays aligned between Cipher and Decipher.
                If textChar >= MIN_ASC And textChar <= MAX_ASC Then
                    textChar = textChar - MIN_ASC
                    ' CInt rounds Rnd's value to 0 or 1, so the shift is 0 or 96, which is 0 or 1
                    ' modulo 95. Example: "A" (65) becomes 33, then 33 + 96 = 129, 129 Mod 95 =
                    ' 34, and 34 + 32 = 66, which is "B".
                    numpass = 96 * CInt(Rnd())
                    textChar = (textChar + numpass) Mod NUM_ASC
                    textChar = textChar + MIN_ASC
                    cipher_text = cipher_text & Chr(textChar)
                End If
            Next i
            Return (cipher_text)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<Cipher>: " & ex.ToString & vbCrLf
            Return ("")
        End Try
    End Function

    Public Function Decipher(ByVal Password As String, ByVal from_text As String) As String
        ' Decipher deciphers the from_text using the password.
        Dim numpass, Num_Character As Integer
        Dim to_text, next_char As String
        Dim textChar As Integer
        Dim i As Integer

        to_text = ""
        Try
            numpass = NumericPassword(Password)

            Rnd(-1)
            Randomize(Number:=numpass)
            Num_Character = from_text.Length
            For i = 1 To Num_Character
                next_char = Mid$(from_text, i, 1)
                textChar = Asc(next_char)
                If textChar >= MIN_ASC And textChar <= MAX_ASC Then
                    textChar = textChar - MIN_ASC
                    numpass = 96 * CInt(Rnd())
                    ' VB's Mod keeps the sign of the dividend, hence the correction on the next
                    ' line. Example: "B" (66) becomes 34, 34 - 96 = -62, -62 + 95 = 33, and 33 +
                    ' 32 = 65, which is "A".
                    textChar = (textChar - numpass) Mod NUM_ASC
                    If textChar < 0 Then textChar = textChar + NUM_ASC
                    textChar = textChar + MIN_ASC
                    to_text = to_text & Chr(textChar)
                End If
            Next i
            Return (to_text)
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<Decipher>: " & ex.ToString & vbCrLf
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Maps the application's drive to a device through drvFast, finds that device among the WMI
    ''' disk drives, and turns its PNP device ID into an identifier of at most 8 characters.
    ''' </summary>
    Public Function GetHardDiskSerialNumber() As String
        Dim strDiskDrv As String
        Dim strDiskSNDrv As String
        Dim fIsDriverFound As Boolean
        Dim i As Integer, j As Integer
        Try
            strDiskSNDrv = ""
            ' Takes the drive prefix of the application directory, such as "C:", which is matched
            ' against the dskName partition entries.
            strDiskDrv = Left(My.Application.Info.DirectoryPath, 2)

            fIsDriverFound = False
            For i = 0 To tDrvFast - 1
                For j = 0 To drvFast(i).dskPartNum - 1
                    If strDiskDrv = drvFast(i).dskName(j) Then
                        strDiskSNDrv = drvFast(i).drvHandle
                        fIsDriverFound = True
                        ' Exit For leaves only the inner loop; the flag checked below ends the
                        ' outer loop.
                        Exit For
                    End If
                Next
                If fIsDriverFound Then
                    Exit For
                End If
            Next
            If Not fIsDriverFound Then ErrInfo &= "modRegistry<GetHardDiskSerialNumber>: Driver name has not been found" & vbCrLf

            Dim strDeviceID, strDeviceText, strPNPDeviceID, strInterfaceType As String
            Dim strTemp() As String
            strDeviceID = ""
            strDeviceText = ""
            strPNPDeviceID = ""
            strInterfaceType = ""

            Dim objMangntSrchr As New ManagementObjectSearcher("Select * from Win32_DiskDrive")
            Dim objMngmntObj As ManagementObject
            Dim objProps As PropertyData
            Dim strChar As String
            Dim iASCIIChar As Integer
            Dim strTempNumString, strFinalNumString As String
            ' The flag is reused here to mean that the matching disk has been seen. After that,
            ' the first non-null PNPDeviceID property enumerated on the same object is taken.
            fIsDriverFound = False
            For Each objMngmntObj In objMangntSrchr.Get
                For Each objProps In objMngmntObj.Properties
                    If Not fIsDriverFound Then
                        If objProps.Name.ToString = "DeviceID" Then
                            ' Spaces are removed from the WMI value, and both sides are uppercased
                            ' before comparing.
                            If Replace(objProps.Value.ToString, " ", "").ToUpper = strDiskSNDrv.ToUpper Then
                                fIsDriverFound = True
                            End If
                        End If
                    Else
                        If objProps.Name.ToString = "PNPDeviceID" Then
                            If Not objProps.Value Is Nothing Then
                                strDeviceText = Replace(objProps.Value.ToString, " ", "")
                                Exit For
                            End If
                        End If
                    End If
                Next
                If fIsDriverFound Then
                    strTemp = Split(strDeviceText, "\")
                    ' Keeps the last backslash segment and removes every "0". For example,
                    ' "ABC0012&X" becomes "ABC12&X", then the alphanumeric filter below gives
                    ' "ABC12X".
                    strDeviceID = Replace(strTemp(strTemp.GetUpperBound(0)), "0", "")
                    strTempNumString = ""
                    fIsDriverFound = False
                    For i = 1 To strDeviceID.Length
                        strChar = Mid(strDeviceID, i, 1)
                        iASCIIChar = Asc(strChar)
                        If (iASCIIChar >= 97 And iASCIIChar <= 122) Or
                        (iASCIIChar >= 65 And iASCIIChar <= 90) Or
                        (iASCIIChar >= 48 And iASCIIChar <= 57) Then
                            strTempNumString = strTempNumString & strChar
                        End If
                    Next
                    strFinalNumString = ""
                    ' Reverses the filtered text, so "ABC12X" becomes "X21CBA", which is kept
                    ' whole. A longer result keeps only its first 8 characters, which are the last
                    ' 8 original characters in reverse order.
                    For i = strTempNumString.Length To 1 Step -1
                        strFinalNumString = strFinalNumString & Mid(strTempNumString, i, 1)
                    Next
                    If strFinalNumString.Length > 8 Then
                        Return (Left(strFinalNumString, 8))
                    Else
                        Return (strFinalNumString)
                    End If
                End If
            Next
            ' Reached only when no disk's DeviceID matched the drive found above.
            ErrInfo &= "modRegistry<GetHardDiskSerialNumber>: Serial number cannot be found" & vbCrLf
            Return ("")
        Catch ex As Exception
            ErrInfo = ErrInfo & "modRegistry<GetHardDiskSerialNumber>: " & ex.ToString & vbCrLf
            Return ("")
        End Try
    End Function

End Module
