/*
 * Makes PowerHome present a configurable set of virtual UPnP switch or dimmer devices on the local
 * network and turns their network on/off and status requests into PowerHome formulas. PHPI_Init
 * finds the local interface address. PHPI_InitData then reads the INI settings into parallel
 * per-device arrays, starts one TCP listener per device and joins the SSDP multicast group.
 * ReceiveMCast answers matching M-SEARCH queries through RespondToMCast with one unicast reply per
 * advertised device, pointing at that device's setup.xml. HTTPAccept, HTTPRead and HTTPSend serve
 * the description XML and the SetBinaryState/GetBinaryState SOAP calls, and reach PowerHome
 * through ph_formula; iDeviceStatusVal and dtDeviceSetTS carry the last set state from a Set to
 * later Gets.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading;

// Main PowerHome Plugin code
namespace PH_AlexaWemo
{
/// <summary>
/// PowerHome calls the PHPI_ methods. The socket callbacks below run on thread-pool threads and
/// read the same per-device arrays, so those arrays must be fully built by PHPI_InitData before any
/// listener is started.
/// </summary>
public class phalexawemo : IPHAlexaWemo  
{
    /// <summary>
    /// Window handle of PowerHome; ph_formula sends every formula to it with SendMessage.
    /// </summary>
    int hPwrHome;
    /// <summary>
    /// Plugin index handed back to PowerHome as the wParam of each SendMessage in ph_formula.
    /// </summary>
    short iIndex;
    /// <summary>
    /// Plugin ID used as the first argument of every ph_pitrigger formula built in this class.
    /// </summary>
    string sPHID;
    /// <summary>
    /// Only PHPI_Enable, PHPI_Disable and PHPI_Status touch this, so the network listeners keep
    /// answering while the plugin is disabled.
    /// </summary>
    short iStatus;
    /// <summary>
    /// One struct reused by every ph_formula call, including calls from socket callbacks; after a
    /// call it holds whatever PowerHome returned.
    /// </summary>
    private PHConstants.COPYDATASTRUCT cds;
    string sINIPath;
    /// <summary>
    /// iDebug is a bit mask: 0x1 turns on progress triggers (id 255) and 0x2 turns on error
    /// triggers (id 256).
    /// </summary>
    int iDeviceCnt, iStartPort, iDebug;
    /// <summary>
    /// sUpnpDevices is either empty (advertise every device) or the INI list wrapped in commas,
    /// e.g. ",1,3,", so RespondToMCast can test ",n," without "1" matching inside "11".
    /// </summary>
    string sUpnpServerIP, sUpnpDevices;
    IPAddress localIP;
    /// <summary>
    /// Parallel arrays all sized iDeviceCnt and indexed by the zero-based device index, which is
    /// also each listener's iSocknum. Device n in the INI (section device_n) is index n-1.
    /// </summary>
    string[] sDeviceNames, sDeviceOnActions, sDeviceOffActions, sDeviceStatusActions, sDeviceIPs;
    /// <summary>
    /// The three action-type arrays are bit fields: bit 0x01 adds a ph_pitrigger, and the remaining
    /// value (2, 4, 6 or 8) picks the kind of PowerHome call HTTPSend builds.
    /// </summary>
    int[] iDeviceTypes,iDeviceActionOnTypes, iDeviceActionOffTypes, iDeviceActionStatusTypes, iDevicePorts, iDeviceStatusVal ;
    /// <summary>
    /// UUIDs are new random GUIDs on every PHPI_InitData, while serials are derived from the device
    /// name only, so a serial stays the same across restarts as long as the name does.
    /// </summary>
    string[] sDeviceUUIDs, sDeviceSerials;
    /// <summary>
    /// Time of the last SetBinaryState per device; BuildGetBinaryStateXMLReturn uses it to decide
    /// whether a Get trusts the stored value.
    /// </summary>
    DateTime[] dtDeviceSetTS;

    /// <summary>
    /// ReceiveMCast tries these in array order and stops at the first one found, so a request that
    /// names "ssdp:all" is answered with that ST.
    /// </summary>
    private string[] sSearchTerms = {"ssdp:all", "upnp:rootdevice", "urn:Belkin:device:**"};
    /// <summary>
    /// MCastListen is bound to port 1900 and joined to the multicast group in PHPI_InitData.
    /// MCastRespond is left unbound and is only connected, per request, to the querying client
    /// before sending unicast replies.
    /// </summary>
    private Socket MCastListen = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
    private Socket MCastRespond = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

    /// <summary>
    /// One listening TCP socket per device. PHPI_Close walks this array and stops at the first null
    /// entry.
    /// </summary>
    HTTPSocket[] HTTPListen;

    // Normal PowerHome required methods

    public short PHPI_Init(int hPH, short iI, ref string sID)
    {
        // Keeps the host handle, index and ID for later formula calls; iStatus starts disabled.
        hPwrHome = hPH;
        iIndex = iI;
        sPHID = sID;
        iStatus = 0;

        // Figure out the local IP Address in case we don't have it from the HOME.INI
        try
        {
            // Connecting a UDP socket sends no packet; it only makes the OS choose the outgoing
            // interface, whose address LocalEndPoint then reports.
            using (Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP))
            {
                // PH_PROBE_IP, when set in the environment, replaces the default probe target; the
                // port only completes the endpoint and is never contacted.
                socket.Connect(Environment.GetEnvironmentVariable("PH_PROBE_IP") ?? "8.8.8.8", 65530);
                IPEndPoint endPoint = socket.LocalEndPoint as IPEndPoint;
                // localIP is what reports and SSDP LOCATION headers show for any device configured
                // with IP 0.0.0.0.
                localIP = endPoint.Address;
            }
        }
        catch (Exception e)
        {
            // iDebug is zero until PHPI_InitData has loaded it, so a failure on the first
            // PHPI_Init returns 1 without any trigger.
            if ((iDebug & 0x2) == 0 ) return 1;
            string f = "ph_pitrigger('" + sPHID + "',256,1,0,0,0,'Error determining local network IP','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return 1;
        }

        // A return of 0 means localIP was found; 1 means it was not, and later uses of localIP
        // would then hit a null.
        return 0;

    }

    public double PHPI_SDKVersion()
    {
        return 1.2;
    }

    public string PHPI_GetPIVersion()
    {
        return "2.6";
    }

    public string PHPI_GetPIInfo()
    {
        // The info text needs localIP to have been set by a successful PHPI_Init.
        string sInfo = "PowerHome Alexa Wemo device emulator";
        sInfo = sInfo + "\r\nDevice Count: " + iDeviceCnt.ToString() +
                        "\r\nLocal IP: " + localIP.ToString() +
                        "\r\nStarting Port: "  + iStartPort.ToString() + 
                        "\r\nUPNP Listener IP: " + sUpnpServerIP + 
                        "\r\nDebug: " + iDebug.ToString();
        return sInfo;
    }

    public short PHPI_Enable()
    {
        // Only flips the reported status; no listener is started here.
        iStatus = 1;
        return 0;
    }

    public short PHPI_Disable()
    {
        // Only flips the reported status; sockets opened by PHPI_InitData keep running until
        // PHPI_Close.
        iStatus = 0;
        return 0;
    }

    public short PHPI_Status()
    {
        return iStatus;
    }

    public short PHPI_InitData(ref string sData)
    {
        const int bufsize = 256; // Plugins limited to 256 characters for this value
        // One buffer is reused for every INI read; each read overwrites its contents before
        // ToString is taken.
        StringBuilder returnstr = new StringBuilder(bufsize);
        String sTemp = string.Empty;
        String sTemp2; 


        // Load Data values from the plugin INI file
        sINIPath = sData.Trim();


        // GetPrivateProfileString returns the number of characters copied, so 0 (key missing or
        // empty) falls back to an empty string and then to the default below.
        if(PHConstants.GetPrivateProfileString("setup", "devicecount", sTemp, returnstr, bufsize, sINIPath)!=0) 
        {
            sTemp2 = returnstr.ToString(); 
        } 
        else 
        {
            sTemp2 = string.Empty;
        }
        // An absent or blank devicecount gives 0 devices. A non-numeric value makes
        // Convert.ToInt32 throw, which is not caught here and leaves PHPI_InitData to its caller.
        iDeviceCnt = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2); 

        if(PHConstants.GetPrivateProfileString("setup", "startingport", sTemp, returnstr, bufsize, sINIPath)!=0) 
        {
            sTemp2 = returnstr.ToString(); 
        } 
        else 
        {
            sTemp2 = string.Empty;
        }
        // startingport is only used for devices whose own port is missing or not positive, as the
        // base for iStartPort + index.
        iStartPort = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2); 

        if(PHConstants.GetPrivateProfileString("setup", "upnpserverip", sTemp, returnstr, bufsize, sINIPath)!=0) 
        {
            sTemp2 = returnstr.ToString(); 
        } 
        else 
        {
            sTemp2 = string.Empty;
        }
        sUpnpServerIP = string.IsNullOrWhiteSpace(sTemp2) ? "0.0.0.0" : sTemp2;

        if(PHConstants.GetPrivateProfileString("setup", "upnpdevices", sTemp, returnstr, bufsize, sINIPath)!=0) 
        {
            sTemp2 = returnstr.ToString(); 
        } 
        else 
        {
            sTemp2 = string.Empty;
        }
        // Example: upnpdevices "1,3" is stored as ",1,3,", and a device then matches only if its
        // exact number sits between two commas, so entries must not contain spaces.
        sUpnpDevices = string.IsNullOrWhiteSpace(sTemp2) ? string.Empty : "," + sTemp2 + ",";


        if(PHConstants.GetPrivateProfileString("setup", "debug", sTemp, returnstr, bufsize, sINIPath)!=0) 
        {
            sTemp2 = returnstr.ToString(); 
        } 
        else 
        {
            sTemp2 = string.Empty;
        }
        // Parsed as a decimal number, so debug 3 turns on both the progress (0x1) and error (0x2)
        // triggers.
        iDebug = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2);

        // All arrays are created before any listener starts, because an HTTP callback can run as
        // soon as BeginAccept is called for device 0.
        sDeviceNames = new string[iDeviceCnt];
        sDeviceOnActions = new string[iDeviceCnt];
        sDeviceOffActions = new string[iDeviceCnt];
        sDeviceStatusActions = new string[iDeviceCnt];
        sDeviceIPs = new string[iDeviceCnt];
        iDevicePorts = new int[iDeviceCnt];

        iDeviceTypes = new int[iDeviceCnt];
        iDeviceActionOnTypes = new int[iDeviceCnt];
        iDeviceActionOffTypes = new int[iDeviceCnt];
        iDeviceActionStatusTypes = new int[iDeviceCnt];

        iDeviceStatusVal = new int[iDeviceCnt];

        sDeviceUUIDs = new string[iDeviceCnt];
        sDeviceSerials = new string[iDeviceCnt];
        dtDeviceSetTS = new DateTime[iDeviceCnt];

        // Entries stay null for devices not reached if the loop returns early on a failure.
        HTTPListen = new HTTPSocket[iDeviceCnt];

        // Each iteration reads INI section device_1, device_2 and so on, and opens that device's
        // listener before moving to the next.
        for (int i=0 ; i < iDeviceCnt ; i++)
        {
            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "name", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // The fallback name uses the zero-based index, so an unnamed device_1 becomes "Blank
            // Device 0".
            sDeviceNames[i] = string.IsNullOrWhiteSpace(sTemp2) ? "Blank Device " + i.ToString() : sTemp2; 

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "IP", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            sDeviceIPs[i] = string.IsNullOrWhiteSpace(sTemp2) ? "0.0.0.0" : sTemp2; 

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "port", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // A missing or zero port is replaced by iStartPort + i just before binding.
            iDevicePorts[i] = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2); 

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "devicetype", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // devicetype 0 is reported as a socket; any other value is treated as a dimmer
            // everywhere in this class.
            iDeviceTypes[i] = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2); 


            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionon", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // Action text is kept as written; HTTPSend places it inside a single-quoted formula
            // argument, escaping quotes only for the 8 (formula) type.
            sDeviceOnActions[i] = string.IsNullOrWhiteSpace(sTemp2) ? "" : sTemp2;

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionontype", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // Example: actionontype 5 = 4 + 1 runs the on-action as a macro and also fires a
            // ph_pitrigger; 3 = 2 + 1 uses device control plus a trigger.
            iDeviceActionOnTypes[i] = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2);  


            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionoff", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            sDeviceOffActions[i] = string.IsNullOrWhiteSpace(sTemp2) ? "" : sTemp2;

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionofftype", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            iDeviceActionOffTypes[i] = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2);  


            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionstatus", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            sDeviceStatusActions[i] = string.IsNullOrWhiteSpace(sTemp2) ? "" : sTemp2;

            if(PHConstants.GetPrivateProfileString("device_" + (i+1).ToString(), "actionstatustype", sTemp, returnstr, bufsize, sINIPath)!=0) 
            {
                sTemp2 = returnstr.ToString(); 
            } 
            else 
            {
                sTemp2 = string.Empty;
            }
            // Status types use the same bits, but HTTPSend builds value-returning calls for them
            // so the result can become the reported BinaryState.
            iDeviceActionStatusTypes[i] = string.IsNullOrWhiteSpace(sTemp2) ? 0 : System.Convert.ToInt32(sTemp2);  


            sDeviceUUIDs[i] = Guid.NewGuid().ToString();
            // The serial comes from the MD5 hex of "PH " + name, so two devices with the same name
            // get the same serial and the same USN/UDN.
            sTemp2 = CalculateMD5Hash("PH " + sDeviceNames[i]);
            // Example with a hash starting "0A1B2C3D4E": 0x0A1B = 2587 + 10000 = 12587; 0x2C3D4E =
            // 2899278 + 1000000 = 3899278, cut to 7 digits; serial "212587K3899278". The first
            // part is always 5 digits (10000..75535), and cutting to 7 keeps the second part fixed
            // width even when the sum reaches 8 digits.
            sDeviceSerials[i] = "2" + ((Convert.ToInt32(sTemp2.Substring(0,4), 16)) + 10000).ToString() +  "K" + ((Convert.ToInt32(sTemp2.Substring(4,6), 16)) + 1000000).ToString().Substring(0,7);
            iDeviceStatusVal[i] = 0;
            // Starting the timestamp at now means a GetBinaryState in the first 3 seconds returns
            // the stored 0 without asking PowerHome.
            dtDeviceSetTS[i] = DateTime.Now;

            // Open http port and start listening
            try
            {
                // Example: startingport 49200 with no port for device_3 (i = 2) binds it to 49202.
                // The chosen port is written back so reports and LOCATION headers show it.
                if (iDevicePorts[i] <= 0) iDevicePorts[i] = iStartPort + i;
                // IPAddress.Parse throws on a malformed IP, and the catch below reports it like a
                // bind failure.
                IPEndPoint localEndPoint = new IPEndPoint(IPAddress.Parse(sDeviceIPs[i]), iDevicePorts[i] );
                HTTPListen[i] = new HTTPSocket();
                HTTPListen[i].iSocknum = i;
                HTTPListen[i].Connection = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp );
                HTTPListen[i].Connection.Bind(localEndPoint);
                // Backlog of 3 pending connections for this device.
                HTTPListen[i].Connection.Listen(3);
                // The listener is passed as the state so HTTPAccept knows which device (iSocknum)
                // a connection belongs to.
                HTTPListen[i].Connection.BeginAccept(new AsyncCallback(HTTPAccept), HTTPListen[i]);

                if ((iDebug & 0x1) > 0)
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,1,0,0,0,'Successfully created HTTP server on " + sDeviceIPs[i] + ":" + iDevicePorts[i].ToString() + " for device " + (i+1).ToString() + "','')";
                    ph_formula(ref f, 1003);
                }
            }
            catch (Exception e)
            {
                // Returning here skips the remaining devices and the multicast setup; their
                // HTTPListen entries stay null, which PHPI_Close relies on to stop early.
                if ((iDebug & 0x2) == 0) return 1;
                string f = "ph_pitrigger('" + sPHID + "',256,2,0,0,0,'Error initializing HTTP server on " + sDeviceIPs[i] + ":" + iDevicePorts[i].ToString() + " for device " + (i+1).ToString() + "','" + f_fixquotes(e.ToString()) + "')";
                ph_formula(ref f, 1003);
                return 1;
            }
        }

        if ((iDebug & 0x1) > 0)
        {
            string f = "ph_pitrigger('" + sPHID + "',255,2,0,0,0,'Successfully created " + iDeviceCnt.ToString() + " HTTP server(s)','')";
            ph_formula(ref f, 1003);
        }

        // Open the UPNP listener UDP Multicast socket
        try
        {
            // Binding to the SSDP port before joining the group is what lets M-SEARCH multicasts
            // reach this socket.
            IPEndPoint iep = new IPEndPoint(IPAddress.Parse(sUpnpServerIP), 1900 );
            MCastListen.Bind(iep);
            IPAddress ip = IPAddress.Parse("239.255.255.250");
            // IPAddress.Any lets the OS pick the interface for the group membership, independent
            // of sUpnpServerIP.
            MCastListen.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, new MulticastOption(ip, IPAddress.Any));
            StateObject ro = new StateObject();
            ro.workSocket=MCastListen;
            EndPoint tempRemoteEP = new IPEndPoint(IPAddress.Any,0);
            // The StateObject's buffer and StringBuilder carry partial datagrams between
            // ReceiveMCast calls; the remote endpoint filled in here is replaced by the one each
            // callback passes to EndReceiveFrom.
            MCastListen.BeginReceiveFrom(ro.buffer, 0, StateObject.BufferSize, SocketFlags.None, ref tempRemoteEP, new AsyncCallback(ReceiveMCast) ,ro);
        }
        catch (Exception e)
        {
            // Return code 2 separates a multicast failure from the per-device HTTP failure (1);
            // every HTTP listener is already running at this point.
            if ((iDebug & 0x2) == 0) return 2;
            string f = "ph_pitrigger('" + sPHID + "',256,3,0,0,0,'Error initializing UPNP Multicast listener socket on " + sUpnpServerIP + ":1900','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return 2;
        }

        if ((iDebug & 0x1) > 0)
        {
            string f = "ph_pitrigger('" + sPHID + "',255,3,0,0,0,'Successfully created UPNP Multicast listener socket on " + sUpnpServerIP + ":1900','')";
            ph_formula(ref f, 1003);
        }

        // 0 means every device listener and the multicast listener started.
        return 0;

    }   

    /// <summary>
    /// Releases both UDP sockets and then each device listener. Closing a socket with a pending
    /// BeginAccept or BeginReceiveFrom completes that operation, and the callbacks' catch blocks
    /// then fail to re-arm and stop.
    /// </summary>
    public short PHPI_Close()
    {
        // close the UDP sockets
        try 
        {
            // Shutdown throws on an unconnected UDP socket, so Close runs in finally whatever
            // happens.
            MCastListen.Shutdown(SocketShutdown.Both);
        }
        catch (SocketException) { }   // a socket that is not connected cannot be shut down
        finally
        {
            MCastListen.Close();       
            // The fields are nulled after closing, so this method expects to run once per
            // PHPI_InitData.
            MCastListen = null;
        }
        try
        {
            MCastRespond.Shutdown(SocketShutdown.Both);
        }
        catch (SocketException) { }
        finally
        {
            MCastRespond.Close();       
            MCastRespond = null;
        }
        // close the HTTP sockets
        for (int i=0 ; i < iDeviceCnt ; i++)
        {
            // Listeners were created in index order, so the first null marks where PHPI_InitData
            // stopped and no later entry exists.
            if (HTTPListen[i] == null) break;   // InitData stopped at a device it could not listen for
            try 
            {
                HTTPListen[i].Connection.Shutdown(SocketShutdown.Both);
            }
            catch (SocketException) { }
            finally
            {
                HTTPListen[i].Connection.Close();       
                HTTPListen[i].Connection = null;
            }                    
        }
        return 0;
    }

    /// <summary>
    /// Only lCmd 0 is handled. lData1 0 lists every device, and 1..iDeviceCnt gives one device
    /// using a one-based number. iStatus is not checked, so data comes back even while disabled.
    /// </summary>
    public string PHPI_Command(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2)
    {
        StringBuilder sb = new StringBuilder();
        // With new plugins using virtual devices, always return the data even if the Plugin is disabled
        if (lCmd == 0)
        { 
            if (lData1 == 0)
            {
                for (int i=0 ; i < iDeviceCnt ; i++)
                {
                    sb.Append("*Device " + (i+1).ToString() + 
                                "*\r\nDevice Name: " + sDeviceNames[i] + 
                                "\r\nDevice IP: " + (sDeviceIPs[i] == "0.0.0.0" ? localIP.ToString() : sDeviceIPs[i]) + 
                                "\r\nDevice Port: " + iDevicePorts[i].ToString() + 
                                "\r\nDevice Type: " + (iDeviceTypes[i] == 0 ? "Socket" : "Dimmer") +
                                "\r\nDevice UUID: " + sDeviceUUIDs[i] +
                                "\r\nDevice Serial: " + sDeviceSerials[i] +
                                "\r\nDevice On Action Type: " + iDeviceActionOnTypes[i].ToString() + 
                                "\r\nDevice Off Action Type: " + iDeviceActionOffTypes[i].ToString() + 
                                "\r\nDevice Status Action Type: " + iDeviceActionStatusTypes[i].ToString() + 
                                "\r\nDevice On Action: " + sDeviceOnActions[i] +
                                "\r\nDevice Off Action: " + sDeviceOffActions[i] +
                                "\r\nDevice Status Action: " + sDeviceStatusActions[i] +
                                "\r\n\r\n");
                }
                return sb.ToString();
            }
            else if (1 <= lData1 && lData1 <= iDeviceCnt) // getdevice command returns the data for device lData1-1
            {
                // Converts the one-based device number from the caller to the array index.
                int dev = lData1  - 1;
                return  "*Device " + (dev+1).ToString() + 
                        "*\r\nDevice Name: " + sDeviceNames[dev] + 
                        "\r\nDevice IP: " + (sDeviceIPs[dev] == "0.0.0.0" ? localIP.ToString() : sDeviceIPs[dev]) + 
                        "\r\nDevice Port: " + iDevicePorts[dev].ToString() + 
                        "\r\nDevice Type: " + (iDeviceTypes[dev] == 0 ? "Socket" : "Dimmer") +
                        "\r\nDevice UUID: " + sDeviceUUIDs[dev] +
                        "\r\nDevice Serial: " + sDeviceSerials[dev] +
                        "\r\nDevice On Action Type: " + iDeviceActionOnTypes[dev].ToString() + 
                        "\r\nDevice Off Action Type: " + iDeviceActionOffTypes[dev].ToString() + 
                        "\r\nDevice Status Action Type: " + iDeviceActionStatusTypes[dev].ToString() + 
                        "\r\nDevice On Action: " + sDeviceOnActions[dev] +
                        "\r\nDevice Off Action: " + sDeviceOffActions[dev] +
                        "\r\nDevice Status Action: " + sDeviceStatusActions[dev] +
                        "\r\n\r\n";
            }
            else return  "Invalid Device number requested. Valid Device Numbers are from 1 to " + iDeviceCnt.ToString();
        }
        // Any lCmd other than 0 gives this text.
        return "Not Supported";

    }

    public string PHPI_SysCommand(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2)
    {
        // No system commands are handled.
        return "";
    }

    public string PHPI_WebCmd(ref string sAction, short iAuth, ref string sB64Auth, ref string sIP, ref string sParms)
    {
        // Always return web data even if the Plugin is Disabled
        return "<html><head><title>Not Supported</title></head><body><h2>No supported web pages for PowerHome Plugin: " + sPHID + "</h2></body></html>"; 

    }

    // Implement Plugin specific functions below
    // For calling any PowerHome functions from Plugin
    private String ph_formula(ref String sFormula, int lType)
    {
        // Call over to PowerHome using SendMessage to process some kind of formula
        cds.dwData = lType;
        // Fills the shared struct with the formula and its kind (lType), and SendMessage blocks
        // until PowerHome has handled it.
        cds.cbData = sFormula.Length;
        cds.lpData = sFormula;

        // A nonzero result is treated as the address of a COPYDATASTRUCT holding PowerHome's
        // answer and copied into cds. On 0, cds still holds the request, so the formula text
        // itself is returned.
        int pRetPtr = PHConstants.SendMessage(hPwrHome, 74, iIndex, ref cds);
        if (pRetPtr != 0)
        {
            // The Return Value is a pointer, so marshal back to our local variable
            cds =  (PHConstants.COPYDATASTRUCT)Marshal.PtrToStructure(new IntPtr(pRetPtr), typeof(PHConstants.COPYDATASTRUCT));
        }

        // HTTPSend converts this string to an int for GetBinaryState, so a status formula must
        // evaluate to something Convert.ToInt32 accepts.
        return cds.lpData;
    }


    // Replace ' with ~h7E~h27
    string f_fixquotes(string sData)
    {
        // Lets exception text, request bodies and names be placed inside the single-quoted string
        // arguments of the formulas built in this class.
        sData = sData.Replace("'", "~h7E~h27");
        return sData;
    }


    // Receive UPNP data on Multicast terminating in "\r\n\r\n", parse it, and send
    // responses via the MCastRespond socket to the IP:Port from where the request came
    internal void ReceiveMCast(IAsyncResult ar)
    {
        // Callback for each multicast datagram. It accumulates text until a blank-line terminator,
        // answers a matching discovery request, and then re-arms itself on the same StateObject.
        string content = string.Empty;
        string matchST = string.Empty;
        string sLowerContent;
        IPAddress from_ip;
        int from_port;

        EndPoint tempRemoteEP = new IPEndPoint(IPAddress.Any,0);
        StateObject request = (StateObject)ar.AsyncState;
        Socket sock = request.workSocket;
        try
        {
            // EndReceiveFrom fills tempRemoteEP with the sender, which is the address and port the
            // replies go to.
            int bytesRead = sock.EndReceiveFrom(ar, ref tempRemoteEP);

            if (bytesRead > 0)
            {
                // Datagrams accumulate in request.sb, so a request split across reads is rejoined
                // before it is parsed.
                request.sb.Append(Encoding.ASCII.GetString(request.buffer, 0, bytesRead));
                // Text without a terminator stays in sb and is prefixed to the next datagram,
                // whoever sends it.
                content = request.sb.ToString();

                // Terminated if we received: \r\n\r\n or \r\r or \n\n 
                if (content.Contains("\r\n\r\n") || content.Contains("\n\n") || content.Contains("\r\r")) 
                {
                    // Clear StringBuilder for further reads
                    request.sb.Clear();

                    // Any other complete SSDP message, such as NOTIFY, is dropped after sb is
                    // cleared.
                    if (content.Contains("M-SEARCH")) // This is a Device Discovery M-SEARCH command
                    {
                        if ( (iDebug & 0x1) > 0 )
                        {
                            string f = "ph_pitrigger('" + sPHID + "',255,4,0,0,0,'Received UPNP Multicast M-SEARCH request from " + ((IPEndPoint)tempRemoteEP).Address.ToString() + ":" + ((IPEndPoint)tempRemoteEP).Port.ToString() +  "','" + f_fixquotes(content) + "')";
                            ph_formula(ref f, 1003);
                        }
                        // Lower-casing makes the header match case-insensitive, but exactly one
                        // space after the colon is still required: "ST:ssdp:all" does not match.
                        sLowerContent = content.ToLower();
                        for (int i=0 ; i < sSearchTerms.Length ; i++)
                        {
                            // Example: a request carrying "ST: upnp:rootdevice" fails the ssdp:all
                            // test, matches the second term, and that term is echoed back as ST
                            // and in each USN.
                            if (sLowerContent.Contains("st: " + sSearchTerms[i].ToLower()))
                            {
                                matchST = sSearchTerms[i];
                                break;
                            }
                        }
                        // Both a known ST and the ssdp:discover MAN header are needed before
                        // anything is sent.
                        if (matchST != string.Empty && sLowerContent.Contains("man: \"ssdp:discover\""))
                        {
                            if ( (iDebug & 0x1) > 0 )
                            {
                                string f = "ph_pitrigger('" + sPHID + "',255,5,0,0,0,'Matching UPNP ST from " + ((IPEndPoint)tempRemoteEP).Address.ToString() + ":" + ((IPEndPoint)tempRemoteEP).Port.ToString() +  " found','" + matchST + "')";
                                ph_formula(ref f, 1003);
                            }
                            // Get IP and Port from tempRemoteEP to respond to 
                            from_ip = ((IPEndPoint)tempRemoteEP).Address;
                            from_port = ((IPEndPoint)tempRemoteEP).Port;
                            // Runs synchronously on this callback thread, including its 100 ms
                            // pause per device, so the listener is re-armed only after every reply
                            // is sent.
                            RespondToMCast(matchST, from_ip, from_port);
                        }
 
                    }
                }
            }

            // Restart the listener
            sock.BeginReceiveFrom(request.buffer, 0, StateObject.BufferSize, SocketFlags.None, ref tempRemoteEP, new AsyncCallback(ReceiveMCast) , request);
        }
        catch (Exception e)
        {
            // One failed receive does not end discovery: listen again, unless PHPI_Close closed the socket
            try { sock.BeginReceiveFrom(request.buffer, 0, StateObject.BufferSize, SocketFlags.None, ref tempRemoteEP, new AsyncCallback(ReceiveMCast) , request); }
            catch (Exception) { }
            // The re-arm above runs before the iDebug check, so listening continues even when
            // errors are not reported.
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,4,0,0,0,'Error in receiving UPNP Multicast','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }

    }

    // Send response to UPNP Multicast M-Search
    internal void RespondToMCast(string sST, IPAddress sClientAddr, int iPort )
    {
        string data;
        // Replies go to the querier's own source port, not to the multicast group.
        IPEndPoint remoteEndPoint = new IPEndPoint( sClientAddr, iPort );
        // Make unicast to address/port
        try
        {
            // Connect on UDP only sets the default destination for Send; each request re-targets
            // the same socket at its sender.
            MCastRespond.Connect(remoteEndPoint);

            for (int i = 0; i < iDeviceCnt ; i++)
            {
                // If sUpnpDevices is not blank, skip this device if it's not in sUpnpDevices
                if (sUpnpDevices != string.Empty && !sUpnpDevices.Contains("," + (i+1).ToString() + ","))
                {
                    // Devices not listed in upnpdevices keep their HTTP server but are never
                    // advertised.
                    continue;
                }
                    
                string sLocalIP = sDeviceIPs[i] == "0.0.0.0" ? localIP.ToString() : sDeviceIPs[i];

                // LOCATION points the client at this device's own HTTP listener, where HTTPSend
                // serves setup.xml. The USN is built from the same type and serial as the UDN in
                // that file, with the matched ST appended.
                data =  "HTTP/1.1 200 OK\r\n" +
                        "CACHE-CONTROL: max-age=86400\r\n" +
                        "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                        "EXT: \r\n" +
                        "LOCATION: http://" + sLocalIP + ":" + iDevicePorts[i].ToString() + "/setup.xml\r\n" +
                        "OPT: \"http://schemas.upnp.org/upnp/1/0/\"; ns=01\r\n" +
                        "01-NLS: " + sDeviceUUIDs[i] + "\r\n" +
                        "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                        "X-User-Agent: redsonic\r\n" +
                        "ST: " + sST + "\r\n" +
                        "USN: uuid:" + (iDeviceTypes[i] == 0 ? "Socket" : "Dimmer") + "-1_0-" + sDeviceSerials[i] + "::" + sST +
                        "\r\n\r\n";

                // Send returns the number of bytes sent. A count below 1 is reported as an error
                // (iDebug 0x2) and the loop moves on to the next device.
                if ( MCastRespond.Send(Encoding.ASCII.GetBytes(data)) < 1)
                {
                    // Error calling a send
                    if ( (iDebug & 0x2) > 0 )
                    {
                        string f = "ph_pitrigger('" + sPHID + "',256,5,0,0,0,'Error in sending UPNP Unicast M-SEARCH response to " + sClientAddr.ToString() + ":" + iPort.ToString() +  "','')";
                        ph_formula(ref f, 1003);
                    }
                }
                else
                {
                    if ( (iDebug & 0x1) > 0 )
                    {
                        string f = "ph_pitrigger('" + sPHID + "',255,6,0,0,0,'Sent response to M-SEARCH request to " + sClientAddr.ToString() + ":" + iPort.ToString() +  " for device " + (i+1).ToString() + "','" + data + "')";
                        ph_formula(ref f, 1003);
                    }
                }
                // Spaces the per-device replies 100 ms apart; with 4 advertised devices a single
                // M-SEARCH keeps this thread busy for about 400 ms.
                Thread.Sleep(100);
            }
        }
        catch (Exception e)
        {
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,6,0,0,0,'Error in sending UPNP Unicast M-SEARCH response','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }
    }

    // HTTP Request methods and callbacks

    internal void HTTPAccept(IAsyncResult ar)
    {
        // The state is the device's HTTPSocket, so the accepted connection inherits its iSocknum.
        HTTPSocket server=(HTTPSocket)ar.AsyncState;
        try
        {
            Socket handler = server.Connection;
            int iSocknum = server.iSocknum;
            // EndAccept returns a new socket for the client; the listener itself stays open for
            // further connections.
            Socket new_handler = handler.EndAccept(ar);
            IPEndPoint tempRemoteEP = (IPEndPoint)new_handler.RemoteEndPoint;
        
            StateObject so = new StateObject();
            so.workSocket=new_handler;
            so.iSocknum=iSocknum;

            // A fresh StateObject per connection keeps each request's buffer and text separate.
            new_handler.BeginReceive(so.buffer, 0, StateObject.BufferSize, SocketFlags.None, new AsyncCallback(HTTPRead), so);

            // Restart the listener socket
            server.Connection.BeginAccept(new AsyncCallback(HTTPAccept), server);

            // Accept is re-armed before this trace so a slow ph_formula call does not delay the
            // next client.
            if ((iDebug & 0x1) > 0)
            {
                string f = "ph_pitrigger('" + sPHID + "',255,7,0,0,0,'Accepted HTTP incoming request from " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for device " + (iSocknum + 1).ToString() + "','')";
                ph_formula(ref f, 1003);
            }
        }
        catch (Exception e)
        {
            // One failed connection does not stop the device's server: accept again, unless PHPI_Close closed it
            try { server.Connection.BeginAccept(new AsyncCallback(HTTPAccept), server); }
            catch (Exception) { }
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,7,0,0,0,'Error in HTTP Accept routine','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }

    }

    /// <summary>
    /// Reads one HTTP request per connection, re-arming BeginReceive until headers and any declared
    /// body have arrived, then hands the whole text to HTTPSend.
    /// </summary>
    internal void HTTPRead(IAsyncResult ar)
    {
        string content = string.Empty;
        Socket handler = null;

        try
        {
            StateObject request=(StateObject)ar.AsyncState;
            handler = request.workSocket;
            int iSocknum = request.iSocknum;
            IPEndPoint tempRemoteEP = (IPEndPoint)handler.RemoteEndPoint;

            // Zero bytes means the client closed its side; the else branch below closes the
            // socket.
            int bytesRead = handler.EndReceive(ar);

            if (bytesRead > 0) 
            {
                // ASCII decoding gives one char per byte, so string lengths below equal byte
                // counts.
                request.sb.Append(Encoding.ASCII.GetString(request.buffer, 0, bytesRead));
                content = request.sb.ToString();
                
                // The first blank line ends the headers; the body starts 4 characters later.
                int ibodystart = content.IndexOf("\r\n\r\n");

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,8,0,0,0,'Successfully received incoming HTTP data from " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for device " + (iSocknum + 1).ToString() + "','" + f_fixquotes(content) + "')";
                    ph_formula(ref f, 1003);
                }

                // Without a blank line the headers are incomplete, so reading continues.
                if (ibodystart > -1)
                {
                    // See if a Content-Length is specified
                    int ilenstart = content.ToLower().IndexOf("\r\ncontent-length: ");

                    // The search includes the preceding CRLF, so it matches only a header at the
                    // start of a line, and 18 is the length of "\r\ncontent-length: ".
                    if (ilenstart > -1)
                    {
                        int ilenend = content.IndexOf("\r\n", ilenstart + 18);
                        // Example: "...\r\nContent-Length: 42\r\n..." gives ilen 42. A value that
                        // is not a number throws and the catch closes the connection.
                        int ilen = Convert.ToInt32(content.Substring(ilenstart + 18, ilenend - (ilenstart + 18)));
                        // Example: ilen 42 with 30 body characters so far re-arms the read; once
                        // 42 or more are present the request is answered.
                        if (content.Substring(ibodystart + 4).Length >= ilen)
                        {
                            HTTPSend(handler, iSocknum, content);
                        }
                        else // keep reading
                        {
                            handler.BeginReceive(request.buffer, 0, StateObject.BufferSize, SocketFlags.None, new AsyncCallback(HTTPRead), request);
                        }

                    }
                    else // Send the response
                    {
                        // Without Content-Length, the request is complete once the headers end, as
                        // for a GET.
                        HTTPSend(handler, iSocknum, content);
                    }
                }
                else
                {
                    // Keep reading
                    handler.BeginReceive(request.buffer, 0, StateObject.BufferSize, SocketFlags.None, new AsyncCallback(HTTPRead), request);
                }
            }
            else handler.Close();   // closed by the client before a whole request came
        }
        catch (Exception e)
        {
            // A failed read closes the client connection, so no reply is sent.
            if (handler != null) handler.Close();
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,8,0,0,0,'Error in HTTP Read routine','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }

    }

    /// <summary>
    /// Picks the reply from the request text: the three description files, SetBinaryState,
    /// GetBinaryState, or an empty 404. Every reply carries CONNECTION: close, and HTTPSendCB
    /// closes the socket after the send.
    /// </summary>
    internal void HTTPSend(Socket handler, int socknum, string data)
    {
        // Read before the try so the traces can name the peer; handler.RemoteEndPoint throws on a
        // socket that is no longer connected.
        IPEndPoint tempRemoteEP = (IPEndPoint)handler.RemoteEndPoint;
        string sFormula = string.Empty;
        string sPiTrigger = string.Empty;

        try
        {
            // Determine what HTTP to send back - parse stuff out of the Headers and/or Body depending on the request
            if (data.ToLower().StartsWith("get /setup.xml "))
            {
                // The trailing space in the matched prefix means only an exact "/setup.xml" path
                // (any case) is served; query strings fall through to the 404 branch.
                string xml = BuildSetupXMLReturn(socknum);
                // CONTENT-LENGTH uses the string length, which equals the byte count because the
                // whole reply is ASCII-encoded.
                byte[] byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 200 OK\r\n" +
                    "CONTENT-LENGTH: " + xml.Length.ToString() + "\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "LAST-MODIFIED: Sat, 01 Jan 2000 04:15:45 GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n" +
                    xml
                );

                 // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,9,0,0,0,'Sent HTTP response to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for Setup.XML request for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + f_fixquotes(Encoding.ASCII.GetString(byData)) + "')";
                    ph_formula(ref f, 1003);
                }

            }
            else if (data.ToLower().StartsWith("get /metainfoservice.xml "))
            {
                // Served at the SCPDURL that setup.xml lists for the metainfo service.
                string xml = BuildMetaInfoXMLReturn(socknum);
                byte[] byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 200 OK\r\n" +
                    "CONTENT-LENGTH: " + xml.Length.ToString() + "\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "LAST-MODIFIED: Sat, 01 Jan 2000 04:15:45 GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n" +
                    xml
                );

                 // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,14,0,0,0,'Sent HTTP response to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for MetaInfoService.XML request for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + Encoding.ASCII.GetString(byData) + "')";
                    ph_formula(ref f, 1003);
                }

            }
            else if (data.ToLower().StartsWith("get /eventservice.xml "))
            {
                // Served at the SCPDURL that setup.xml lists for the basicevent service.
                string xml = BuildEventServiceXMLReturn(socknum);
                byte[] byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 200 OK\r\n" +
                    "CONTENT-LENGTH: " + xml.Length.ToString() + "\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "LAST-MODIFIED: Sat, 01 Jan 2000 04:15:45 GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n" +
                    xml
                );

                 // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,15,0,0,0,'Sent HTTP response to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for EventService.XML request for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + Encoding.ASCII.GetString(byData) + "')";
                    ph_formula(ref f, 1003);
                }

            }
            else if (data.ToLower().Contains("/upnp/control/basicevent1") && data.ToLower().Contains("setbinarystate") && data.ToLower().Contains("<binarystate>"))
            {
                // Reached only when the body names the control URL, the SetBinaryState action and
                // a BinaryState element; Set is tested before Get.
                byte[] byData;
                int istart = data.ToLower().IndexOf("<binarystate>");
                // 13 is the length of "<binarystate>", so the search for the closing tag starts
                // right after the value.
                int iend = data.ToLower().IndexOf("</binarystate>", istart + 13);

                // Example: "<BinaryState>1</BinaryState>" gives 1. Any nonzero value is treated as
                // on, and a non-numeric value throws into the catch, which closes the connection.
                int iBinaryState = Convert.ToInt32(data.Substring(istart + 13, iend - istart - 13));

                // set the action based on the type for the status as well as setting the PiTrigger and building the XML response
                if (iBinaryState == 0)
                {
                    // Set powerhome action for off
                    // Handle the PiTrigger if requested first
                    if ( (iDeviceActionOffTypes[socknum] & 0x01) > 0)
                    {
                        // For off, the trigger arguments are (device number, 2, device number, 2,
                        // 0); the on branch below uses 1, 1 and 1.
                        sPiTrigger = "ph_pitrigger('" + sPHID + "'," + (socknum + 1).ToString() + ",2," + (socknum + 1) + ",2,0,'" + f_fixquotes(sDeviceNames[socknum]) + "','" + f_fixquotes(data) + "')";
                    }
                    // Clears bit 0x01 to get the action kind: example, type 9 - 1 = 8 wraps the
                    // text in ph_formula. Kinds other than 2, 4, 6 or 8 leave sFormula empty.
                    switch (iDeviceActionOffTypes[socknum] - (iDeviceActionOffTypes[socknum] & 0x01))
                    {
                        case 0x02:
                            sFormula = "ph_devicecontrol('" + sDeviceOffActions[socknum] + "')";
                            break;
                        case 0x04:
                            sFormula = "ph_macro('" + sDeviceOffActions[socknum] + "')";
                            break;
                        case 0x06:
                            sFormula = "ph_formulabtn('" + sDeviceOffActions[socknum] + "')";
                            break;
                        case 0x08:
                            // Only this kind escapes quotes in the action text, because the text
                            // is itself a formula placed inside a string literal.
                            sFormula = "ph_zero(ph_formula('" + f_fixquotes(sDeviceOffActions[socknum]) + "'))";
                            break;
                    }
                }
                else
                {
                    // Set powerhome action for on
                    // Handle the PiTrigger if requested first
                    if ( (iDeviceActionOnTypes[socknum] & 0x01) > 0)
                    {
                        // The on trigger passes the device number, 1 for on, and the device name,
                        // with the raw request as the last argument.
                        sPiTrigger = "ph_pitrigger('" + sPHID + "'," + (socknum + 1).ToString() + ",1," + (socknum + 1) + ",1,1,'" + f_fixquotes(sDeviceNames[socknum]) + "','" + f_fixquotes(data) + "')";
                    }
                    // Same decoding as the off branch, applied to the on-action type and text.
                    switch (iDeviceActionOnTypes[socknum] - (iDeviceActionOnTypes[socknum] & 0x01))
                    {
                        case 0x02:
                            sFormula= "ph_devicecontrol('" + sDeviceOnActions[socknum] + "')";
                            break;
                        case 0x04:
                            sFormula = "ph_macro('" + sDeviceOnActions[socknum] + "')";
                            break;
                        case 0x06:
                            sFormula = "ph_formulabtn('" + sDeviceOnActions[socknum] + "')";
                            break;
                        case 0x08:
                            sFormula = "ph_zero(ph_formula('" + f_fixquotes(sDeviceOnActions[socknum]) + "'))";
                            break;
                    }
                }
                // Action and trigger are joined with " + " into one PowerHome expression, so a
                // single call runs both; either side may be empty.
                string sBoth = sFormula + ((sFormula != string.Empty && sPiTrigger != string.Empty) ? " + " : "") + sPiTrigger;
                // Execute the PowerHome formula / Macro / Function Button / PiTrigger
                if (sBoth != string.Empty) ph_formula (ref sBoth, 1001);

                // Build XML Response
                string xml = BuildGetBinaryStateXMLReturn(socknum, iBinaryState == 0 ? 0 : 1, 0);
                byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 200 OK\r\n" +
                    "CONTENT-LENGTH: " + xml.Length.ToString() + "\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "LAST-MODIFIED: Sat, 01 Jan 2000 04:15:45 GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n" +
                    xml
                );

                // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,10,0,0,0,'Sent HTTP response to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for SetBinaryState for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + Encoding.ASCII.GetString(byData) + "')";
                    ph_formula(ref f, 1003);
                }
            }
            else if (data.ToLower().Contains("/upnp/control/basicevent1") && data.ToLower().Contains("getbinarystate") && data.ToLower().Contains("<binarystate>"))
            {
                // Works out the state to report: from a PowerHome status call when one is
                // configured, otherwise from the last Set.
                byte[] byData;
                string sCheckStatus = string.Empty;
                int iBinaryState = 0;
                if ( (iDeviceActionStatusTypes[socknum] & 0x01) > 0)
                {
                    // Wrapped in ph_zero before being added to the status expression with " + ".
                    sPiTrigger = "ph_zero(ph_pitrigger('" + sPHID + "'," + (socknum + 1).ToString() + ",3," + (socknum + 1) + ",3,0,'" + f_fixquotes(sDeviceNames[socknum]) + "','" + f_fixquotes(data) + "'))";
                }
                // Same bit decoding as the actions: 2 reads a device's state, 4 a macro's return
                // value, 6 a function button, 8 a formula.
                switch (iDeviceActionStatusTypes[socknum] - (iDeviceActionStatusTypes[socknum] & 0x01))
                {
                    case 0x02:
                        // The extra "+" gives a status action of the form "TYPE+ADDRESS" the
                        // second separator the parsing below needs.
                        sCheckStatus = sDeviceStatusActions[socknum] + "+";
                        // if it's not specified, then try to use the On or Off Action device control format
                        if (sDeviceStatusActions[socknum] == string.Empty)
                        {
                            sCheckStatus = string.Empty;
                            // Falls back only when the on (or, failing that, the off) type is
                            // exactly device control, with or without a trigger. That action text
                            // is used without an added "+", so it must hold at least two.
                            if (iDeviceActionOnTypes[socknum] == 0x02 || iDeviceActionOnTypes[socknum] == 0x03)
                            {
                                sCheckStatus = sDeviceOnActions[socknum];
                            }
                            else if (iDeviceActionOffTypes[socknum] == 0x02 || iDeviceActionOffTypes[socknum] == 0x03)
                            {
                                sCheckStatus = sDeviceOffActions[socknum];
                            }
                        }
                        // only check the device status if we have something to parse the address fields from
                        if (sCheckStatus != string.Empty)
                        {
                            int mode;
                            // Example: "X10+A1+ON" splits into devtype "X10" and devaddr "A1",
                            // giving mode 0. Text without the needed "+" makes Substring throw,
                            // and the catch closes the connection.
                            int inpos = sCheckStatus.IndexOf("+");
                            string devtype = sCheckStatus.Substring(0,inpos).ToUpper();
                            sCheckStatus = sCheckStatus.Substring(inpos + 1);
                            inpos = sCheckStatus.IndexOf("+");
                            string devaddr = sCheckStatus.Substring(0,inpos).ToUpper();

                            switch(devtype)
                            {
                                case "X10":
                                    mode = 0;
                                    break;
                                case "DO":
                                    mode = 1;
                                    break;
                                case "AO":
                                    mode = 2;
                                    break;
                                case "INSTEON":
                                    mode = 3;
                                    break;
                                case "INSTEONGROUP":
                                    mode = 4;
                                    break;
                                case "UPB":
                                    mode = 5;
                                    break;
                                case "UPBLINK":
                                    mode = 6;
                                    break;
                                case "ZWAVE":
                                    mode = 7;
                                    break;
                                default:
                                    mode = -1;
                                    break;
                             }

                            // Unknown device types (mode -1) produce no status formula, so the
                            // reply falls back to the stored state.
                            if (0 <= mode && mode <= 7)
                            {
                                // Example result: integer(ph_getdevicestat(0,'A1',1,0)).
                                sFormula = "integer(ph_getdevicestat(" + mode + ",'" + devaddr + "',1,0))";
                            }

                        }
                        break;
                    case 0x04:
                        // The macro's return value becomes the status.
                        sFormula = "integer(ph_macroparmret('" + sDeviceStatusActions[socknum] + "',0,0,0,0,0))";
                        break;
                    case 0x06:
                        sFormula = "ph_formulabtn_n('" + sDeviceStatusActions[socknum] + "')";
                        break;
                    case 0x08:
                        sFormula = "integer(ph_formula('" + f_fixquotes(sDeviceStatusActions[socknum]) + "'))";
                        break;
                }
                // Status and trigger formulas become one expression, so its single result is the
                // number converted below.
                string sBoth = sFormula + ((sFormula != string.Empty && sPiTrigger != string.Empty) ? " + " : "") + sPiTrigger;
                // Execute the PowerHome formula / Macro / Function Button / PiTrigger to obtain the status values returned
                if (sBoth != string.Empty) iBinaryState = System.Convert.ToInt32(ph_formula (ref sBoth, 1001));
                // A trigger alone yields no status, so the stored state from the last Set is used.
                if (sFormula == string.Empty) iBinaryState = iDeviceStatusVal[socknum];
                // Any nonzero value is reported as on (1).
                if (iBinaryState != 0) iBinaryState = 1;

                // Build XML Response
                string xml = BuildGetBinaryStateXMLReturn(socknum, iBinaryState, 1);
                byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 200 OK\r\n" +
                    "CONTENT-LENGTH: " + xml.Length.ToString() + "\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "LAST-MODIFIED: Sat, 01 Jan 2000 04:15:45 GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n" +
                    xml
                );

                // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,11,0,0,0,'Sent HTTP response for GetBinaryState request to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + Encoding.ASCII.GetString(byData) + "')";
                    ph_formula(ref f, 1003);
                }
            }
            else
            {
                // Any other request gets an empty reply with status code 404.
                byte[] byData = Encoding.ASCII.GetBytes( 
                    "HTTP/1.1 404 OK\r\n" +
                    "CONTENT-LENGTH: 0\r\n" +
                    "CONTENT-TYPE: text/xml\r\n" +
                    "DATE: " + DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss") + " GMT\r\n" +
                    "SERVER: Unspecified, UPnP/1.0, Unspecified\r\n" +
                    "X-User-Agent: redsonic\r\n" +
                    "CONNECTION: close\r\n\r\n");
                 // Begin sending the data to the remote device.
                handler.BeginSend(byData, 0, byData.Length, SocketFlags.None, new AsyncCallback(HTTPSendCB), handler);

                if ( (iDebug & 0x1) > 0 )
                {
                    string f = "ph_pitrigger('" + sPHID + "',255,12,0,0,0,'Sent HTTP response to " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " for unknown request for device " + (socknum+1).ToString() + "\r\nRequest: "  + f_fixquotes(data) + "','" + Encoding.ASCII.GetString(byData) + "')";
                    ph_formula(ref f, 1003);
                }
            }
        }
        catch (Exception e)
        {
            // Closes the connection on any failure while building or sending the reply, so the
            // client receives nothing.
            handler.Close();   // a request that cannot be answered gets no answer, and its connection is closed
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,9,0,0,0,'Error in HTTP Send routine','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }

    }

    /// <summary>
    /// Completes an asynchronous reply and then always shuts down and closes the client socket, so
    /// each connection serves exactly one request.
    /// </summary>
    internal void HTTPSendCB(IAsyncResult ar)
    {
        Socket handler = null;

        try
        {
            // Retrieve the socket from the state object.
            handler = (Socket) ar.AsyncState;
            // Read before EndSend so the trace can name the peer. If this throws, the finally
            // block still closes the socket.
            IPEndPoint tempRemoteEP = (IPEndPoint)handler.RemoteEndPoint;

            // Complete sending the data to the remote device.
            handler.EndSend(ar);

            if ( (iDebug & 0x1) > 0 )
            {
                string f = "ph_pitrigger('" + sPHID + "',255,13,0,0,0,'Successfully completed HTTP response for " + tempRemoteEP.Address.ToString() + ":" + tempRemoteEP.Port.ToString() +  " and closed handler socket','')";
                ph_formula(ref f, 1003);
            }
        }
        catch (Exception e)
        {
            if ((iDebug & 0x2) == 0) return;
            string f = "ph_pitrigger('" + sPHID + "',256,10,0,0,0,'Error in HTTP Send callback routine','" + f_fixquotes(e.ToString()) + "')";
            ph_formula(ref f, 1003);
            return;
        }
        finally
        {
            try
            {
                // Shutdown flushes the connection before Close; its failure is ignored so Close
                // always runs.
                handler.Shutdown(SocketShutdown.Both);
            }
            catch (SocketException) { }   // a connection the peer has reset cannot be shut down
            handler.Close();
        }

    }

    // Build response for Setup.xml
    private string BuildSetupXMLReturn(int socknum)
    {
        // Device description served as setup.xml. deviceType, model and UDN follow iDeviceTypes,
        // and the UDN repeats the uuid:type-1_0-serial form used in the SSDP USN. The two service
        // entries point back to paths HTTPSend answers.
        string data;
        // Each setup.xml must have the following regardless whether it's a dimmer or not:
        // <deviceType>urn:Belkin:device:controllee:1</deviceType>  or <deviceType>urn:Belkin:device:dimmer:1</deviceType>
        // <friendlyName><ProductName></friendlyName>
        // <manufacturer>Belkin International Inc.</manufacturer>
        // <modelDescription>Belkin Plugin Socket 1.0</modelDescription>  OR <modelDescription>Belkin Plugin Dimmer 1.0</modelDescription>  
        // <modelName>Socket</modelName>  OR <modelName>Dimmer</modelName> 
        // <modelNumber>1.0</modelNumber>
        // <serialNumber></serialNumber>
        // <UDN>uuid:Socket-1_0-<serial></UDN> OR <UDN>uuid:Dimmer-1_0-<serial></UDN> (<serial> must be the serial number)
        // In the services list look for:
        //   serviceType = urn:Belkin:service:basicevent:1
        data = "<?xml version=\"1.0\"?>\r\n<root>" + 
                "\r\n<specVersion><major>1</major><minor>0</minor></specVersion>" +
                "\r\n<device>" +
                "\r\n<deviceType>urn:Belkin:device:" + (iDeviceTypes[socknum] == 0 ? "controllee" : "dimmer") + ":1</deviceType>" +
                "\r\n<friendlyName>" + sDeviceNames[socknum] + "</friendlyName>" +
                "\r\n<manufacturer>Belkin International Inc.</manufacturer>" +
                "\r\n<modelDescription>Belkin Plugin " + (iDeviceTypes[socknum] == 0 ? "Socket" : "Dimmer") + " 1.0</modelDescription>" +
                "\r\n<modelName>" + (iDeviceTypes[socknum] == 0 ? "Socket" : "Dimmer") + "</modelName>" +
                "\r\n<modelNumber>1.0</modelNumber>" +
                "\r\n<serialNumber>" + sDeviceSerials[socknum] + "</serialNumber>" +
                "\r\n<UDN>uuid:" + (iDeviceTypes[socknum] == 0 ? "Socket" : "Dimmer") + "-1_0-" + sDeviceSerials[socknum] + "</UDN>" +
                "\r\n<serviceList>" +
                "\r\n<service>" +
                "\r\n<serviceType>urn:Belkin:service:basicevent:1</serviceType>" +
                "\r\n<serviceId>urn:Belkin:serviceId:basicevent1</serviceId>" +
                "\r\n<controlURL>/upnp/control/basicevent1</controlURL>" +
                "\r\n<eventSubURL>/upnp/event/basicevent1</eventSubURL>" +
                "\r\n<SCPDURL>/eventservice.xml</SCPDURL>" +
                "\r\n</service>" +
                "\r\n<service>" +
                "\r\n<serviceType>urn:Belkin:service:metainfo:1</serviceType>" +
                "\r\n<serviceId>urn:Belkin:serviceId:metainfo1</serviceId>" +
                "\r\n<controlURL>/upnp/control/metainfo1</controlURL>" +
                "\r\n<eventSubURL>/upnp/event/metainfo1</eventSubURL>" +
                "\r\n<SCPDURL>/metainfoservice.xml</SCPDURL>" +
                "\r\n</service>" +
                "\r\n</serviceList>" +
                "\r\n</device>" +
                "\r\n</root>\r\n";
        return data;

    }

    // Build response for MetaInfoService.xml
    private string BuildMetaInfoXMLReturn(int socknum)
    {
        // Fixed service description for the metainfo service; socknum does not change its content.
        string data;
        // For basic web site retrieval info, the following is sent back.
        //              <GetMetaInfo xmlns:u="urn:Belkin:service:metainfo:1"><ReplayID>2</ReplayID></GetMetaInfo>
        data = "<scpd xmlns=\"urn:Belkin:service-1-0\">" +
            "\r\n<specVersion>" +
            "\r\n<major>1</major>" +
            "\r\n<minor>0</minor>" +
            "\r\n</specVersion>" +
            "\r\n<actionList>" +
            "\r\n<action>" +
            "\r\n<name>GetMetaInfo</name>" +
            "\r\n<argumentList>" +
            "\r\n<retval />" +
            "\r\n<name>GetMetaInfo</name>" +
            "\r\n<relatedStateVariable>MetaInfo</relatedStateVariable>" +
            "\r\n<direction>in</direction>" +
            "\r\n</argumentList>" +
            "\r\n</action>" +
            "\r\n</actionList>" +
            "\r\n<serviceStateTable>" +
            "\r\n<stateVariable sendEvents=\"yes\">" +
            "\r\n<name>MetaInfo</name>" +
            "\r\n<dataType>string</dataType>" +
            "\r\n<defaultValue>0</defaultValue>" +
            "\r\n</stateVariable>" +
            "\r\n</serviceStateTable>" +
            "\r\n</scpd>\r\n";

        return data;

    }


    // Build response for eventservice.xml
    private string BuildEventServiceXMLReturn(int socknum)
    {
        // Fixed service description listing SetBinaryState and GetBinaryState, which HTTPSend
        // handles on the basicevent1 control URL.
        string data;
        data =
        "<scpd xmlns=\"urn:Belkin:service-1-0\">" +
        "\r\n<actionList>" +
        "\r\n<action>" +
        "\r\n<name>SetBinaryState</name>" +
        "\r\n<argumentList>" +
        "\r\n<argument>" +
        "\r\n<retval/>" +
        "\r\n<name>BinaryState</name>" +
        "\r\n<relatedStateVariable>BinaryState</relatedStateVariable>" +
        "\r\n<direction>in</direction>" +
        "\r\n</argument>" +
        "\r\n</argumentList>" +
        "\r\n</action>" +
        "\r\n<action>" +
        "\r\n<name>GetBinaryState</name>" +
        "\r\n<argumentList>" +
        "\r\n<argument>" +
        "\r\n<retval/>" +
        "\r\n<name>BinaryState</name>" +
        "\r\n<relatedStateVariable>BinaryState</relatedStateVariable>" +
        "\r\n<direction>out</direction>" +
        "\r\n</argument>" +
        "\r\n</argumentList>" +
        "\r\n</action>" +
        "\r\n</actionList>" +
        "\r\n<serviceStateTable>" +
        "\r\n<stateVariable sendEvents=\"yes\">" +
        "\r\n<name>BinaryState</name>" +
        "\r\n<dataType>Boolean</dataType>" +
        "\r\n<defaultValue>0</defaultValue>" +
        "\r\n</stateVariable>" +
        "\r\n<stateVariable sendEvents=\"yes\">" +
        "\r\n<name>level</name>" +
        "\r\n<dataType>string</dataType>" +
        "\r\n<defaultValue>0</defaultValue>" +
        "\r\n</stateVariable>" +
        "\r\n</serviceStateTable>" +
        "\r\n</scpd>";
        return data;

    }


    // Build response for GetBinaryState or SetBinaryState
    private string BuildGetBinaryStateXMLReturn(int socknum, int status, int type)
    {
        // type 0 means it's a Set so first record it as a local value for future calls to Get
        // type 1 means it's a Get so return it depending if there's a formula set to check its status, etc.  Otherwise, return the locally stored value
        if (type == 0)
        {
            // A Set records the state and its time, and the same value is echoed in the reply.
            iDeviceStatusVal[socknum] = status;
            dtDeviceSetTS[socknum] = DateTime.Now;
        }
        else
        {
            // Example: a Set at 10:00:00 and a Get at 10:00:02 returns the stored state even if
            // the status formula gave something else; at 10:00:04 the formula's value is used and
            // stored.
            if ((DateTime.Now - dtDeviceSetTS[socknum]).TotalSeconds < 3)
            {
                // We just set the state so don't bother to ask the appropriate formula, etc for what it is so return what we had
                status = iDeviceStatusVal[socknum];
            }
            else
            {
                // A Get older than 3 seconds updates the stored state, so later fallbacks (no
                // status formula) repeat it.
                iDeviceStatusVal[socknum] = status;
            }
        }
        // The SOAP envelope is named GetBinaryStateResponse for both Set and Get replies. Dimmers
        // also get fixed brightness and fader elements.
        return "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\" s:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\"><s:Body><u:GetBinaryStateResponse xmlns:u=\"urn:Belkin:service:basicevent:1\"><BinaryState>" + status.ToString() + "</BinaryState>" + (iDeviceTypes[socknum] == 0 ? "" : "<brightness>0</brightness><fader>300:-1:1:0:50</fader>") + "</u:GetBinaryStateResponse></s:Body></s:Envelope>";
    }

    /// <summary>
    /// Returns the MD5 of the ASCII bytes as 32 uppercase hex characters; PHPI_InitData uses the
    /// first 10 for the serial.
    /// </summary>
    private string CalculateMD5Hash(string input)
    {
        // step 1, calculate MD5 hash from input
        System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create();
        // ASCII turns any non-ASCII character in a name into '?', so names differing only in such
        // characters hash the same.
        byte[] inputBytes = System.Text.Encoding.ASCII.GetBytes(input);
        byte[] hash = md5.ComputeHash(inputBytes);

        // step 2, convert byte array to hex string
        StringBuilder sb = new StringBuilder();
        for (int i = 0; i < hash.Length; i++)
        {
            // "X2" gives two uppercase hex digits per byte, keeping leading zeros so the character
            // positions used for the serial are fixed.
            sb.Append(hash[i].ToString("X2"));
        }
        return sb.ToString();
    }
    
}
}
