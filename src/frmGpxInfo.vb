' Lets the user edit the GPX title and description held in GpxMeta.Load and run a tag check over
' the main form's GPX list view. Loading copies the stored values into the text boxes; only OK
' writes them back, so Cancel discards edits.
Imports System.Globalization
Imports System.Windows.Forms

Public Class frmGpxInfo
    Public mainForm As frmMain    'Main Form

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
    End Sub


    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Call SetData()
        Me.Close()
    End Sub

    Private Sub frmGpxInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The form must be shown with a frmMain owner, because the tag check reads that owner's
        ' lvwGpx.
        mainForm = Me.Owner

        InitResulrBox()

        ' Get Data
        Call GetData()


    End Sub

    Private Sub GetData()
        txtGpxTitle.Text = GpxMeta.Load.Meta_Name
        txtGpxDesc.Text = GpxMeta.Load.Meta_Desc
    End Sub

    Private Sub SetData()
        GpxMeta.Load.Meta_Name = txtGpxTitle.Text
        GpxMeta.Load.Meta_Desc = txtGpxDesc.Text
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnGpxCheck_Click(sender As Object, e As EventArgs) Handles btnGpxCheck.Click
        Call CheckGpxTag()
    End Sub

    Private Sub CheckGpxTag()
        Dim result As LvwTagChecker.T_LVW_TAG_CHECK_RESULT = LvwTagChecker.CheckLvwGpxAgainstTag(mainForm.lvwGpx, Globals.myTimeZone)

        ' N0 with the invariant culture gives comma grouping and no decimals, so 1234 shows as
        ' "1,234".
        txtGpxCheckCount.Text = result.TotalCount.ToString("N0", CultureInfo.InvariantCulture)
        txtGpxCheckOK.Text = result.OkCount.ToString("N0", CultureInfo.InvariantCulture)
        txtGpxCheckNG.Text = result.NgCount.ToString("N0", CultureInfo.InvariantCulture)

    End Sub

    Private Sub InitResulrBox()
        ' The result boxes stay blank until the check button is pressed.
        txtGpxCheckCount.Text = ""
        txtGpxCheckOK.Text = ""
        txtGpxCheckNG.Text = ""
    End Sub

End Class
