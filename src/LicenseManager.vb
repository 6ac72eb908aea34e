Imports System.Globalization

''' <summary>
''' Licence level of this run (LICENSE_MODE: 0 NG, 1 TRIAL, 2 NORMAL, 3 PRO, 4 PROEX) and the
''' trial clock. The user id, the key and the first start are kept encrypted in the program's INI.
''' </summary>
Public NotInheritable Class LicenseManager

    Public Shared LICENSE_MODE As Integer = LicenseCore.LIC_LEVEL_NG

    Private Const LIC_TRIAL As Integer = MenuTable.MENU_LVL_TRIAL
    Private Const INI_SEC As String = "LICENSE"
    Private Const INI_KEY_USER As String = "user"
    Private Const INI_KEY_KEY As String = "key"
    Private Const INI_KEY_FIRST As String = "first"
    Private Const LIC_PASS As String = "TurboGPX.License"
    Private Const LIC_TITLE As String = "License"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Called from frmMain's Load. Sets LICENSE_MODE; without a valid key and after the trial the
    ''' program tells the user and ends with EXIT_CODE_ERR_LICENSE_NG.
    ''' </summary>
    Public Shared Sub StartupCheck()
        LICENSE_MODE = CheckLevel()
        If LICENSE_MODE <> LicenseCore.LIC_LEVEL_NG Then Exit Sub

        CM.ErrMsg($"The trial period ({Globals.TRIALDAYS} days) has ended and no valid license is registered." & vbCrLf &
                  "The program will exit.", LIC_TITLE)
        Environment.Exit(Globals.EXIT_CODE_ERR_LICENSE_NG)
    End Sub

    ''' <summary>
    ''' Level from the stored id and key; without a valid key TRIAL within TRIALDAYS of the first
    ''' start (recorded now if none is stored), NG after it.
    ''' </summary>
    Public Shared Function CheckLevel() As Integer
        Dim ini As New iniFile(CM.GetExeExtFileName("ini"))
        Dim userId As String = ReadSecret(ini, INI_KEY_USER)
        Dim licenseKey As String = ReadSecret(ini, INI_KEY_KEY)
        If userId <> "" AndAlso licenseKey <> "" Then
            Dim lvl As Integer = VerifyLevel(userId, licenseKey)
            If lvl <> LicenseCore.LIC_LEVEL_NG Then Return lvl
        End If

        Dim stored As String = ini.ReadValueString(INI_SEC, INI_KEY_FIRST, "")
        If stored = "" Then
            RecordFirstStart(Date.Now)
            Return LIC_TRIAL
        End If
        ' An entry that cannot be read back does not restart the trial.
        Dim first As Date
        If Not Date.TryParse(ReadSecret(ini, INI_KEY_FIRST), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, first) Then
            Return LicenseCore.LIC_LEVEL_NG
        End If
        Dim days As Double = (Date.Now - first).TotalDays
        If days >= 0 AndAlso days < Globals.TRIALDAYS Then Return LIC_TRIAL
        Return LicenseCore.LIC_LEVEL_NG
    End Function

    ''' <summary>
    ''' Records the first start of the trial (done by CheckLevel on the first run).
    ''' </summary>
    Public Shared Sub RecordFirstStart(firstStart As Date)
        Dim ini As New iniFile(CM.GetExeExtFileName("ini"))
        ini.WriteValueString(INI_SEC, INI_KEY_FIRST, CM.EncryptString(firstStart.ToString("o", CultureInfo.InvariantCulture), LIC_PASS))
    End Sub

    ''' <summary>
    ''' Highest level whose public key (public_*.pem in the program's folder) verifies the key,
    ''' trying lower levels while the verifier allows it; NG when none does.
    ''' </summary>
    Public Shared Function VerifyLevel(userId As String, licenseKey As String) As Integer
        Dim baseDir As String = CM.GetAppInstallFolder()
        For lvl As Integer = LicenseCore.LIC_LEVEL_PROEX To LicenseCore.LIC_LEVEL_NORMAL Step -1
            Dim rc As LicenseCore.LicenseResult = LicenseCore.VerifyLicenseKey(licenseKey, If(userId, ""), lvl, baseDir)
            If rc.IsValid Then Return lvl
            If Not rc.ContinueFallback Then Exit For
        Next
        Return LicenseCore.LIC_LEVEL_NG
    End Function

    ''' <summary>
    ''' Verifies id and key; on success stores both and sets LICENSE_MODE. A refused key (the
    ''' verifier shows its own message) leaves level and stored values as they were.
    ''' </summary>
    Public Shared Function Regist(userId As String, licenseKey As String) As Boolean
        Dim lvl As Integer = VerifyLevel(userId, licenseKey)
        If lvl = LicenseCore.LIC_LEVEL_NG Then Return False

        Dim ini As New iniFile(CM.GetExeExtFileName("ini"))
        ini.WriteValueString(INI_SEC, INI_KEY_USER, CM.EncryptString(userId, LIC_PASS))
        ini.WriteValueString(INI_SEC, INI_KEY_KEY, CM.EncryptString(licenseKey, LIC_PASS))
        LICENSE_MODE = lvl
        Return True
    End Function

    ''' <summary>
    ''' Asks the user id and the key (Other > Regist) and registers them.
    ''' </summary>
    Public Shared Function RegistPrompt() As Boolean
        Dim userId As String = InputBox("User ID", "License registration").Trim()
        If userId = "" Then Return False
        Dim licenseKey As String = InputBox("License key", "License registration").Trim()
        If licenseKey = "" Then Return False

        If Regist(userId, licenseKey) Then
            CM.InfoMsg($"License registered : {LicenseTitle()}", LIC_TITLE)
            Return True
        End If
        CM.ErrMsg("The license key was not accepted." & vbCrLf & $"Current : {LicenseTitle()}", LIC_TITLE)
        Return False
    End Function

    ''' <summary>
    ''' Licence text for the window titles, named as the version window's badges.
    ''' </summary>
    Public Shared Function LicenseTitle() As String
        Select Case LICENSE_MODE
            Case LicenseCore.LIC_LEVEL_NORMAL : Return "BOOSTUP"
            Case LicenseCore.LIC_LEVEL_PRO : Return "OVERBOOST"
            Case LicenseCore.LIC_LEVEL_PROEX : Return "NITRO"
            Case Else : Return "TRIAL"
        End Select
    End Function

    ''' <summary>
    ''' Most points the list may hold. Negative: no limit (no level sets one).
    ''' </summary>
    Public Shared Function GetCount() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Most map-edit rows. Negative: no limit (no level sets one).
    ''' </summary>
    Public Shared Function GetEditCount() As Integer
        Return -1
    End Function

    Private Shared Function ReadSecret(ini As iniFile, key As String) As String
        Dim s As String = ini.ReadValueString(INI_SEC, key, "")
        If s = "" Then Return ""
        Try
            Return CM.DecryptString(s, LIC_PASS)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
