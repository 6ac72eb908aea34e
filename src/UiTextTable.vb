''' <summary>
''' The UI text ids the program knows, and which controls each form's table translates. Ids are
''' TGX_ssss_nnnn: screen 0005 is frmStatsExt (02xx columns, 03xx menus, 04xx row names),
''' 1005 its messages.
''' </summary>
Public Module UiTextTable

    ''' <summary>
    ''' Controls of frmStatsExt translated by UiTextApply. Its columns, menus and row names are set
    ''' in code (frmStatsExt.ApplyUiTextCurrent), and the code names no id for another control.
    ''' </summary>
    Public ReadOnly UI_TEXT_TABLE_STATS_EXT As T_UI_TEXT() = {}

    ''' <summary>
    ''' Every id the program reads. Use = UI_TEXT_USE_NO would keep a user file from replacing it.
    ''' </summary>
    Private ReadOnly UI_TEXT_USE_TABLE As T_UI_TEXT_USE() = {
        New T_UI_TEXT_USE("TGX_0005_0200", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0201", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0202", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0203", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0204", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0205", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0206", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0207", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0208", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0209", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0210", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0211", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0212", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0213", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0214", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0215", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0216", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0217", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0218", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0219", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0220", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0221", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0222", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0223", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0224", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0225", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0226", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0227", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0228", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0229", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0230", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0231", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0232", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0233", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0234", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0235", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0236", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0237", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0300", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0301", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0302", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0303", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0304", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0305", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0306", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0307", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0308", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0309", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0310", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0311", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0400", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0401", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0402", UI_TEXT_USE_YES),
        New T_UI_TEXT_USE("TGX_0005_0403", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_0005_0404", UI_TEXT_USE_YES), New T_UI_TEXT_USE("TGX_1005_0100", UI_TEXT_USE_YES)
    }

    Public Function UiTextIsKnownId(id As String) As Boolean
        Return Array.Exists(UI_TEXT_USE_TABLE, Function(u) u.UiId = id)
    End Function

    Public Function UiTextIsUseId(id As String) As Boolean
        Return Array.Exists(UI_TEXT_USE_TABLE, Function(u) u.UiId = id AndAlso u.Use)
    End Function

End Module
