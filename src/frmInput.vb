Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization

Public Class frmInput

    ''' <summary>
    ''' Value is meaningful only when IsOk is True.
    ''' </summary>
    Public Structure T_INPUT_INTEGER_RESULT
        Public IsOk As Boolean
        Public Value As Integer
    End Structure

    Public Structure T_INPUT_DECIMAL_RESULT
        Public IsOk As Boolean
        Public Value As Decimal
    End Structure

    ''' <summary>
    ''' Displays the input dialog and returns the integer value entered by the user.
    ''' </summary>
    Public Shared Function InputInteger(title As String, message As String, minValue As Integer, maxValue As Integer, defaultValue As Integer, stepValue As Integer, unitText As String) As T_INPUT_INTEGER_RESULT
        ' Arguments are checked before the form is created, so bad input throws without a window
        ' appearing.
        ValidateIntegerArguments(minValue, maxValue, defaultValue, stepValue)

        Dim ret As New T_INPUT_INTEGER_RESULT

        Using dialog As New frmInput()
            dialog.SetupInteger(title:=title, message:=message, minValue:=minValue, maxValue:=maxValue, defaultValue:=defaultValue, stepValue:=stepValue, unitText:=unitText)

            If dialog.ShowDialog() = DialogResult.OK Then
                ret.IsOk = True
                ' The value is read inside the Using block, before the dialog is disposed.
                ret.Value = dialog.GetIntegerValue()
            Else
                ' Value stays 0 here and is meaningful only when IsOk is True.
                ret.IsOk = False
            End If
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Displays the input dialog and returns the decimal value entered by the user.
    ''' </summary>
    Public Shared Function InputDecimal(title As String, message As String, minValue As Decimal, maxValue As Decimal, decimalPlaces As Integer, defaultValue As Decimal, stepValue As Decimal, unitText As String) As T_INPUT_DECIMAL_RESULT
        ValidateDecimalArguments(minValue, maxValue, decimalPlaces, defaultValue, stepValue)

        Dim ret As New T_INPUT_DECIMAL_RESULT

        Using dialog As New frmInput()
            dialog.SetupDecimal(title:=title, message:=message, minValue:=minValue, maxValue:=maxValue, decimalPlaces:=decimalPlaces, defaultValue:=defaultValue, stepValue:=stepValue, unitText:=unitText)

            If dialog.ShowDialog() = DialogResult.OK Then
                ret.IsOk = True
                ret.Value = dialog.GetDecimalValue()
            Else
                ret.IsOk = False
            End If
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Initialize dialog content for integer input mode.
    ''' </summary>
    Private Sub SetupInteger(title As String, message As String, minValue As Integer, maxValue As Integer, defaultValue As Integer, stepValue As Integer, unitText As String)
        ' Integer to Decimal is exact, and 0 decimal places shows only whole numbers.
        ApplyCommonSettings(title:=title, message:=message, minValue:=CDec(minValue), maxValue:=CDec(maxValue), decimalPlaces:=0, defaultValue:=CDec(defaultValue), stepValue:=CDec(stepValue), unitText:=unitText)
    End Sub

    ''' <summary>
    ''' Initialize dialog content for decimal input mode.
    ''' </summary>
    Private Sub SetupDecimal(title As String, message As String, minValue As Decimal, maxValue As Decimal, decimalPlaces As Integer, defaultValue As Decimal, stepValue As Decimal, unitText As String)
        ApplyCommonSettings(title:=title, message:=message, minValue:=minValue, maxValue:=maxValue, decimalPlaces:=decimalPlaces, defaultValue:=defaultValue, stepValue:=stepValue, unitText:=unitText)
    End Sub

    ''' <summary>
    ''' Apply shared numeric input settings to the dialog.
    ''' </summary>
    Private Sub ApplyCommonSettings(title As String, message As String, minValue As Decimal, maxValue As Decimal, decimalPlaces As Integer, defaultValue As Decimal, stepValue As Decimal, unitText As String)
        Text = title

        lblMsg.AutoSize = False
        lblMsg.Text = message

        ' Limits are set before Value because NumericUpDown rejects a Value outside
        ' Minimum..Maximum, and the designer's starting range may not contain the new default.
        nudInput.Minimum = minValue
        nudInput.Maximum = maxValue
        nudInput.DecimalPlaces = decimalPlaces
        ' The validation already keeps defaultValue within minValue..maxValue, so this assignment
        ' cannot fail.
        nudInput.Value = defaultValue
        nudInput.Increment = stepValue
        nudInput.ThousandsSeparator = False

        lblUnit.AutoSize = False
        lblUnit.Text = unitText
    End Sub

    ''' <summary>
    ''' Get the integer value selected by the user.
    ''' </summary>
    Private Function GetIntegerValue() As Integer
        ' Min and max came from Integer, so the value fits Int32. Any fraction is rounded the
        ' same way the box displays it.
        Return Decimal.ToInt32(Decimal.Round(nudInput.Value, 0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>
    ''' Get the decimal value selected by the user.
    ''' </summary>
    Private Function GetDecimalValue() As Decimal
        Return nudInput.Value
    End Function

    ''' <summary>
    ''' Validate integer arguments used for dialog initialization.
    ''' </summary>
    Private Shared Sub ValidateIntegerArguments(minValue As Integer, maxValue As Integer, defaultValue As Integer, stepValue As Integer)
        If minValue > maxValue Then
            Throw New ArgumentException("minValue > maxValue")
        End If

        If defaultValue < minValue Then
            Throw New ArgumentOutOfRangeException("defaultValue")
        End If

        If defaultValue > maxValue Then
            Throw New ArgumentOutOfRangeException("defaultValue")
        End If

        If stepValue <= 0 Then
            Throw New ArgumentOutOfRangeException("stepValue")
        End If
    End Sub

    ''' <summary>
    ''' Validate decimal arguments used for dialog initialization.
    ''' </summary>
    Private Shared Sub ValidateDecimalArguments(minValue As Decimal, maxValue As Decimal, decimalPlaces As Integer, defaultValue As Decimal, stepValue As Decimal)
        If decimalPlaces < 0 Then
            Throw New ArgumentOutOfRangeException("decimalPlaces")
        End If

        If minValue > maxValue Then
            Throw New ArgumentException("minValue > maxValue")
        End If

        If defaultValue < minValue Then
            Throw New ArgumentOutOfRangeException("defaultValue")
        End If

        If defaultValue > maxValue Then
            Throw New ArgumentOutOfRangeException("defaultValue")
        End If

        If stepValue <= 0D Then
            Throw New ArgumentOutOfRangeException("stepValue")
        End If

        ' Rejects a step finer than the shown precision. For example, step 0.25 has 2 places, so
        ' with decimalPlaces 1 it is refused.
        If CountDecimalPlaces(stepValue) > decimalPlaces Then
            Throw New ArgumentException("stepValue decimal places > decimalPlaces")
        End If
    End Sub

    ''' <summary>
    ''' Count decimal places in the given decimal value without using Math.
    ''' </summary>
    Private Shared Function CountDecimalPlaces(value As Decimal) As Integer
        ' InvariantCulture makes the point always ".", whatever the user's locale.
        Dim decimalText As String = value.ToString(CultureInfo.InvariantCulture)
        Dim decimalPointIndex As Integer = decimalText.IndexOf("."c)

        If decimalPointIndex < 0 Then
            Return 0
        End If

        ' Decimal keeps trailing zeros, so 1.500 formats as "1.500". Trimming gives "1.5" and a
        ' count of 3 - 1 - 1 = 1. Zeros are trimmed only after a point is found, so "100" keeps
        ' its zeros.
        decimalText = decimalText.TrimEnd("0"c)
        decimalPointIndex = decimalText.IndexOf("."c)

        If decimalPointIndex < 0 Then
            Return 0
        End If

        ' A whole value written with zeros, such as "2.000", trims to "2.", which counts as 0
        ' places.
        Return decimalText.Length - decimalPointIndex - 1
    End Function

    Private Sub frmInput_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Focus goes to the number box so typing replaces the value at once.
        nudInput.Focus()
    End Sub

    Private Sub frmInput_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing from the title bar with no result set reports Cancel to the caller.
        If e.CloseReason = CloseReason.UserClosing AndAlso DialogResult = Windows.Forms.DialogResult.None Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Enter and Escape are caught here so they act even while the number box has focus.
        ' Enter on a focused button is left to that button.
        If keyData = Keys.Enter AndAlso Not TypeOf ActiveControl Is IButtonControl Then
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
            Return True
        ElseIf keyData = Keys.Escape Then
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
