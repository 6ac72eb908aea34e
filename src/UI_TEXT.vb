''' <summary>
''' Plain records that pair a user-interface id with its target: a named control; an entry at an
''' index in a named control, with default text; a column of a named list view, with default text;
''' or a flag saying whether an id is used.
''' </summary>
Public Structure T_UI_TEXT
    Public ControlName As String
    Public UiId As String
    Public Sub New(controlName As String, uiId As String)
        Me.ControlName = controlName
        Me.UiId = uiId
    End Sub
End Structure

Public Structure T_UI_COMBO_TEXT
    Public ControlName As String
    Public Index As Integer
    Public UiId As String
    Public DefaultText As String
    Public Sub New(controlName As String, index As Integer, uiId As String, defaultText As String)
        Me.ControlName = controlName
        Me.Index = index
        Me.UiId = uiId
        Me.DefaultText = defaultText
    End Sub
End Structure

''' <summary>
''' ColumnIndex is counted within the list view named by ListViewName, and the constructor only
''' copies its arguments, so no value is checked.
''' </summary>
Public Structure T_UI_COLUMN_TEXT
    Public ListViewName As String
    Public ColumnIndex As Integer
    Public UiId As String
    Public DefaultText As String
    Public Sub New(listViewName As String, columnIndex As Integer, uiId As String, defaultText As String)
        Me.ListViewName = listViewName
        Me.ColumnIndex = columnIndex
        Me.UiId = uiId
        Me.DefaultText = defaultText
    End Sub
End Structure

''' <summary>
''' Use is stored exactly as given, next to the id it refers to.
''' </summary>
Public Structure T_UI_TEXT_USE
    Public UiId As String
    Public Use As Boolean
    Public Sub New(uiId As String, use As Boolean)
        Me.UiId = uiId
        Me.Use = use
    End Sub
End Structure
