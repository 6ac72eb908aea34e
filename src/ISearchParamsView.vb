''' <summary>
''' Validation returns a Boolean and hands a message back by reference; parameters come as
''' string-keyed objects.
''' </summary>
Public Interface ISearchParamsView
    Function ValidateInputs(ByRef message As String) As Boolean
    Function GetParams() As Dictionary(Of String, Object)
End Interface
