/*
 * Hands a new plug-in, the ID ALEXAWEMO and the INI path to the shared host.
 */
namespace PH_AlexaWemo
{
    class Program
    {
        // Usage: PHAlexaWemo.Example.exe INI_PATH
        static void Main(string[] args)
        {
            PowerHome.PowerHomeHost.Run(new phalexawemo(), "ALEXAWEMO", args[0]);
        }
    }
}
