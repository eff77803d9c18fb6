using System;

namespace PowerHome
{
    /// <summary>
    /// PowerHome's part, and no more, for a plug-in: PHPI_Init, PHPI_InitData with the INI path,
    /// PHPI_Enable, prints PHPI_Status and PHPI_GetPIInfo, then prints PHPI_Command's answer to each line of
    /// standard input "lCmd,lData1,lData2,sData1,sData2"; at the end of input PHPI_Disable and
    /// PHPI_Close. The formulas the plug-in sends come out through stubs/win32. Shared by the
    /// examples of 004_PHAlexaWemo and 005_PHMqttPi.
    /// </summary>
    public static class PowerHomeHost
    {
        public static void Run(dynamic plugin, string sID, string sINIPath)
        {
            Console.WriteLine("PHPI_Init: " + plugin.PHPI_Init(0, (short)1, ref sID));
            Console.WriteLine("PHPI_InitData: " + plugin.PHPI_InitData(ref sINIPath));
            Console.WriteLine("PHPI_Enable: " + plugin.PHPI_Enable());
            Console.WriteLine("PHPI_Status: " + plugin.PHPI_Status());
            Console.WriteLine(plugin.PHPI_GetPIInfo());
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] f = line.Split(new char[] { ',' }, 5);
                if (f.Length < 5)
                {
                    Console.WriteLine("Expected lCmd,lData1,lData2,sData1,sData2");
                    continue;
                }
                string sData1 = f[3], sData2 = f[4];
                Console.WriteLine(plugin.PHPI_Command(Convert.ToInt32(f[0]), Convert.ToInt32(f[1]), Convert.ToInt32(f[2]), ref sData1, ref sData2));
            }
            Console.WriteLine("PHPI_Disable: " + plugin.PHPI_Disable());
            Console.WriteLine("PHPI_Status: " + plugin.PHPI_Status());
            Console.WriteLine("PHPI_Close: " + plugin.PHPI_Close());
        }
    }
}
