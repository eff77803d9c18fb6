/*
 * Declares the entry points PowerHome calls on the MQTT plug-in: lifecycle calls that answer with
 * short status codes, and command calls that take three numbers and two strings by reference.
 */
namespace PH_MqttPi
{
    /// <summary>
    /// The plug-in interface PowerHome calls.
    /// </summary>
    public interface IPHMqttPi
    {
        short PHPI_Init(int hPH, short iI, ref string sID);
        double PHPI_SDKVersion();
        string PHPI_GetPIVersion();
        string PHPI_GetPIInfo();
        short PHPI_Enable();
        short PHPI_Disable();
        short PHPI_Status();
        short PHPI_InitData(ref string sData);
        short PHPI_Close();
        /// <summary>
        /// The tests send every command through here; errors come back as text starting with *ERROR
        /// rather than as codes.
        /// </summary>
        string PHPI_Command(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2);
        string PHPI_SysCommand(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2);
        string PHPI_WebCmd(ref string sAction, short iAuth, ref string sB64Auth, ref string sIP, ref string sParms);
    }
}
