' Determines which license tier the add-in runs at and caches the answer for other callers.
' LicenseLevel first reads the registration from a local-machine registry key and tests it against
' a fixed order of key checks. If the registry is missing or no key matches, it looks for a
' License.ini file in the assembly's folder, using RemoveFileName to find that folder. Each exit
' path stores the tier and the time of the check in module fields, so calls made without a popup
' can reuse a result less than a minute old.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI


Module Common_Functions

    Const bIsBeta As Boolean = False
    Const lBetaLevel As Short = 3

    ''' <summary>
    ''' Time of the last completed check. It starts at DateTime.MinValue, so the first call always
    ''' runs a full check.
    ''' </summary>
    Private m_dLicenseChecked As DateTime
    Private m_lLicenseLevel As FENDEVEXLicense
    Private Const dBetaExpiration As DateTime = #6/15/2010#

    ''' <summary>
    ''' Returns the tier and also updates the cache fields on every exit path. When PopupStatus is
    ''' True, a message box appears on expiry, invalid data or error. Any runtime error, including a
    ''' date string that Convert.ToDateTime cannot parse, jumps to L3.
    ''' </summary>
    Public Function LicenseLevel(ByRef PopupStatus As Boolean) As FENDEVEXLicense

        Dim StatusString As String
        Dim pCdkey As CDkey
        Dim pCryptoX As CryptoX
        Dim DateString As Date
        Dim DecisionKeyString As String
        Dim DBOrganizationName As String
        Dim DBSerialNumber As String
        Dim DBInstallDate As String
        Dim Cstatus
        Dim lLic As Integer
        Dim sIniPath As String
        Dim pReg As Microsoft.Win32.RegistryKey
        Dim pReg2 As Microsoft.Win32.RegistryKey
        Dim cu As System.Globalization.CultureInfo

        Dim idx As Integer
        Dim arrSections() As String
        Dim strLine As String

        On Error GoTo L3
        pCdkey = New CDkey
        pCryptoX = New CryptoX

        Dim RegistrationDate As Date

        ' lLic stays 0 unless a tier is assigned, and whatever value it holds is what the failure
        ' paths return.
        lLic = 0

        'If the Popup Status is True, the message box will pop-up to alert the user that the Evaluation
        'period has expired.  This is so that the licensing function can be called with the popup 
        'status set to false from other parts of the application, when the popup message is not desired.
        If Not PopupStatus = True Then
            'if we haven't re-checked in the last 60 seconds, re-check.
            If m_dLicenseChecked > DateAdd(Microsoft.VisualBasic.DateInterval.Second, -60, Now) Then
                lLic = m_lLicenseLevel
                GoTo CheckSuccess
            End If
        End If


        ' The key is opened read-only. A missing key, organization, serial or install date goes
        ' straight to the License.ini fallback.
        pReg = Microsoft.Win32.Registry.LocalMachine
        pReg2 = pReg.OpenSubKey("Software\SelriNex\SelriNexLayoutManager", False)
        If pReg2 Is Nothing Then GoTo CheckBadRegistration
        DBOrganizationName = pReg2.GetValue("Organization Name")
        If DBOrganizationName = "" Then GoTo CheckBadRegistration

        DBSerialNumber = pReg2.GetValue("Serial Number")
        ' Dashes are stripped so a serial entered as "AB-12" is compared as "AB12". Option Compare
        ' Text makes the string tests here case-insensitive.
        DBSerialNumber = Replace(DBSerialNumber, "-", "", , , CompareMethod.Text)
        If DBSerialNumber = "" Then GoTo CheckBadRegistration

        DBInstallDate = pReg2.GetValue("Installation Date")
        If DBInstallDate = "" Then GoTo CheckBadRegistration
        cu = New System.Globalization.CultureInfo("en-US")
        RegistrationDate = Convert.ToDateTime(DBInstallDate, cu)
        If Not IsDate(RegistrationDate) Then
            ' This retry swaps the first two date fields, so DD-MM-YYYY text becomes MM-DD-YYYY
            ' before it is parsed again with en-US rules.
            DBInstallDate = Mid(DBInstallDate, 4, 2) & "-" & Microsoft.VisualBasic.Left(DBInstallDate, 2) & "-" & Microsoft.VisualBasic.Right(DBInstallDate, 4)
            RegistrationDate = Convert.ToDateTime(DBInstallDate, cu)
            If Not IsDate(RegistrationDate) Then GoTo CheckBadRegistration
        End If

        ' Evaluation keys expire 30 days after the recorded installation date, and this computed
        ' date is passed to CDkey.Status as the expiry.
        DateString = DateAdd(Microsoft.VisualBasic.DateInterval.Day, 30, DateValue(CStr(RegistrationDate)))

        If StrComp(DBSerialNumber, "DEMO", CompareMethod.Text) = 0 Then
            ' A DEMO serial takes its actual key from a separate registry value rather than from
            ' the serial itself.
            pReg2 = pReg.OpenSubKey("Software\Classes\PYPRI\CLSID", False)
            If pReg2 Is Nothing Then GoTo CheckBadRegistration
            DecisionKeyString = pReg2.GetValue("HJ")
            DecisionKeyString = Replace(DecisionKeyString, "-", "", , , CompareMethod.Text)
            If DecisionKeyString = "" Then GoTo CheckBadRegistration
        End If


        If StrComp(DBSerialNumber, "DEMO", CompareMethod.Text) = 0 Then


            ' Each tier sets its own Modulus and seed before calling Status, so these assignments
            ' must stay paired with their Status calls.
            pCdkey.Modulus = CLng(943)
            Cstatus = pCdkey.Status(DBOrganizationName, DecisionKeyString, DateString, "<EVALUATION_KEY_SEED>")
            If Cstatus = CDkey.CDStatus.CDOkay Then
                lLic = FENDEVEXLicense.FENDEVEXPro
                GoTo CheckSuccess
            ElseIf Cstatus = CDkey.CDStatus.CDExpired Then
                lLic = FENDEVEXLicense.FENDEVEXViewer
                GoTo ExpiredLicense
            Else
                lLic = FENDEVEXLicense.FENDEVEXViewer
                GoTo CheckBadRegistration
            End If

        Else

            ' Paid tiers are tried in the order Basic, Advanced, Pro, each against a fixed expiry
            ' date. An expired result at any tier stops the search and drops to Viewer. Any other
            ' failure moves on to the next tier.
            pCdkey.Modulus = CLng(164)
            Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<STANDARD_KEY_SEED>")
            If Cstatus = CDkey.CDStatus.CDOkay Then
                lLic = FENDEVEXLicense.FENDEVEXBasic
            ElseIf Cstatus = CDkey.CDStatus.CDExpired Then
                lLic = FENDEVEXLicense.FENDEVEXViewer
                GoTo ExpiredLicense
            Else

                pCdkey.Modulus = CLng(686)
                Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<UPGRADE_KEY_SEED>")
                If Cstatus = CDkey.CDStatus.CDOkay Then
                    lLic = FENDEVEXLicense.FENDEVEXAdvanced
                ElseIf Cstatus = CDkey.CDStatus.CDExpired Then
                    lLic = FENDEVEXLicense.FENDEVEXViewer
                    GoTo ExpiredLicense
                Else

                    pCdkey.Modulus = CLng(485)
                    Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<ADVANCED_KEY_SEED>")
                    If Cstatus = CDkey.CDStatus.CDOkay Then
                        lLic = FENDEVEXLicense.FENDEVEXPro
                    ElseIf Cstatus = CDkey.CDStatus.CDExpired Then
                        lLic = FENDEVEXLicense.FENDEVEXViewer
                        GoTo ExpiredLicense
                    Else

                        ' The literal serial VIEWER is accepted without a key check. Any other
                        ' serial that matches no tier goes to the file fallback.
                        If StrComp(DBSerialNumber, "VIEWER", vbTextCompare) = 0 Then
                            lLic = FENDEVEXLicense.FENDEVEXViewer
                        Else
                            GoTo CheckBadRegistration
                        End If

                    End If

                End If

            End If

        End If

' The cache is written only after lLic is final, so the next silent call within 60 seconds returns
' exactly this value.
CheckSuccess:

        StatusString = "Valid Registration"

        LicenseLevel = lLic
        m_dLicenseChecked = Now
        m_lLicenseLevel = lLic
        Exit Function

ExpiredLicense:

        ' The expired message is shown only for popup calls, but the Viewer tier is cached either
        ' way.
        If PopupStatus = True Then
            StatusString = "Evaluation period for the SelriNex Layout Manager extension has expired!  License level set to VIEWER."
            MsgBox(StatusString, vbCritical, "Evaluation Period Has Expired!")
        End If

        m_dLicenseChecked = Now
        m_lLicenseLevel = lLic
        LicenseLevel = lLic
        Exit Function

CheckBadRegistration:

        'First, try to see if a valid license.ini file exists that can be used for licensing
        'The license file is stored in the folder of this assembly
        sIniPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' The result always ends in a backslash, so the file name can be appended directly.
        sIniPath = RemoveFileName(sIniPath)
        sIniPath = sIniPath & "License.ini"

        If Not Dir(sIniPath) = "" Then

            FileOpen(1, sIniPath, OpenMode.Input)
            ' The whole file is read as one string and split on CRLF. A file with LF-only line
            ' endings therefore yields a single element and fails the UBound check.
            StatusString = InputString(1, CInt(LOF(1)))
            FileClose(1)

            'Parse through the string, looking for license information
            arrSections = Split(StatusString, vbCrLf)

            ' The first four lines must appear in a fixed order: application name, then
            ' ORGANIZATION_NAME=, SERIAL_NUMBER= and INSTALLATION_DATE= prefixes. Any mismatch
            ' falls through to the invalid-registration message.
            If UBound(arrSections) >= 3 Then
                If StrComp(arrSections(0), "APPLICATION=SelriNex Layout Manager", vbTextCompare) = 0 And StrComp(Microsoft.VisualBasic.Left(arrSections(1), 18), "ORGANIZATION_NAME=", vbTextCompare) = 0 And StrComp(Microsoft.VisualBasic.Left(arrSections(2), 14), "SERIAL_NUMBER=", vbTextCompare) = 0 And StrComp(Microsoft.VisualBasic.Left(arrSections(3), 18), "INSTALLATION_DATE=", vbTextCompare) = 0 Then

                    strLine = arrSections(1)
                    ' This takes the text after the first "=". For example, "SERIAL_NUMBER=AB-12"
                    ' has length 19 and "=" at position 14, so Right returns the last 5
                    ' characters, "AB-12".
                    DBOrganizationName = Trim(Microsoft.VisualBasic.Right(strLine, Len(strLine) - InStr(strLine, "=", vbTextCompare)))

                    strLine = arrSections(2)
                    DBSerialNumber = Trim(Microsoft.VisualBasic.Right(strLine, Len(strLine) - InStr(strLine, "=", vbTextCompare)))
                    DBSerialNumber = Replace(DBSerialNumber, "-", "", , , CompareMethod.Text)

                    strLine = arrSections(3)
                    DBInstallDate = Trim(Microsoft.VisualBasic.Right(strLine, Len(strLine) - InStr(strLine, "=", vbTextCompare)))

                    If StrComp(DBSerialNumber, "VIEWER", vbTextCompare) = 0 Then
                        lLic = FENDEVEXLicense.FENDEVEXViewer
                        GoTo CheckSuccess
                    End If

                    ' In the file path, only a CDOkay result counts for the paid tiers. Expired or
                    ' other results fall through to the next tier instead of stopping the search.
                    pCdkey.Modulus = CLng(164)
                    Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<STANDARD_KEY_SEED>")
                    If Cstatus = CDkey.CDStatus.CDOkay Then
                        lLic = FENDEVEXLicense.FENDEVEXBasic
                        GoTo CheckSuccess
                    End If

                    pCdkey.Modulus = CLng(686)
                    Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<UPGRADE_KEY_SEED>")
                    If Cstatus = CDkey.CDStatus.CDOkay Then
                        lLic = FENDEVEXLicense.FENDEVEXAdvanced
                        GoTo CheckSuccess
                    End If

                    pCdkey.Modulus = CLng(485)
                    Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, #12/31/2020#, "<ADVANCED_KEY_SEED>")
                    If Cstatus = CDkey.CDStatus.CDOkay Then
                        lLic = FENDEVEXLicense.FENDEVEXPro
                        GoTo CheckSuccess
                    End If

                    ' cu was created earlier on the registry path. It is assigned only after the
                    ' registry's installation-date value proves non-empty.
                    RegistrationDate = Convert.ToDateTime(DBInstallDate, cu)
                    If Not IsDate(RegistrationDate) Then
                        DBInstallDate = Mid(DBInstallDate, 4, 2) & "-" & Microsoft.VisualBasic.Left(DBInstallDate, 2) & "-" & Microsoft.VisualBasic.Right(DBInstallDate, 4)
                        RegistrationDate = Convert.ToDateTime(DBInstallDate, cu)
                    End If

                    DateString = DateAdd(Microsoft.VisualBasic.DateInterval.Day, 30, DateValue(CStr(RegistrationDate)))

                    pCdkey.Modulus = CLng(943)
                    ' Unlike the registry DEMO path, the file's serial itself is checked as the
                    ' evaluation key, with the same install-date-plus-30-days expiry.
                    Cstatus = pCdkey.Status(DBOrganizationName, DBSerialNumber, DateString, "<EVALUATION_KEY_SEED>")
                    If Cstatus = CDkey.CDStatus.CDOkay Then
                        lLic = FENDEVEXLicense.FENDEVEXPro
                        GoTo CheckSuccess
                    ElseIf Cstatus = CDkey.CDStatus.CDExpired Then
                        lLic = FENDEVEXLicense.FENDEVEXViewer
                        GoTo ExpiredLicense
                    End If

                End If

            End If

        End If

        ' This is reached when the file is absent, malformed, or its key fails every check. The
        ' cached tier is whatever lLic holds at that point.
        StatusString = "Invalid Registration Information for the SelriNex Layout Manager extension!  License level set to VIEWER."
        If PopupStatus = True Then
            MsgBox(StatusString, vbCritical, "Invalid License Information!")
        End If
        LicenseLevel = lLic
        m_dLicenseChecked = Now
        m_lLicenseLevel = lLic
        Exit Function

L3:

        ' Err.Description is included so the user sees the runtime error that interrupted the
        ' check.
        StatusString = "Error attempting to check Software Registration.  License level set to VIEWER. Description: " & Err.Description

        If PopupStatus = True Then
            MsgBox(StatusString, vbCritical, "License Manager Error!")
        End If

        LicenseLevel = lLic
        m_dLicenseChecked = Now
        m_lLicenseLevel = lLic
        Exit Function

    End Function

    ''' <summary>
    ''' Splits on backslashes and rejoins every part except the last. For example,
    ''' "C:\Prog\Addin\x.dll" becomes "C:\Prog\Addin\".
    ''' </summary>
    Private Function RemoveFileName(ByVal sPath As String) As String

        'This function removes the file name from a file path and returns the result

        Dim i As Short
        Dim sTemp As String
        Dim sArray() As String

        sArray = Split(sPath, "\")
        sTemp = ""

        ' With a UNC path, the two leading empty parts rejoin to an empty string, so the server
        ' name starts sTemp. The next test then restores the leading backslashes.
        For i = 0 To UBound(sArray) - 1
            If sTemp = "" Then
                sTemp = sArray(i)
            Else
                sTemp = sTemp & "\" & sArray(i)
            End If
        Next i

        'if first level after drive is a network name, then restore leading slashes
        If Microsoft.VisualBasic.Left(sPath, 2) = "\\" Then sTemp = "\\" & sTemp

        'put trailing slash on as well
        If Not (Microsoft.VisualBasic.Right(sTemp, 1) = "\") Then sTemp = sTemp & "\"

        ' A path with no backslash yields only "\", since the loop adds nothing before the
        ' trailing slash is appended.
        RemoveFileName = sTemp

    End Function

End Module
