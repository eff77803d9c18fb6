Imports Microsoft.Win32

''' <summary>
''' What registration runs for an ActiveX control, called from each control's
''' ComRegisterFunction and ComUnregisterFunction: the COM class under
''' HKEY_CLASSES_ROOT\CLSID\{guid} is marked as a control.
''' </summary>
Friend NotInheritable Class ComRegistration

    ' OLEMISC_RECOMPOSEONRESIZE, CANTLINKINSIDE, INSIDEOUT, ACTIVATEWHENVISIBLE, SETCLIENTSITEFIRST
    Private Const MiscStatus As Integer = &H1 Or &H10 Or &H80 Or &H100 Or &H20000

    Public Shared Sub RegisterControl(ByVal t As Type)
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"))
            key.CreateSubKey("Control").Close()
            Using misc As RegistryKey = key.CreateSubKey("MiscStatus")
                misc.SetValue("", MiscStatus.ToString())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes what RegisterControl wrote; a class that is not registered is left as it is.
    ''' </summary>
    Public Shared Sub UnregisterControl(ByVal t As Type)
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), True)
            If key IsNot Nothing Then
                key.DeleteSubKeyTree("Control", False)
                key.DeleteSubKeyTree("MiscStatus", False)
            End If
        End Using
    End Sub

End Class
