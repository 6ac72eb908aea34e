Imports Xunit
Imports Turbo_GPX

Public Class LicenceTests

    ''' <summary>Runs act while each modal box it opens is closed; returns their captions.</summary>
    Private Shared Function CloseBoxes(act As Action) As List(Of String)
        Dim closed As New List(Of String)
        WithModal(act, Sub(b)
                           closed.Add(b.Text)
                           b.Close()
                       End Sub)
        Return closed
    End Function

    <Fact>
    Public Sub FreshStart_IsTrial_WithinTrialDays_NgAfter()
        InFreshSettings(
            Sub()
                ' StartupCheck must come first, since it records the first start that the
                ' following checks measure against.
                LicenseManager.StartupCheck()   ' first start: recorded, TRIAL, no box
                Assert.Equal(MenuTable.MENU_LVL_TRIAL, LicenseManager.LICENSE_MODE)

                ' A first start TRIALDAYS days ago, less five minutes, is still within the trial,
                ' while exactly TRIALDAYS days ago is NG, so the last moment is excluded.
                LicenseManager.RecordFirstStart(Date.Now.AddDays(-Globals.TRIALDAYS).AddMinutes(5))
                Assert.Equal(MenuTable.MENU_LVL_TRIAL, LicenseManager.CheckLevel())
                LicenseManager.RecordFirstStart(Date.Now.AddDays(-Globals.TRIALDAYS))
                Assert.Equal(MenuTable.MENU_LVL_NG, LicenseManager.CheckLevel())
            End Sub)
    End Sub

    <Fact>
    Public Sub UnreadableFirstStart_DoesNotRestartTrial()
        InFreshSettings(
            Sub()
                Dim ini As New iniFile(CM.GetExeExtFileName("ini"))
                ' A first-start value written by hand that the manager cannot accept leads to NG,
                ' not to a new trial.
                ini.WriteValueString("LICENSE", "first", "2099-01-01")   ' edited by hand
                Assert.Equal(MenuTable.MENU_LVL_NG, LicenseManager.CheckLevel())
            End Sub)
    End Sub

    <Fact>
    Public Sub MadeUpKey_IsRefused_LevelAndSettingsUnchanged()
        InFreshSettings(
            Sub()
                ' The current mode is set from the fresh settings, which is TRIAL, so the assert
                ' can show that Regist left it unchanged.
                LicenseManager.LICENSE_MODE = LicenseManager.CheckLevel()
                Dim ok As Boolean = True
                ' A made-up key in Base64 is passed. Any boxes Regist opens are closed so the call
                ' can return.
                CloseBoxes(Sub() ok = LicenseManager.Regist("someone", Convert.ToBase64String(New Byte(255) {})))
                Assert.False(ok)
                Assert.Equal(MenuTable.MENU_LVL_TRIAL, LicenseManager.LICENSE_MODE)
                ' No key was written to the LICENSE section of the ini file.
                Assert.Equal("", New iniFile(CM.GetExeExtFileName("ini")).ReadValueString("LICENSE", "key", ""))
            End Sub)
    End Sub

    <Fact>
    Public Sub MenuAboveLevel_IsDisabledAndRefused_TrialEnablesAll()
        Dim mode = LicenseManager.LICENSE_MODE
        ' The form is never shown; the menus are applied to it directly.
        Dim f As New frmMain()
        Try
            LicenseManager.LICENSE_MODE = MenuTable.MENU_LVL_NG   ' every row needs TRIAL
            f.ApplyLicenseMenus()
            Assert.False(f.mnuFileOpenNew.Enabled)
            Assert.False(f.tsmCopy.Enabled)
            ' Map ▸ View's own handler: refused with MenuTable's message, no map.
            Dim boxes = CloseBoxes(Sub() Run(f, "ViewToolStripMenuItem_Click", f.mnuMapView))
            ' There is exactly one refusal box, and the map handler stops there.
            Assert.Single(boxes)

            LicenseManager.LICENSE_MODE = MenuTable.MENU_LVL_TRIAL
            f.ApplyLicenseMenus()
            Assert.True(f.mnuFileOpenNew.Enabled)
            Assert.True(f.mnuToolVIx16.Enabled)
            Assert.True(f.tsmSelInvert.Enabled)
            ' TRIAL enables the licensed menus while the debug menu stays hidden, and the window
            ' title names the mode.
            Assert.False(f.mnuDebug.Available)
            Assert.Contains("TRIAL", f.Text)
        Finally
            LicenseManager.LICENSE_MODE = mode
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub VersionWindow_ShowsTrialBadge()
        Dim mode = LicenseManager.LICENSE_MODE
        Dim f = ShowMain()
        Dim trial, boost, images As Boolean
        Try
            LicenseManager.LICENSE_MODE = MenuTable.MENU_LVL_TRIAL
            WithModal(Sub() f.mnuOherVer.PerformClick(),   ' Help ▸ Version, modal until the timer closes it
                      Sub(v)
                          Dim ver = CType(v, frmVersion)
                          trial = ver.pbxTRIAL.Visible
                          boost = ver.pbxBOOSTUP.Visible
                          ' Both images must be loaded, not just the controls made visible.
                          images = ver.pbxLogo.Image IsNot Nothing AndAlso ver.pbxTRIAL.BackgroundImage IsNot Nothing
                          v.Close()
                      End Sub)
            Assert.True(trial)
            Assert.False(boost)
            Assert.True(images)                           ' the logo and the badge draw
        Finally
            f.Dispose()
            ' The shared static mode is restored so later tests see the value they started with.
            LicenseManager.LICENSE_MODE = mode
        End Try
    End Sub

End Class
