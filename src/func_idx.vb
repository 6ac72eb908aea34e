''' <summary>
''' Holds minus one, which lies below every zero-based index, so it never equals one.
''' </summary>
Module func_idx
	Public Const FIDX_NONE As Integer = -1
End Module
