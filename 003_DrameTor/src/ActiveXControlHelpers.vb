''' <summary>
''' Helpers the ActiveX controls share: OLE colours for COM hosts, and the focus wiring that lets a
''' control raise Leave/Validating/Validated for itself as a whole.
''' </summary>
Friend NotInheritable Class ActiveXControlHelpers

    ''' <summary>
    ''' An OLE colour keeps red in the low byte, then green and blue, so 255 is pure red.
    ''' </summary>
    Public Shared Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Shared Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Wires an added child control, and its own children, so that handler runs when focus
    ''' leaves any of them.
    ''' </summary>
    Public Shared Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' Force Validating Events to fire when the control's parent form loses focus: a COM host is
    ''' not a Windows Forms form, so nothing else validates the control's children then.
    ''' </summary>
    Public Shared Sub HandleFocus(ByVal ctl As UserControl)
        If Not ctl.ContainsFocus Then
            ctl.ValidateChildren()
        End If
    End Sub

End Class
