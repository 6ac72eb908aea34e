' Stand-in for Microsoft.Web.WebView2 (no browser, no network): the control records the URL or
' HTML it is asked to show, paints that text plainly and raises NavigationCompleted. Only the
' members Turbo GPX's walk window uses.
Imports System
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String

        Private Sub New(folder As String)
            UserDataFolder = folder
        End Sub

        ''' <summary>Always reports a runtime, since the stand-in needs none.</summary>
        Public Shared Function GetAvailableBrowserVersionString(Optional browserExecutableFolder As String = Nothing) As String
            Return "0.0.0.0 (stand-in)"
        End Function

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing,
                                           Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean = True
    End Class

    ''' <summary>
    ''' Navigation completes at once: Source and the shown text change, then the owner raises
    ''' NavigationCompleted. Nothing is fetched.
    ''' </summary>
    Public Class CoreWebView2
        Private ReadOnly owner As WinForms.WebView2

        ''' <summary>The last URL navigated to; "about:blank" after NavigateToString.</summary>
        Public ReadOnly Property Source As String = "about:blank"

        Friend Sub New(view As WinForms.WebView2)
            owner = view
        End Sub

        Public Sub Navigate(uri As String)
            _Source = uri
            owner.ShowContent(uri)
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            _Source = "about:blank"
            owner.ShowContent(htmlContent)
        End Sub

        ''' <summary>Nothing is ever pending, so there is nothing to stop.</summary>
        Public Sub [Stop]()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)

        ''' <summary>Nothing until EnsureCoreWebView2Async has run.</summary>
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        ''' <summary>The URL or HTML last shown.</summary>
        Public ReadOnly Property ShownContent As String = ""

        Public Property DefaultBackgroundColor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
                ForeColor = If(value.GetBrightness() < 0.5F, Color.White, Color.Black)
            End Set
        End Property

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing AndAlso Not IsDisposed Then _CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.FromResult(True)
        End Function

        Friend Sub ShowContent(content As String)
            _ShownContent = If(content, "")
            Invalidate()
            RaiseEvent NavigationCompleted(Me, New Core.CoreWebView2NavigationCompletedEventArgs())
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            TextRenderer.DrawText(e.Graphics, _ShownContent, Font, ClientRectangle, ForeColor,
                                  TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        End Sub
    End Class

End Namespace
