''' <summary>
''' Bundles a start index, an end index and a string key by value.
''' </summary>
Public Structure ColorSegment
    Public StartIdx As Integer
    Public EndIdx As Integer
    Public Key As String
End Structure
