''' <summary>
''' Records how a control's size changes across one DPI change so that a client can react in stages.
''' BeginChangeEvent (from a DpiChanged event, keeping its suggested rectangle) or
''' BeginChangeStartup (empty rectangle) snapshots the current bounds and client size, resets the
''' later snapshots to empty and sets IsChanging. FrameworkChanged and ApplicationChanged record
''' bounds after the framework's rescaling and after the application's own. ApplyAfterFramework and
''' NotifyCompleted pass the collected info to an IDpiChangeClient, and EndChange clears IsChanging.
''' The steps are meant to run in that order, but nothing enforces it, and null arguments throw
''' ArgumentNullException.
''' </summary>
Public NotInheritable Class DpiChangeManager
    Private flgChanging As Boolean
    Private infoCurrent As T_DPI_CHANGE_INFO

    Public Sub New()
    End Sub

    Public ReadOnly Property IsChanging As Boolean
        Get
            Return Me.flgChanging
        End Get
    End Property

    Public ReadOnly Property Info As T_DPI_CHANGE_INFO
        Get
            Return Me.infoCurrent
        End Get
    End Property

    Public Sub BeginChangeEvent(target As Windows.Forms.Control, e As Windows.Forms.DpiChangedEventArgs)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If
        Me.BeginChangeCore(target, e.DeviceDpiOld, e.DeviceDpiNew, e.SuggestedRectangle)
    End Sub

    Public Sub BeginChangeStartup(target As Windows.Forms.Control, oldDpi As Integer, newDpi As Integer)
        Me.BeginChangeCore(target, oldDpi, newDpi, Drawing.Rectangle.Empty)
    End Sub

    Private Sub BeginChangeCore(target As Windows.Forms.Control, oldDpi As Integer, newDpi As Integer, suggestedRectangle As Drawing.Rectangle)
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If

        Me.infoCurrent = New T_DPI_CHANGE_INFO()
        Me.infoCurrent.OldDpi = oldDpi
        Me.infoCurrent.NewDpi = newDpi
        Me.infoCurrent.SuggestedRectangle = suggestedRectangle
        Me.infoCurrent.BoundsBeforeFramework = target.Bounds
        Me.infoCurrent.ClientSizeBeforeFramework = target.ClientSize
        Me.infoCurrent.BoundsAfterFramework = Drawing.Rectangle.Empty
        Me.infoCurrent.ClientSizeAfterFramework = Drawing.Size.Empty
        Me.infoCurrent.BoundsAfterApplication = Drawing.Rectangle.Empty
        Me.infoCurrent.ClientSizeAfterApplication = Drawing.Size.Empty
        Me.flgChanging = True
    End Sub

    Public Sub FrameworkChanged(target As Windows.Forms.Control)
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        Me.infoCurrent.BoundsAfterFramework = target.Bounds
        Me.infoCurrent.ClientSizeAfterFramework = target.ClientSize
    End Sub

    Public Sub ApplicationChanged(target As Windows.Forms.Control)
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        Me.infoCurrent.BoundsAfterApplication = target.Bounds
        Me.infoCurrent.ClientSizeAfterApplication = target.ClientSize
    End Sub

    Public Sub ApplyAfterFramework(client As IDpiChangeClient)
        If client Is Nothing Then
            Throw New ArgumentNullException("client")
        End If
        client.DpiApplyAfterFramework(Me.infoCurrent)
    End Sub

    Public Sub NotifyCompleted(client As IDpiChangeClient)
        If client Is Nothing Then
            Throw New ArgumentNullException("client")
        End If
        client.DpiChangeCompleted(Me.infoCurrent)
    End Sub

    Public Sub EndChange()
        Me.flgChanging = False
    End Sub
End Class
