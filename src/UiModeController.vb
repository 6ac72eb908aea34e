''' <summary>
''' Shows, hides and enables a form's controls by name from tables: per display mode (T_CTRLTBL)
''' or per licence level (T_CTRLTBL_EX). Controls are looked up under frm, or under container when
''' one is given.
''' </summary>
Public Module UiModeController

    ''' <summary>
    ''' One control in one mode: Visible, Enabled, and Text when setText is True.
    ''' </summary>
    Public Structure T_CTRLTBL
        Public Name As String
        Public Text As String
        Public Visible As Boolean
        Public SetText As Boolean
        Public Enabled As Boolean
        Public Sub New(name As String, text As String, visible As Boolean, setText As Boolean, enabled As Boolean)
            Me.Name = name
            Me.Text = text
            Me.Visible = visible
            Me.SetText = setText
            Me.Enabled = enabled
        End Sub
    End Structure

    ''' <summary>
    ''' One control by licence: Text/Visible/Enabled with a licence of Normal or higher, and
    ''' TrialText/TrialVisible/TrialEnabled below it (free version). A state above 0 means True,
    ''' below 0 False, 0 leaves the property; a Nothing text leaves the text. Idx -1 means the row
    ''' is matched by Name.
    ''' </summary>
    Public Structure T_CTRLTBL_EX
        Public Idx As Integer
        Public Name As String
        Public Text As Object
        Public Visible As Integer
        Public Enabled As Integer
        Public TrialText As Object
        Public TrialVisible As Integer
        Public TrialEnabled As Integer
        Public Sub New(idx As Integer, name As String, text As Object, visible As Integer, enabled As Integer,
                       trialText As Object, trialVisible As Integer, trialEnabled As Integer)
            Me.Idx = idx
            Me.Name = name
            Me.Text = text
            Me.Visible = visible
            Me.Enabled = enabled
            Me.TrialText = trialText
            Me.TrialVisible = trialVisible
            Me.TrialEnabled = trialEnabled
        End Sub
    End Structure

    ''' <summary>
    ''' Applies row tbl(mode). searchAllChildren False looks only at direct children.
    ''' </summary>
    Public Sub CtrlModeChange(mode As Integer, tbl As T_CTRLTBL()(), frm As Control, container As Control, searchAllChildren As Boolean)
        If tbl Is Nothing OrElse mode < 0 OrElse mode >= tbl.Length OrElse tbl(mode) Is Nothing Then Exit Sub
        For Each row As T_CTRLTBL In tbl(mode)
            Dim ctrl As Control = FindCtrl(row.Name, frm, container, searchAllChildren)
            If ctrl Is Nothing Then Continue For
            If row.SetText Then ctrl.Text = row.Text
            ctrl.Visible = row.Visible
            ctrl.Enabled = row.Enabled
        Next
    End Sub

    Public Sub CtrlModeChangeExRows(tbl As T_CTRLTBL_EX(), licenseMode As Integer, frm As Control, container As Control)
        If tbl Is Nothing Then Exit Sub
        Dim licensed As Boolean = licenseMode >= LicenseCore.LIC_LEVEL_NORMAL
        For Each row As T_CTRLTBL_EX In tbl
            Dim ctrl As Control = FindCtrl(row.Name, frm, container, True)
            If ctrl Is Nothing Then Continue For
            Dim txt As Object = If(licensed, row.Text, row.TrialText)
            Dim vis As Integer = If(licensed, row.Visible, row.TrialVisible)
            Dim ena As Integer = If(licensed, row.Enabled, row.TrialEnabled)
            If txt IsNot Nothing Then ctrl.Text = txt.ToString()
            If vis <> 0 Then ctrl.Visible = vis > 0
            If ena <> 0 Then ctrl.Enabled = ena > 0
        Next
    End Sub

    ''' <summary>
    ''' Sets the text of the control named controlName (the form itself when the name is its own).
    ''' Returns False when no such control exists.
    ''' </summary>
    Public Function CtrlTextChange(controlName As String, text As String, frm As Control, container As Control) As Boolean
        Dim ctrl As Control = FindCtrl(controlName, frm, container, True)
        If ctrl Is Nothing Then Return False
        ctrl.Text = text
        Return True
    End Function

    Private Function FindCtrl(name As String, frm As Control, container As Control, searchAllChildren As Boolean) As Control
        Dim root As Control = If(container, frm)
        If root Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
        If root.Name = name Then Return root
        Dim hits As Control() = root.Controls.Find(name, searchAllChildren)
        Return If(hits.Length > 0, hits(0), Nothing)
    End Function

End Module
