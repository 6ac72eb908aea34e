' Shows the program's version window: on load it removes text box borders, stacks the license
' icons on one spot, sizes a separator line, writes the version text and reveals the icon selected
' by LicenseManager.LICENSE_MODE. VersionInfo needs IconLicense to be filled first.
Option Explicit On

Imports System.Reflection

Public Class frmVersion

    ''' <summary>
    ''' Indexed by LicenseManager.LICENSE_MODE; filled in the Load handler before VersionInfo reads
    ''' it.
    ''' </summary>
    Dim IconLicense As Control()

#Region "Form - Events"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub frmVersion_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        txtLicense.BorderStyle = BorderStyle.None
        txtVersion.BorderStyle = BorderStyle.None

        ' Indexes 0 and 1 both give the trial icon and 2 to 4 give the others, so the mode must
        ' lie in 0 to 4.
        IconLicense = {pbxTRIAL, pbxTRIAL, pbxBOOSTUP, pbxOVERBOOST, pbxNITRO}

        pbxLogo.Visible = True

        ' All icons share the trial icon's spot, so the one made visible appears there.
        pbxNITRO.Location = pbxTRIAL.Location
        pbxOVERBOOST.Location = pbxTRIAL.Location
        pbxBOOSTUP.Location = pbxTRIAL.Location

        UpdateLine(lblLine, 15)

        VersionInfo()
    End Sub

#End Region

    Private Sub VersionInfo()
        Dim Assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

        Dim body_title As String = Assembly.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title

        Dim description As String = Assembly.GetCustomAttribute(Of AssemblyDescriptionAttribute)()?.Description

        Dim company As String = Assembly.GetCustomAttribute(Of AssemblyCompanyAttribute)()?.Company

        Dim product As String = Assembly.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product

        '表示用のバージョン情報を取得する
        Dim version As System.Version = Assembly.GetName().Version

        Dim fileVersion As String = Assembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)()?.Version

        Dim copyright As String = Assembly.GetCustomAttribute(Of AssemblyCopyrightAttribute)()?.Copyright

        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
        Dim ver As String = String.Format("{0}.{1}.{2}", fvi.FileMajorPart, fvi.FileMinorPart, fvi.FileBuildPart)

        txtVersion.AppendText($"Version {ver}" & vbCrLf & vbCrLf)
        txtVersion.AppendText($"{company}" & vbCrLf)
        txtVersion.AppendText($"{copyright}")

        IconLicense(LicenseManager.LICENSE_MODE).Visible = True
    End Sub

    Private Sub UpdateLine(ByVal lab As Windows.Forms.Label, ByVal marginA As Integer)
        If lab Is Nothing Then Exit Sub
        Dim WidthA As Integer

        ' Leaves marginA on each side: a 300-pixel client with margin 15 gives 270, and narrower
        ' forms clamp to 1.
        WidthA = ClientSize.Width - marginA * 2
        If WidthA < 1 Then WidthA = 1

        ' Turning AutoSize off and using a 2-pixel height with a Fixed3D border makes the empty
        ' label a horizontal rule.
        lab.AutoSize = False
        lab.Height = 2
        lab.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
        lab.Text = ""

        lab.Left = marginA
        lab.Width = WidthA
    End Sub


    Private Sub frmVersion_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub

    Private Sub pbxLogo_Click(sender As Object, e As EventArgs) Handles pbxLogo.Click

    End Sub
End Class
