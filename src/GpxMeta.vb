''' <summary>
''' GPX metadata. Load holds what the last main load read (frmGpxInfo edits its name and
''' description); Save is built from it just before a file is written.
''' </summary>
Public NotInheritable Class GpxMeta

    Public Structure T_GPX_META
        Public Meta_Creator As String
        Public Meta_Name As String
        Public Meta_Desc As String
        Public Meta_Keywords As String
        Public Meta_TimeUtc As Date?
        Public Meta_AuthorName As String
        Public Meta_AuthorEmailId As String
        Public Meta_AuthorEmailDomain As String
        Public Meta_AuthorLinkHref As String
        Public Meta_AuthorLinkText As String
        Public Meta_CopyAuthor As String
        Public Meta_CopyYear As String
        Public Meta_CopyLicense As String
        Public Meta_LinkHref As String
        Public Meta_LinkText As String
        ''' <summary>
        ''' True: bounds are computed from the points on save; False: the four values below are used.
        ''' </summary>
        Public Meta_BoundsAuto As Boolean
        Public Meta_BoundsMinLat As Double
        Public Meta_BoundsMinLon As Double
        Public Meta_BoundsMaxLat As Double
        Public Meta_BoundsMaxLon As Double
    End Structure

    ''' <summary>
    ''' Fields, not properties, so callers can set single members (GpxMeta.Load.Meta_Name = ...).
    ''' </summary>
    Public Shared Load As T_GPX_META = Empty()
    Public Shared Save As T_GPX_META = Empty()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Texts are "" rather than Nothing, so callers can compare and show them directly.
    ''' </summary>
    Private Shared Function Empty() As T_GPX_META
        Return New T_GPX_META With {
            .Meta_Creator = "", .Meta_Name = "", .Meta_Desc = "", .Meta_Keywords = "",
            .Meta_AuthorName = "", .Meta_AuthorEmailId = "", .Meta_AuthorEmailDomain = "",
            .Meta_AuthorLinkHref = "", .Meta_AuthorLinkText = "",
            .Meta_CopyAuthor = "", .Meta_CopyYear = "", .Meta_CopyLicense = "",
            .Meta_LinkHref = "", .Meta_LinkText = ""
        }
    End Function

    Public Shared Sub ClearLoad()
        Load = Empty()
    End Sub

    Public Shared Sub ClearSave()
        Save = Empty()
    End Sub

End Class
