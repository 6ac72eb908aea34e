Imports System.Windows.Forms

''' <summary>
''' Contract for a ListView row search: ValidateInputs hands back a problem text through its ByRef
''' message, and FindNext returns a row index.
''' </summary>
Public Interface ISearchUnit

    ' 入力検証
    Function ValidateInputs(ByRef message As String) As Boolean

    ' startIndex の次を探す
    ' 見つからなければ -1
    Function FindNext(lvw As ListView, startIndex As Integer, Optional flgProg As Boolean = True) As Integer

End Interface
