''' <summary>
''' Builds a form's caption from a fixed application title and optional license title, followed by a
''' remembered main message and an info suffix. The constructor and SetFixedTitles store the fixed
''' parts and then redraw through UpdateTitle in keep mode, which clears any stored info.
''' UpdateTitle uses the mode to decide which stored parts to reuse or replace, writes them back and
''' then composes the text. Current returns the stored structure by value, so callers get a copy.
''' </summary>
Public Class TitleManager
    Public Structure T_TITLE
        Public AppTitle As String
        Public LicenseTitle As String
        Public main As String
        Public info As String
    End Structure
    Private ReadOnly targetForm As Form
    Private titleMsg As T_TITLE
    Public Sub New(target As Form, appTitle As String, licenseTitle As String)
        Me.targetForm = target
        Me.titleMsg.AppTitle = appTitle
        Me.titleMsg.LicenseTitle = licenseTitle
        Me.titleMsg.main = ""
        Me.titleMsg.info = ""
        UpdateTitle("", TITLE_KEEP)
    End Sub
    Public Sub UpdateTitle(msg As String, mode As Integer, Optional wrapInBrackets As Boolean = True)
        Dim App0 As String = ""
        Dim Main0 As String = ""
        Dim Info0 As String = ""
        Dim Info As String = ""
        Dim Main As String = ""
        Dim sLic As String = ""
        ' The space is added only when a license title exists, so with no license title the
        ' caption starts with just the application title and no trailing blank.
        If titleMsg.LicenseTitle <> "" Then sLic = " " & titleMsg.LicenseTitle
        App0 = titleMsg.AppTitle & sLic
        ' UPDATE replaces main with msg and clears info. KEEP reuses main and clears info. ADD
        ' keeps main and stores " msg" as info. MPOSINFO keeps both and shows msg only for this
        ' call. Any other value keeps both unchanged.
        Select Case mode
            Case TITLE_UPDATE
                Main0 = msg
                Info0 = ""
                Info = ""
            Case TITLE_KEEP
                Main0 = titleMsg.main
                Info0 = ""
                Info = ""
            Case TITLE_ADD
                Main0 = titleMsg.main
                Info0 = " " & msg
                Info = ""
            Case TITLE_MPOSINFO
                Main0 = titleMsg.main
                Info0 = titleMsg.info
                Info = " " & msg
            Case Else
                Main0 = titleMsg.main
                Info0 = titleMsg.info
                Info = ""
        End Select
        ' Only Main0 and Info0 persist. Info is dropped, so the next call of any mode no longer
        ' shows it.
        titleMsg.main = Main0
        titleMsg.info = Info0
        ' With main "x" and info " y", wrapInBrackets gives "<x y>". So the title becomes "App L <x y>" when
        ' AppTitle is "App" and LicenseTitle is "L".
        Main = Main0 & Info0
        If Main <> "" Then
            If (wrapInBrackets) Then
                Main = "<" & Main & ">"
            End If
        End If
        ' With no main and no info, the caption is App0 alone, for example "App L".
        If Info = "" AndAlso Main = "" Then
            targetForm.Text = App0
        Else
            Dim s As String = App0
            ' The per-call Info text is placed before the bracketed main and info part.
            If Info <> "" Then s &= " " & Info
            If Main <> "" Then s &= " " & Main
            targetForm.Text = s
        End If
    End Sub
    Public Sub SetFixedTitles(appTitle As String, licenseTitle As String)
        titleMsg.AppTitle = appTitle
        titleMsg.LicenseTitle = licenseTitle
        UpdateTitle("", TITLE_KEEP)
    End Sub
    Public Const TITLE_UPDATE As Integer = 0
    Public Const TITLE_KEEP As Integer = 1
    Public Const TITLE_ADD As Integer = 2
    Public Const TITLE_MPOSINFO As Integer = 3
    Public ReadOnly Property Current As TitleManager.T_TITLE
        Get
            Return titleMsg
        End Get

    End Property

End Class
