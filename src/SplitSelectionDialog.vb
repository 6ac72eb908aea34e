''' <summary>
''' Interface implemented by classes that support splitting.
''' </summary>
Public Interface ISplitRangeProvider
    ''' <summary>
    ''' Ranges are value copies; replace a list element to change it.
    ''' </summary>
    Function GetSplitRanges() As List(Of SplitRange)
End Interface

''' <summary>
''' Structure representing a range to be split from the original track
''' </summary>
Public Structure SplitRange
    Public StartIdx As Integer
    Public EndIdx As Integer
End Structure
