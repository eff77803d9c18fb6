using System.Runtime.InteropServices;
using System.Text;

/// <summary>
/// The Windows calls a PowerHome plug-in makes: its INI settings through kernel32, and formulas
/// handed to the PowerHome window through user32's SendMessage (WM_COPYDATA = 74). Shared by the
/// plug-ins 004_PHAlexaWemo and 005_PHMqttPi.
/// </summary>
public class PHConstants
{
    [StructLayout(LayoutKind.Sequential)]
    public struct COPYDATASTRUCT
    {
        public int dwData;
        public int cbData;
        public string lpData;
    }

    [DllImport("kernel32")]
    public static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

    /// <summary>
    /// PowerHome answers a formula with the address of a COPYDATASTRUCT holding the result, or 0.
    /// </summary>
    [DllImport("user32.dll")]
    public static extern int SendMessage(int hWnd, int Msg, int wParam, ref COPYDATASTRUCT lParam);
}
