' Declares two callbacks, each taking one structure that carries the old and new DPI, a suggested
' rectangle, and bounds and client sizes recorded at three stages.
Imports System.Drawing
Public Interface IDpiChangeClient
    Sub DpiApplyAfterFramework(info As T_DPI_CHANGE_INFO)
    Sub DpiChangeCompleted(info As T_DPI_CHANGE_INFO)
End Interface

''' <summary>
''' Fields left unset stay zero, and the Rectangle and Size fields stay all zero.
''' </summary>
Public Structure T_DPI_CHANGE_INFO
    Public OldDpi As Integer
    Public NewDpi As Integer
    Public SuggestedRectangle As Rectangle
    Public BoundsBeforeFramework As Rectangle
    Public ClientSizeBeforeFramework As Size
    Public BoundsAfterFramework As Rectangle
    Public ClientSizeAfterFramework As Size
    Public BoundsAfterApplication As Rectangle
    Public ClientSizeAfterApplication As Size
End Structure
