/*
 * Hands a new MQTT plug-in, the ID MQTTPI and the INI path to the host.
 */
namespace PH_MqttPi
{
    class Program
    {
        // Usage: PHMqttPi.Example.exe INI_PATH
        static void Main(string[] args)
        {
            PowerHome.PowerHomeHost.Run(new phmqttpi(), "MQTTPI", args[0]);
        }
    }
}
