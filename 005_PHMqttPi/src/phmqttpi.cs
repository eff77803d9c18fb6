using uPLibrary.Networking.M2Mqtt.Messages;

#region Using Statements
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using uPLibrary.Networking.M2Mqtt;
using System.Security.Cryptography;
#endregion

namespace PH_MqttPi
{
    public class phmqttpi : IPHMqttPi
    {
        #region Global Variables
        private int hPwrHome;
        private Int16 iIndex;
        private string sPHID;
        private Int16 iStatus;
        private PHConstants.COPYDATASTRUCT cds;
        private string sINIPath;

        private string sHost;
        private int iPort;
        private int iSecure;
        private string sCAcert;
        private string sClientCert;
        private int iSSLProtocol;
        private string sClientID;
        private string sUserID;
        private string sPassword;
        private int iWillFlag;
        private string sWillTopic;
        private int iWillQOS;
        private int iWillRetain;
        private string sWillMessage;
        private int iCleanSession;
        private int iKeepAlivePeriod;
        private string sPubPrefix;
        private string sSubPrefix;
        private int iSubCnt;
        private int iOptions;

        private List<String> lsTopics = new List<String>();
        private List<Byte> liQOSs = new List<Byte>();
        private List<int> liActionTypes = new List<int>();
        private List<String> lsActions = new List<String>();

        private IPAddress localIP;

        MqttClient mqclient;

        #endregion

        /// <summary>
        /// Initializes this PowerHome Plugin
        /// </summary>
        /// <param name="hPH">Handle of PowerHome.dll window.</param>
        /// <param name="iI">Index assigned to this plugin. Used for communication with the PowerHome.dll window.</param>
        /// <param name="sID">PowerHome ID of this plugin.</param>
        /// <returns></returns>
        public Int16 PHPI_Init(int hPH,
                               Int16 iI,
                               ref string sID)
        {
            // Transfer parameters to global variables
            hPwrHome = hPH;
            iIndex = iI;
            sPHID = sID;

            iStatus = 0;

            // Look for connected network interface and get assigned IP address
            try
            {
                // Connecting a UDP socket sends no packet; it only makes the OS pick the outgoing
                // interface, so LocalEndPoint gives the address that is routed outward.
                using (Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP))
                {
                    socket.Connect(Environment.GetEnvironmentVariable("PH_PROBE_IP") ?? "8.8.8.8", 65530);
                    IPEndPoint endPoint = socket.LocalEndPoint as IPEndPoint;
                    localIP = endPoint.Address; 
                }
            }
            //If not found, create debug entry
            catch (Exception ex)
            {
                // iOptions is still 0 at this point because settings load later in PHPI_InitData,
                // so this error trigger never fires.
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,1,0,0,0,'Error determining local network IP','" + f_fixquotes(ex.ToString()) + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1;
            }

            return 0;
        }

        /// <summary>
        /// Returns the version of the PowerHome plugin SDK
        /// </summary>
        /// <returns></returns>
        public double PHPI_SDKVersion()
        {
            return 1.2;
        }



        /// <summary>
        /// Returns the version of this PowerHome plugin
        /// </summary>
        /// <returns></returns>
        public string PHPI_GetPIVersion()
        {
            return "1.0";
        }


        /// <summary>
        /// Returns current configuration settings of this PowerHome plugin
        /// </summary>
        /// <returns></returns>
        public string PHPI_GetPIInfo()
        {
            string sInfo = "PowerHome MQTT Plugin";
            sInfo = sInfo + "\r\nHost: " + sHost
                        + "\r\nPort: " + iPort.ToString()
                        + "\r\nSecure: " + iSecure.ToString()
                        + "\r\nCA Cert: " + sCAcert
                        + "\r\nClient Cert: " + sClientCert
                        + "\r\nSSL Protocol: " + iSSLProtocol.ToString()
                        + "\r\nClient ID: " + sClientID
                        + "\r\nUserID: " + sUserID
                        + "\r\nWill Flag: " + iWillFlag.ToString()
                        + "\r\nWill Topic: " + sWillTopic
                        + "\r\nWill QOS: " + iWillQOS.ToString()
                        + "\r\nWill Retain: " + iWillRetain.ToString()
                        + "\r\nWill Message: " + sWillMessage
                        + "\r\nClean Session: " + iCleanSession.ToString()
                        + "\r\nKeep Alive Period: " + iKeepAlivePeriod.ToString()
                        + "\r\nPublish Prefix: " + sPubPrefix
                        + "\r\nSubscribe Prefix: " + sSubPrefix
                        + "\r\nSubscribe Count: " + iSubCnt.ToString()
                        + "\r\nOptions: " + iOptions.ToString();


            return sInfo;
        }

        /// <summary>
        /// Enables/starts this PowerHome plugin
        /// </summary>
        /// <returns></returns>
        public Int16 PHPI_Enable()
        {
            int iStat = 0;

            //Connect
            try
            {
                // Credentials are sent only when both user id and password are set. The will is
                // used only when the flag, topic and message are all set, and retain is applied
                // only together with it.
                iStat = mqclient.Connect(sClientID,
                                          sUserID == string.Empty || sPassword == string.Empty ? null : sUserID,
                                          (sUserID == string.Empty || sPassword == string.Empty ? null : sPassword),
                                          (sWillTopic == string.Empty || sWillMessage == string.Empty || iWillFlag == 0 ? false : (iWillRetain == 0 ? false : true)),
                                          Convert.ToByte(iWillQOS),
                                          (sWillTopic == string.Empty || sWillMessage == string.Empty || iWillFlag == 0 ? false : true),
                                          (sWillTopic == string.Empty || sWillMessage == string.Empty || iWillFlag == 0 ? null : sWillTopic),
                                          (sWillTopic == string.Empty || sWillMessage == string.Empty || iWillFlag == 0 ? null : sWillMessage),
                                          (iCleanSession == 0 ? false : true),
                                          (UInt16)iKeepAlivePeriod);
                // A nonzero broker return code is passed back as the status, and the plugin stays
                // stopped.
                if (iStat != 0)
                {
                    return (Int16)iStat;
                }
            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,4,0,0,0,'Error connecting to MQTT client','"
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1000;
            }

            //Subscribe to the topics
            iStat = SubscribeTopics(0);
            // iStatus turns running only after the connection and the subscribe both succeed; a
            // failed subscribe disconnects again, so the client is not left connected while stopped.
            if (iStat == 0) { iStatus = 1; } else { mqclient.Disconnect(); }

            return (Int16)iStat;
        }

        /// <summary>
        /// Disable/stops this PowerHome plugin
        /// </summary>
        /// <returns></returns>
        public Int16 PHPI_Disable()
        {
            int i;

            // When stopped, nothing is unsubscribed or disconnected; a failed enable has already
            // disconnected.
            if (iStatus == 0) { return 0; }

            //Unsubscribe to the topics
            i = UnsubscribeTopics(0);
            // A failed unsubscribe ends the call before the disconnect, and the plugin still reads
            // as running.
            if (i != 0) { return (Int16)i; }

            //Disconnect
            try
            {
                mqclient.Disconnect();
            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,5,0,0,0,'Error disconnecting from MQTT client','" 
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1000;
            }


            iStatus = 0;
            return 0;
        }

        /// <summary>
        /// Returns the running/enabled status of this PowerHome plugin (0=Stopped,1=Running) 
        /// </summary>
        /// <returns></returns>
        public Int16 PHPI_Status()
        {
            return iStatus;
        }



        /// <summary>
        ///  Initializes internal variables and loads plugin settings
        /// </summary>
        /// <param name="sData">Settings for this plugin</param>
        /// <returns></returns>
        public Int16 PHPI_InitData(ref string sData)
        {
            int MAX_BUFFER = 256;
            StringBuilder sTemp = new StringBuilder(MAX_BUFFER);
            string sDefault = string.Empty;
            string sEntry = string.Empty;
            string sTopic;
            string sAction;
            int iQOS;
            int i;
            int iActionType;
            int iMatchStart = 0;
            int iMatchLength = 0;
            MqttSslProtocols sslp;

            X509Certificate caCert = null;
            X509Certificate clientCert = null;

            //Load the configuration variables for this plugin
            sINIPath = sData.Trim();

            try
            {
                //Setup section
                sHost = ((PHConstants.GetPrivateProfileString("setup", "host", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                // An empty host falls back to the local address found in PHPI_Init, which throws
                // if that lookup failed.
                sHost = (string.IsNullOrWhiteSpace(sHost) ? localIP.ToString() : sHost);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "port", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iPort = (string.IsNullOrWhiteSpace(sEntry) ? 1883 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "secure", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iSecure = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "cacert", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sCAcert = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry); 

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "clientcert", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sClientCert = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "sslprotocol", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iSSLProtocol = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "clientid", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                // Without a configured client id a new GUID is used, so every load presents a
                // different client to the broker.
                sClientID = (string.IsNullOrWhiteSpace(sEntry) ? Guid.NewGuid().ToString() : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "userid", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sUserID = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "password", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sPassword = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "willflag", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iWillFlag = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "publishprefix", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sPubPrefix = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "willtopic", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                // A leading $ skips the publish prefix, which is read just above.
                sWillTopic = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : (sEntry.Substring(0, 1) == "$") ? sEntry.Substring(1) : sPubPrefix + sEntry);
                // A will topic holding + or # is blanked out, and a blank will topic turns the
                // whole will off when connecting.
                sWillTopic = (string.IsNullOrWhiteSpace(sWillTopic) || RegExSnap(@"^([\$]?[^#\+]+)$", "true", sWillTopic, 1, 1, 0, ref iMatchStart, ref iMatchLength) != "true" ? string.Empty : sWillTopic);


                sEntry = ((PHConstants.GetPrivateProfileString("setup", "willqos", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iWillQOS = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));
                // An out-of-range QoS quietly falls back to 0 instead of failing.
                iWillQOS = (iWillQOS < 0 || iWillQOS > 2 ? 0 : iWillQOS);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "willretain", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iWillRetain = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "willmessage", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sWillMessage = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "cleansession", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iCleanSession = (string.IsNullOrWhiteSpace(sEntry) ? 1 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "keepaliveperiod", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iKeepAlivePeriod = (string.IsNullOrWhiteSpace(sEntry) ? 60 : Convert.ToInt32(sEntry));
                // Values outside the UInt16 range fall back to 60, which keeps the cast in
                // PHPI_Enable from wrapping.
                iKeepAlivePeriod = (iKeepAlivePeriod < 0 || iKeepAlivePeriod > 65535 ? 60 : iKeepAlivePeriod);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "subscribeprefix", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                sSubPrefix = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "subscribecount", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                // The per-topic loop and all index checks rely on iSubCnt being equal to the
                // length of the four parallel topic lists.
                iSubCnt = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                sEntry = ((PHConstants.GetPrivateProfileString("setup", "options", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                iOptions = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));


                //Subscribe topic sections
                for (i = 0; i < iSubCnt; i++)
                {
                    //Topic Filter
                    sEntry = ((PHConstants.GetPrivateProfileString("subscribe_" + (i + 1).ToString(), "topicfilter", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                    // A leading $ in the INI value skips the subscribe prefix and is stripped; any
                    // other value gets the prefix in front. For example, with prefix "home/",
                    // "x/#" becomes "home/x/#" and "$sys/x" becomes "sys/x".
                    sTopic = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : (sEntry.Substring(0, 1) == "$") ? sEntry.Substring(1) : sSubPrefix + sEntry);
                    // A filter that fails the wildcard check gets a leading $ as a marker, so the
                    // check just below can reject it; a $ left from the prefix step, or no filter
                    // at all, means the filter is bad too.
                    sTopic = (sTopic != string.Empty && sTopic.Substring(0, 1) != "$" && RegExSnap(@"^(\$)?(#|\+|(\+/)?(((?<!\+)[^/#\+])*(/)*((?<=/)\+)?)*(/#|(?<=/)#)?)$", "true", sTopic, 1, 1, 0, ref iMatchStart, ref iMatchLength) == "true" ? sTopic : "$" + sTopic);

                    //QOS
                    sEntry = ((PHConstants.GetPrivateProfileString("subscribe_" + (i + 1).ToString(), "QOS", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                    iQOS = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));
                    iQOS = (iQOS < 0 || iQOS > 2 ? 0 : iQOS);

                    //Action Type
                    sEntry = ((PHConstants.GetPrivateProfileString("subscribe_" + (i + 1).ToString(), "actiontype", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                    iActionType = (string.IsNullOrWhiteSpace(sEntry) ? 0 : Convert.ToInt32(sEntry));

                    //Action
                    sEntry = ((PHConstants.GetPrivateProfileString("subscribe_" + (i + 1).ToString(), "action", sDefault, sTemp, MAX_BUFFER, sINIPath)) == 0) ? string.Empty : sTemp.ToString();
                    sAction = (string.IsNullOrWhiteSpace(sEntry) ? string.Empty : sEntry);

                    //If a bad topic filter, report error
                    if (sTopic.Substring(0, 1) == "$")
                    {
                        
                        if ((iOptions & 2) != 0)
                        {
                            string sReply = "ph_pitrigger('" + sPHID + "',256,2," + (i + 1).ToString() + ",0,0,'Bad Topic Filter for SUBSCRIBE_" + (i + 1).ToString() + "','" 
                                + f_fixquotes(sTopic.Substring(1)) 
                                + "')";
                            ph_formula(ref sReply, 1003);
                        }
                        // Loading stops at the first bad filter; the filters before it stay in the
                        // lists, and iSubCnt counts just those.
                        iSubCnt = i;
                        return 2;
                    }

                    //Add to topics lists
                    lsTopics.Add(sTopic);
                    liQOSs.Add(Convert.ToByte(iQOS));
                    liActionTypes.Add(iActionType);
                    lsActions.Add(sAction);

                }


                //Convert sslprotocol settings to enum
                switch(iSSLProtocol)
                {
                    case 0:
                        sslp = MqttSslProtocols.None;
                        break;
                    case 1:
                        sslp = MqttSslProtocols.SSLv3;
                        break;
                    case 2:
                        sslp = MqttSslProtocols.TLSv1_0;
                        break;
                    case 3:
                        sslp = MqttSslProtocols.TLSv1_1;
                        break;
                    case 4:
                        sslp = MqttSslProtocols.TLSv1_2;
                        break;
                    default:
                        sslp = MqttSslProtocols.None;
                        break;
                }


                //Create X509 certificates if using
                if (iSecure != 0 && sCAcert != string.Empty && sClientCert != string.Empty)
                {
                    caCert = new X509Certificate(sCAcert);
                    clientCert = new X509Certificate(sClientCert);
                }

                //Create the the MqttClient and assign callback methods
                mqclient = new MqttClient(sHost, iPort, iSecure == 0 ? false : true, caCert, clientCert, sslp );
                mqclient.ConnectionClosed += new MqttClient.ConnectionClosedEventHandler(mqclient_ConnectionClosed);
                mqclient.MqttMsgPublished += new MqttClient.MqttMsgPublishedEventHandler(mqclient_MqttMsgPublished);
                mqclient.MqttMsgPublishReceived += new MqttClient.MqttMsgPublishEventHandler(mqclient_MqttMsgPublishReceived);
                mqclient.MqttMsgSubscribed += new MqttClient.MqttMsgSubscribedEventHandler(mqclient_MqttMsgSubscribed);
                mqclient.MqttMsgUnsubscribed += new MqttClient.MqttMsgUnsubscribedEventHandler(mqclient_MqttMsgUnsubscribed);

            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,3,0,0,0,'Error creating MQTT client','" 
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1;
            }

            return 0;
        }


        /// <summary>
        /// Terminates and cleans up this PowerHome plugin. Note - PHPI_Disable will be called if plugin is in enabled/running state.
        /// </summary>
        /// <returns></returns>
        public Int16 PHPI_Close()
        {
            try
            {
                //Detach event methods
                mqclient.ConnectionClosed -= new MqttClient.ConnectionClosedEventHandler(mqclient_ConnectionClosed);
                mqclient.MqttMsgPublished -= new MqttClient.MqttMsgPublishedEventHandler(mqclient_MqttMsgPublished);
                mqclient.MqttMsgPublishReceived -= new MqttClient.MqttMsgPublishEventHandler(mqclient_MqttMsgPublishReceived);
                mqclient.MqttMsgSubscribed -= new MqttClient.MqttMsgSubscribedEventHandler(mqclient_MqttMsgSubscribed);
                mqclient.MqttMsgUnsubscribed -= new MqttClient.MqttMsgUnsubscribedEventHandler(mqclient_MqttMsgUnsubscribed);

                //Free the mqclient
                mqclient = null;
            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,6,0,0,0,'Error closing MQTT client','" 
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
            }
            return 0;
        }



        /// <summary>
        /// Sends a command string to the plugin for processing
        /// </summary>
        /// <param name="lCmd">Command number</param>
        /// <param name="lData1">Number data</param>
        /// <param name="lData2">Number data</param>
        /// <param name="sData1">Text data string</param>
        /// <param name="sData2">Text data string</param>
        /// <returns></returns>
        public string PHPI_Command(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2)
        {
            int i;
            int iMatchStart = -1;
            int iMatchLength = 0;

            StringBuilder sbData = new StringBuilder();

            switch (lCmd)
            {
                //DATA Command - Used to get data about Subscriptions
                //send DATA 0,x - Return data about all topics or topic x, tab separated
                //send DATA 1,x - Return data about option x, text
                //send DATA 2,x,y - Return data about topic x, option y, text
                case 0:     //DATA
                    // 0 lists every filter; 1..iSubCnt gives one filter; anything else is an
                    // error.
                    if (lData1 == 0)
                    {
                        for (i = 0; i < iSubCnt; i++)
                        {
                            sbData.Append("*Subscribe Topic Filter " + (i + 1).ToString() + "*"
                                        + "\r\nTopic Filter : " + lsTopics[i]
                                        + "\r\nQOS: " + liQOSs[i].ToString()
                                        + "\r\nAction Type : " + liActionTypes[i].ToString()
                                        + "\r\nAction: " + lsActions[i]
                                        + "\r\n\r\n");
                        }
                        return sbData.ToString();
                    }
                    else if (lData1 >= 1 && lData1 <= iSubCnt)
                    {
                        i = lData1 - 1;
                        return "*Subscribe Topic Filter " + (i + 1).ToString() + "*"
                                        + "\r\nTopic Filter : " + lsTopics[i]
                                        + "\r\nQOS: " + liQOSs[i].ToString()
                                        + "\r\nAction Type : " + liActionTypes[i].ToString()
                                        + "\r\nAction: " + lsActions[i]
                                        + "\r\n\r\n";
                    }
                    else { return "*ERROR - Invalid subscribe number requested. Valid subscribe umbers are from 1 to " + iSubCnt.ToString(); }


                //INFO Command - Used to return values of internal variables.
                case 1:
                    switch (lData1)
                    {
                        case 0:
                            return "Host: " + sHost
                        + "\r\nPort: " + iPort.ToString()
                        + "\r\nSecure: " + iSecure.ToString()
                        + "\r\nCA Cert: " + sCAcert
                        + "\r\nClient Cert: " + sClientCert
                        + "\r\nSSL Protocol: " + iSSLProtocol.ToString()
                        + "\r\nClient ID: " + sClientID
                        + "\r\nUserID: " + sUserID
                        + "\r\nWill Flag: " + iWillFlag.ToString()
                        + "\r\nWill Topic: " + sWillTopic
                        + "\r\nWill QOS: " + iWillQOS.ToString()
                        + "\r\nWill Retain: " + iWillRetain.ToString()
                        + "\r\nWill Message: " + sWillMessage
                        + "\r\nClean Session: " + iCleanSession.ToString()
                        + "\r\nKeep Alive Period: " + iKeepAlivePeriod.ToString()
                        + "\r\nPublish Prefix: " + sPubPrefix
                        + "\r\nSubscribe Prefix: " + sSubPrefix
                        + "\r\nSubscribe Count: " + iSubCnt.ToString()
                        + "\r\nOptions: " + iOptions.ToString();

                        case 1:
                            return sHost;

                        case 2:
                            return iPort.ToString();

                        case 3:
                            return iSecure.ToString();

                        case 4:
                            return sCAcert;

                        case 5:
                            return sClientCert;

                        case 6:
                            return iSSLProtocol.ToString();

                        case 7:
                            return sClientID;

                        case 8:
                            return sUserID;

                        case 9:
                            return iWillFlag.ToString();

                        case 10:
                            return sWillTopic;

                        case 11:
                            return iWillQOS.ToString();

                        case 12:
                            return iWillRetain.ToString();

                        case 13:
                            return sWillMessage;

                        case 14:
                            return iCleanSession.ToString();

                        case 15:
                            return iKeepAlivePeriod.ToString();

                        case 16:
                            return sPubPrefix;

                        case 17:
                            return sSubPrefix;

                        case 18:
                            return iSubCnt.ToString();

                        case 19:
                            return iOptions.ToString();
                        default:
                            return "*ERROR - Invalid option";
                    }


                //TDATA Command - Used to return data from a topic line
                case 2:     //TDATA
                    if (lData1 >= 1 && lData1 <= iSubCnt)
                    {
                        switch (lData2)
                        {
                            case 0:
                                return lsTopics[lData1 - 1];

                            case 1:
                                return liQOSs[lData1 - 1].ToString();

                            case 2:
                                return liActionTypes[lData1 - 1].ToString();

                            case 3:
                                return lsActions[lData1 - 1];
                            default:
                                return "*ERROR - Invalid option";
                        }
                        
                    }
                    return "*ERROR - Invalid subscribe number";


                //SUBSCRIBE Commands - Used to subscribe and unsibscribe to plugin topics
                //send SUBSCRIBE 0 - Subscribe to all topics.
                //send SUBSCRIBE 1 - Unsubscribe from all topics
                //send SUBSCRIBE 2 - Resubscribe to all topics
                //send SUBSCRIBE 3,x - Unsubscribe fom topic x.
                //send SUBSCRIBE 4,x - Resubscribe to topic x.
                case 3:     //SUBSCRIBE
                    switch (lData1)
                    {
                        case 0: //Subscribe to all topics
                            // Subscribe-all first unsubscribes everything and then subscribes
                            // again, so a failed unsubscribe stops it before any subscribe.
                            i = UnsubscribeTopics(0);
                            if (i != 0) { return "*ERROR - Unable to unsubscribe from all topics"; }
                            i = SubscribeTopics(0);
                            if (i != 0) { return "*ERROR - Unable to subscribe to all topics"; }
                            return "0";

                        case 1: //Unsubscribe from all topics
                            i = UnsubscribeTopics(0);
                            if (i != 0) { return "*ERROR - Unable to unsubscribe from all topics"; }
                            return "0";

                        case 2: //Resubscribe to all topics
                            i = SubscribeTopics(0);
                            if (i != 0) { return "*ERROR - Unable to subscribe to all topics"; }
                            return "0";

                        case 3: //Unsubscribe from topic x
                            if (lData2 < 1 || lData2 > iSubCnt) { return "*ERROR - topic number out of range"; }
                            i = UnsubscribeTopics(lData2);
                            if (i != 0) { return "*ERROR - Unable to unsubscribe from topic number " + lData2.ToString() + ": " + lsTopics[lData2-1]; }
                            return "0";

                        case 4: //Resubscribe to topic x
                            if (lData2 < 1 || lData2 > iSubCnt) { return "*ERROR - topic number out of range"; }
                            i = SubscribeTopics(lData2);
                            if (i != 0) { return "*ERROR - Unable to subscribe to topic number " + lData2.ToString() + ": " + lsTopics[lData2-1]; }
                            return "0";
                        default:
                            return "*ERROR - Invalid option";
                        
                    }


                //NEWSUB Command - Used to create a new subscription
                //Send NEWSUB Topic,Action,ActionType,QOS
                case 4:
                    // The same prefix and $ rules as in the INI loading apply; an empty topic is a
                    // bad filter.
                    sData1 = (string.IsNullOrWhiteSpace(sData1) ? string.Empty : (sData1.Substring(0, 1) == "$") ? sData1.Substring(1) : sSubPrefix + sData1);
                    sData1 = (sData1 != string.Empty && sData1.Substring(0, 1) != "$" && RegExSnap(@"^(\$)?(#|\+|(\+/)?(((?<!\+)[^/#\+])*(/)*((?<=/)\+)?)*(/#|(?<=/)#)?)$", "true", sData1, 1, 1, 0, ref iMatchStart, ref iMatchLength) == "true" ? sData1 : "$" + sData1);

                    // lData1 carries the QoS for NEWSUB and is clamped to 0..2; the new filter is
                    // stored but not subscribed, so SUBSCRIBE 4,x has to follow.
                    lData1 = (lData1 < 0 || lData1 > 2 ? 0 : lData1);
                    if (sData1.Substring(0, 1) == "$") { return "*ERROR - Bad Topic Filter"; }

                    AddSubscribeTopic(sData1, Convert.ToByte(lData1), lData2, sData2);
                    return iSubCnt.ToString();
                

                //TCHANGE Commands - Used to change settings of a subscription
                //Send TCHANGE0 x,Topic,Action,ActionType
                //Send TCHANGE1 x,Topic,Action,ActionType
                //Send TCHANGE2 x,Topic,Action,ActionType
                case 5:     //TCHANGE0
                case 6:     //TCHANGE1
                case 7:     //TCHANGE2
                    if (lData1 < 1 || lData1 > iSubCnt) { return "*ERROR - Topic number to change is out of range"; }

                    sData1 = (string.IsNullOrWhiteSpace(sData1) ? string.Empty : (sData1.Substring(0, 1) == "$") ? sData1.Substring(1) : sSubPrefix + sData1);
                    sData1 = (sData1 != string.Empty && sData1.Substring(0, 1) != "$" && RegExSnap(@"^(\$)?(#|\+|(\+/)?(((?<!\+)[^/#\+])*(/)*((?<=/)\+)?)*(/#|(?<=/)#)?)$", "true", sData1, 1, 1, 0, ref iMatchStart, ref iMatchLength) == "true" ? sData1 : "$" + sData1);
                    if (sData1.Substring(0, 1) == "$") { return "*ERROR - Bad Topic Filter"; }

                    lsTopics[lData1 - 1] = sData1;
                    // The command number itself gives the QoS: 5, 6 and 7 mean QoS 0, 1 and 2. The
                    // broker subscription is not changed until a resubscribe.
                    liQOSs[lData1 - 1] = Convert.ToByte(lCmd - 5);
                    liActionTypes[lData1 - 1] = lData2;
                    lsActions[lData1 - 1] = sData2;
                    return "0";
                

                //FINDSUB Command - Returns the subscription number of the provided topic filter. Returns 0 is not found
                //Send FINDSUB TopicFilter
                case 8:
                    // The search is exact and case-sensitive against the stored filter, prefix
                    // included; -1 for not found turns into "0".
                    i = lsTopics.IndexOf(sData1);        
                    return (i + 1).ToString(); 

                //MQTTPROP - Used to check MQTT client properties
                //Send MQTTPROP 0 - True if connected, false otherwise
                //Send MQTTPROP 1 - True if CleanSession is True, false otherwise
                //Send MQTTPROP 2 - Client ID
                //Send MQTTPROP 3 - Protocol Version, sdata1: get/set, ldata2 3 or 4 for version .1/.1.1
                //Send MQTTPROP 4 - AttemptsOnRetry (int)
                //Send MQTTPROP 5 - DelayOnRetry (int)
                //Send MQTTPROP 6 - InflightQueueSize (int)
                //Send MQTTPROP 7 - Port (int)
                //Send MQTTPROP 8 - SslPort (int)
                //Send MQTTPROP 9 - TimeoutOnConnection (int)
                //Send MQTTPROP 10 - TimeoutOnReceiving (int)
                //Send MQTTPROP 11 - WillFlag (Boolean)
                //Send MQTTPROP 12 - WillTopic (string)
                //Send MQTTPROP 13 - WillQOS (int)
                //Send MQTTPROP 14 - WillMessage (string)
                case 10:    //MQTTPROP
                    switch (lData1)
                    {
                        case 0:
                            // These MQTTPROP cases touch mqclient with no null check, so they
                            // throw if called before InitData or after Close.
                            return mqclient.IsConnected ? "1" : "0";

                        case 1:
                            return mqclient.CleanSession ? "1" : "0";

                        case 2:
                            return mqclient.ClientId;

                        case 3:
                            MqttProtocolVersion vers = mqclient.ProtocolVersion;
                            if (sData1.ToLower() == "get")
                            {
                                switch (vers)
                                {
                                    case MqttProtocolVersion.Version_3_1:
                                        return "3";

                                    case MqttProtocolVersion.Version_3_1_1:
                                        return "4";
                                    default:
                                        return "0";
                                }
                            }
                            else if (sData1.ToLower() == "set")
                            {
                                // Any version other than 3 sets 3.1.1. The setting takes effect on
                                // the next Connect.
                                switch (lData2)
                                {
                                    case 3:
                                        mqclient.ProtocolVersion = MqttProtocolVersion.Version_3_1;
                                        break;

                                    case 4:
                                        mqclient.ProtocolVersion = MqttProtocolVersion.Version_3_1_1;
                                        break;

                                    default:
                                        mqclient.ProtocolVersion = MqttProtocolVersion.Version_3_1_1;
                                        break;
                                }
                                return "0";
                            }
                            return "*ERROR - sdata1 must have a value of either \"set\" or \"get\"";

                        case 4:
                            return mqclient.Settings.AttemptsOnRetry.ToString();
                        case 5:
                            return mqclient.Settings.DelayOnRetry.ToString();
                        case 6:
                            return mqclient.Settings.InflightQueueSize.ToString();
                        case 7:
                            return mqclient.Settings.Port.ToString();
                        case 8:
                            return mqclient.Settings.SslPort.ToString();
                        case 9:
                            return mqclient.Settings.TimeoutOnConnection.ToString();
                        case 10:
                            return mqclient.Settings.TimeoutOnReceiving.ToString();
                        case 11:
                            return mqclient.WillFlag.ToString();
                        case 12:
                            return mqclient.WillTopic;
                        case 13:
                            return mqclient.WillQosLevel.ToString();
                        case 14:
                            return mqclient.WillMessage;
                        default:
                            return "*ERROR - Invalid option";
                    }


                //PUB MQTT Command - Used to publish messages
                //Send PUB MQTT - Topic,Value,ldata1(QOS),ldata2(retain)
                case 100:     //PUB MQTT
                    try
                    {
                        // A leading $ skips the publish prefix. A null or empty sData1 throws here
                        // and is reported as a publish error.
                        sData1 = (sData1.Substring(0, 1) == "$" ? sData1.Substring(1) : sPubPrefix + sData1);
                        if (RegExSnap(@"^([\$]?[^#\+]+)$", "true", sData1, 1, 1, 0, ref iMatchStart, ref iMatchLength) != "true" || string.IsNullOrWhiteSpace(sData1)) { return "*ERROR - Invalid Topic"; }
                        if (string.IsNullOrWhiteSpace(sData2)) { return "*ERROR - Message cannot be empty"; }

                        lData1 = (lData1 >= 0 && lData1 <= 2 ? lData1 : 0);
                        // The returned message id is sent back as the command result.
                        return mqclient.Publish(sData1, Encoding.UTF8.GetBytes(sData2), Convert.ToByte(lData1), (lData2 == 0 ? false : true)).ToString();
                    }
                    catch (Exception ex)
                    {
                        return "*ERROR - Publish Error: " + ex.ToString();
                    }

                default:
                    return "*ERROR - Invalid command";
            }

        }

        /// <summary>
        /// Sends a command string for internal use and not directly from PowerHome (i.e. sent by PowerHome on Load, Archive and Shutdown events)
        /// </summary>
        /// <returns></returns>
        public string PHPI_SysCommand(int lCmd, int lData1, int lData2, ref string sData1, ref string sData2)
        {
            return "";
        }

        /// <summary>
        /// This function is used to process web requests that are sent to this PowerHome plugin and is 
        /// used to return an entire web page/file to the user through the web server.
        /// </summary>
        /// <param name="sAction">Resource path being requested of this plugin either through the web server or /ws and is the part of the URL after the PI ID</param>
        /// <param name="iAuth">PowerHome authorisation of the user or Zero is unregistered, over 100 is not allowed to login</param>
        /// <param name="sB64Auth">Base 64 encoded authorization, usually in the form "Username:Password" where PowerHome Username corresponds to the AuthLogin value</param>
        /// <param name="sIP">IP of the user making the request</param>
        /// <param name="sParms">Query string portion of the URL - For GET - part of the URL AFTER the "?", for a POST - the entire contents of the POST. Items are seperated by "&"</param>
        /// <returns>If a html page find the word "*HTML*" in the response and it will be used as the HTML for the page return. Processing will go to the web server for anything else, such as a file.</returns>
        public string PHPI_WebCmd(ref string sAction, Int16 iAuth, ref string sB64Auth, ref string sIP, ref string sParms)
        {
            //Notes:
            //The provided parameters can be used to determine access levels for the user.
            //The values for the sAction and sParms Strings have been URL decoded, but not HTML decoded.

            return "<html><head><title>Not Supported</title></head><body><h2>No supported web pages for PowerHome Plugin: " + sPHID + "</h2></body></html>";
        }


        /// <summary>
        /// Passes a PowerHome formula back to PowerHome for processing.
        /// </summary>
        /// <param name="sFormula">PowerHome Formula</param>
        /// <param name="lType">Command type for the form (see PowerHomeIntegrationPIDK.pdf for details)</param>
        /// <returns></returns>
        private string ph_formula(ref string sFormula, int lType)
        {
            int lRetData;

            cds.dwData = lType;
            cds.cbData = sFormula.Length;
            cds.lpData = sFormula;

            // Message 74 with this plugin's index is how formulas are handed to PowerHome; 1003 is
            // the type used here for every trigger and action formula.
            lRetData = PHConstants.SendMessage(hPwrHome, 74, iIndex, ref cds);

            if (lRetData != 0)
            {
                // A nonzero reply is treated as a pointer to a COPYDATASTRUCT that PowerHome fills
                // with the formula result; with zero, the sent formula comes back unchanged.
                cds = (PHConstants.COPYDATASTRUCT)Marshal.PtrToStructure((System.IntPtr)lRetData, typeof(PHConstants.COPYDATASTRUCT));
            }

            return cds.lpData;
        }

        /// <summary>
        /// Checks a string for the single quote character and escapes it for use in formuals
        /// </summary>
        /// <param name="sData">String to check</param>
        /// <returns></returns>
        private string f_fixquotes(string sData)
        {
            // Single quotes are replaced with PowerHome's hex escape because every value is put
            // inside a single-quoted formula argument.
            sData = sData.Replace("'", "~h7E~h27");
            return sData;
        }

        #region MQTT Client Callbacks

        /// <summary>
        /// Callback method for connection to broker being closed
        /// </summary>
        /// <param name="sender">The MqttClient</param>
        /// <param name="e">Event Information</param>
        internal void mqclient_ConnectionClosed(object sender, EventArgs e)
        {
            // Bit 1 of iOptions turns on status triggers (255); bit 2 turns on error triggers
            // (256).
            if ((iOptions & 1) == 0) { return; }

            string sReply = "ph_pitrigger('" + sPHID + "',255,1,0,0,0,'MQTT Client connection closed','')";
            ph_formula(ref sReply, 1003);
        }


        /// <summary>
        /// Callback method for message published (sent)
        /// </summary>
        /// <param name="sender">The MqttClient</param>
        /// <param name="e">Event Information</param>
        internal void mqclient_MqttMsgPublished(object sender, MqttMsgPublishedEventArgs e)
        {
            if ((iOptions & 1) == 0) { return; }

            string sReply = "ph_pitrigger('" + sPHID + "',255,2,0," + e.MessageId.ToString() + "," + (e.IsPublished ? "1" : "0") + ",'MQTT message published','')";
            ph_formula(ref sReply, 1003);
        }

        /// <summary>
        /// Callback method for topics subscribed
        /// </summary>
        /// <param name="sender">The MqttClient</param>
        /// <param name="e">Event Information</param>
        internal void mqclient_MqttMsgSubscribed(object sender, MqttMsgSubscribedEventArgs e)
        {
            if ((iOptions & 1) == 0) { return; }

            StringBuilder sTemp = new StringBuilder(string.Empty);
            for (int i = 0; i < e.GrantedQoSLevels.Length; i++)
            {
                sTemp.Append(e.GrantedQoSLevels[i] + ",");
            }

            string s = sTemp.ToString();
            // An empty granted-QoS array would make the length -1 here and throw.
            s = s.Substring(0,s.Length - 1);

            string sReply = "ph_pitrigger('" + sPHID + "',255,3,0," + e.MessageId.ToString() + ",0,'MQTT topic(s) subscribed','" + s + "')";
            ph_formula(ref sReply, 1003);
        }

        /// <summary>
        /// Callback method for topics unsubscribed
        /// </summary>
        /// <param name="sender">The MqttClient</param>
        /// <param name="e">Event Information</param>
        internal void mqclient_MqttMsgUnsubscribed(object sender, MqttMsgUnsubscribedEventArgs e)
        {
            if ((iOptions & 1) == 0) { return; }

            string sReply = "ph_pitrigger('" + sPHID + "',255,4,0," + e.MessageId.ToString() + ",0,'MQTT topic(s) unsubscribed','')";
            ph_formula(ref sReply, 1003);
        }

        /// <summary>
        /// Callback method for publish message received - only called for messages with topic filters that match subscribed topics
        /// </summary>
        /// <param name="sender">The MqttClient</param>
        /// <param name="e">Event Information</param>
        internal void mqclient_MqttMsgPublishReceived(object sender, MqttMsgPublishEventArgs e)
        {
            int i;
            string sActions;
            string sAction;
            string sReply;
            string sRegex;

            // The incoming topic is turned into a pattern and tested against each stored filter,
            // so matching runs filter-side: a message for a/b matches stored filters a/b, a/+,
            // a/#, +/b, + /# and #.
            sRegex = BuildRegExTopicFilter(e.Topic);
            // These five ph_setvar_s calls are placed in front of the macro, button and program
            // actions so those actions can read the topic, payload, QoS, dup flag and retain flag;
            // the device action does not get them.
            sActions = "ph_setvar_s(2,1,'" + f_fixquotes(e.Topic) 
                + "') + ph_setvar_s(2,2,'" + f_fixquotes(System.Text.Encoding.UTF8.GetString(e.Message))
                + "') + ph_setvar_s(2,3,'" + e.QosLevel.ToString() 
                + "') + ph_setvar_s(2,4,'" + (e.DupFlag ? "1" : "0") 
                + "') + ph_setvar_s(2,5,'" + (e.Retain ? "1" : "0") + "') + ";


            for (i = 0; i < iSubCnt; i++)
            {
                //Setup defaults
                sAction = string.Empty;
                sReply = string.Empty;
                int iStart = -1;
                int iLength = 0;


                //Is this a match
                if (RegExSnap(sRegex, "found", lsTopics[i], 1, 1, 0, ref iStart, ref iLength) == "found")
                {
                    //Action Type 1 - Create trigger - Returns trigger num, sdata1, mqtt topic, sdata2, mqtt message, ldata1, qos, ldata2, dup, ldata3, retain
                    if ((liActionTypes[i] & 1) > 0)
                    {
                        sReply = "ph_pitrigger('" + sPHID + "'," + (i + 1).ToString() + ",1," + e.QosLevel.ToString() + "," + (e.DupFlag ? "1" : "0") + "," + (e.Retain ? "1" : "0") + ",'" + f_fixquotes(e.Topic) + "','" + f_fixquotes(System.Text.Encoding.UTF8.GetString(e.Message)) + "')";
                    }

                    //Execute our action
                    switch (liActionTypes[i] - (liActionTypes[i] & 1))
                    {
                        //Action Type 2 - Control Device - Returns device ID and device value
                        case 2: //Control Device
                            // The device action string is inserted as given, without quote
                            // escaping.
                            sAction = "ph_devicecontrol('" + lsActions[i] + "')";
                            break;

                        //Action Type 4 - Excute PowerHome macro - Returns trigger number and MQTT topic
                        case 4: //Execute PowerHome macro
                            sAction = sActions + "ph_setvar_s(2,6,'" + (i + 1).ToString() + "') + ph_setvar_s(2,7,'" + f_fixquotes(lsTopics[i]) + "') + ph_macro('" + lsActions[i] + "')";
                            break;

                        //Action Type 6 - Execute PowerHome button action - Returns trigger number and MQTT topic
                        case 6: //Execute PowerHome button action
                            sAction = sActions + "ph_setvar_s(2,6,'" + (i + 1).ToString() + "') + ph_setvar_s(2,7,'" + f_fixquotes(lsTopics[i]) + "') + ph_formulabtn('" + lsActions[i] + "')";
                            break;

                        //Action Type 8 - Execute PowerHome program - Returns trigger number and MQTT topic and waits until the program runs before returning to prevent -1 - timeout errors
                        case 8: //Execute PowerHome program
                            // The action text is quote-escaped here only because it sits inside a
                            // nested ph_formula string; ph_zero wraps the call so the outer
                            // formula waits for it.
                            sAction = sActions + "ph_setvar_s(2,6,'" + (i + 1).ToString() + "') + ph_setvar_s(2,7,'" + f_fixquotes(lsTopics[i]) + "') + ph_zero(ph_formula('" + f_fixquotes(lsActions[i]) + "'))";
                            break;
                    }

                    //Add the action and execute it.
                    sReply = sAction + (sAction != string.Empty && sReply != string.Empty ? " + " : "") + sReply;
                    // Nothing is sent when the action type is 0, or when it holds no recognised
                    // action and the low bit is clear.
                    if (sReply != string.Empty) { ph_formula(ref sReply, 1003); }

                    
                }

            }
        }


        #endregion

        #region MQTT Support Methods

        /// <summary>
        /// Subcribes to a number of topics
        /// </summary>
        /// <param name="TopicNum">0 to subscribe to all topics, otherwise subscribe to indexed topic</param>
        /// <returns></returns>
        internal int SubscribeTopics(int TopicNum)
        {
            int iSubRet;
            byte[] bQOSs;
            string[] sTopics;

            try
            {
                if (TopicNum == 0)
                {
                    //Subcribe to all topics
                    iSubRet = mqclient.Subscribe(lsTopics.ToArray(), liQOSs.ToArray());
                    // M2Mqtt returns the message id of the SUBSCRIBE packet, which is positive
                    // when it is sent; this does not wait for the broker to grant it.
                    if (iSubRet > 0) { return 0; } //Return 0 if successful, otherwise error code

                }
                else if (TopicNum >= 1 & TopicNum <= iSubCnt) //Must be between 1 and number of subscribes
                {
                    bQOSs = new byte[1];
                    sTopics = new string[1];

                    bQOSs[0] = liQOSs[TopicNum - 1];
                    sTopics[0] = lsTopics[TopicNum - 1];
                    iSubRet = mqclient.Subscribe(sTopics, bQOSs);
                    if (iSubRet > 0) { return 0; } //Return 0 if successful, otherwise error code
                }
                else { return 2; } //Return error if index out of range
            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,7,0,0,0,'Error subscribing to MQTT Topics list','"
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1001;
            }

            // 1 means the send returned no message id; 2 means the index was out of range; 1001
            // means an exception.
            return 1;
        }

        /// <summary>
        /// Unsubscribes from a number of topics
        /// </summary>
        /// <param name="TopicNum">0 to unsubscribe from all topics, otherwise unsubscribe from indexed topic</param>
        /// <returns></returns>
        internal int UnsubscribeTopics(int TopicNum)
        {
            int iUnSubRet;
            string[] sTopics;

            try
            {
                if (TopicNum == 0)
                {
                    //Unsubcribe from all topics
                    iUnSubRet = mqclient.Unsubscribe(lsTopics.ToArray());
                }
                else
                {
                    sTopics = new string[1];

                    // There is no range check here; callers check 1..iSubCnt themselves, and a
                    // TopicNum outside that range throws and reports 1001.
                    sTopics[0] = lsTopics[TopicNum - 1];
                    iUnSubRet = mqclient.Unsubscribe(sTopics);

                }
            }
            catch (Exception ex)
            {
                if ((iOptions & 2) != 0)
                {
                    string sReply = "ph_pitrigger('" + sPHID + "',256,8,0,0,0,'Error unsubscribing from MQTT Topics list','" 
                        + f_fixquotes(ex.ToString())
                        + "')";
                    ph_formula(ref sReply, 1003);
                }
                return 1001;
            }


            if (iUnSubRet > 0) { return 0; } //Return 0 if successful, otherwise error code
            return 1;
        }
        
        /// <summary>
        /// Add a subscribe topic
        /// </summary>
        /// <param name="sTopic">String: Topic</param>
        /// <param name="iQOS">Integer: 0 = at most once, 1 = at least once, 2 = exactly once</param>
        /// <param name="iActionType">Integer: 0 = event only, 1 = event and trigger, 2 = execute device action, 4 = execute macro, 6 = execute button action, 8 = excute program</param>
        /// <param name="sAction">String: device ID to execute if action type 2 or formula to execute if action type 4, 6 or 8</param>
        internal void AddSubscribeTopic(string sTopic, int iQOS, int iActionType, string sAction) 
        {
            lsTopics.Add(sTopic);
            liQOSs.Add(Convert.ToByte(iQOS));
            liActionTypes.Add(iActionType);
            lsActions.Add(sAction);
            // iSubCnt is increased together with the four lists so they stay the same length.
            iSubCnt = iSubCnt + 1;
        }

        #endregion

        #region Regex Functions

        /// <summary>
        /// Converts an MQTT topic to a regex matching topic
        /// </summary>
        /// <param name="sTopic">MQTT Topic</param>
        /// <returns></returns>
        private string BuildRegExTopicFilter(string sTopic)
        {
            string sRetVal = string.Empty;

            // A topic with more than 50 levels overflows this array and throws.
            string[] Topics = new string[50];
            int c = -1;    
            int u;

            //Escape the MQTT Topic (add \ for each character that might need it)
            sTopic = (RegExReplaceAll(@"([\\\.\+\*\?\$\^\[\]\(\)])", @"\$1", sTopic, 0));
            
            //Break the filters down into parts for processing
            do
            {
                c = c + 1;
                u = sTopic.IndexOf("/");
                if (u < 0)
                {
                    Topics[c] = sTopic;
                    break;
                }
                else
                {
                    Topics[c] = sTopic.Substring(0, u);
                    sTopic = sTopic.Substring(u + 1);
                }
            }
            while(true);

            //Start building the Regex string
            int i;
            // With no separator the pattern is anchored on both ends; for example topic "temp"
            // gives ^(#|\+|\+/#|temp|temp/#){1}$.
            if (c == 0) //If no seperators
            { sRetVal = @"^(#|\+|\+/#|" + Topics[0] + "|" + Topics[0] + "/#){1}$"; }
            else
            { sRetVal = @"^(#$|\+/|" + Topics[0] + "/){1}"; }

            for (i = 1; i <= c; i++)
            {
                // The last level also accepts a trailing /# so a filter one level deeper with a
                // multi-level wildcard still matches, and (?<=#) lets the rest of the pattern pass
                // once an earlier # has consumed the remaining levels.
                if (i == c) { sRetVal = sRetVal + @"((?<=#)|#$|\+$|\+/#$|" + Topics[i] + "$|" + Topics[i] + @"/#$){1}"; }
                else { sRetVal = sRetVal + @"((?<=#)|#$|\+/|" + Topics[i] + "/){1}"; }
            }

            return sRetVal;

        }
        /// <summary>
        /// Creates a MD5 hash
        /// </summary>
        /// <param name="input">String to hash</param>
        /// <returns></returns>
        private string CalculateMD5Hash(string input)
        {
            // step 1, calculate MD5 hash from input
            MD5 md5 = System.Security.Cryptography.MD5.Create();
            // ASCII encoding turns every non-ASCII character into '?' before hashing.
            byte[] inputBytes = System.Text.Encoding.ASCII.GetBytes(input);
            byte[] hash = md5.ComputeHash(inputBytes);

            // step 2, convert byte array to hex string
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < hash.Length; i++)
            {
                // Each byte becomes two uppercase hex digits, so a 16-byte hash gives 32
                // characters.
                sb.Append(hash[i].ToString("X2"));
            }
            return sb.ToString();
        }


        /// <summary>
        /// Processes a RegEx search on the supplied data
        /// </summary>
        /// <param name="pattern">RegEx Search expression</param>
        /// <param name="snap">Snap expression</param>
        /// <param name="data">Data to search</param>
        /// <param name="start">Starting place (left = 1)</param>
        /// <param name="occur">0 - All accurances, 1 - first, n for nth occurance</param>
        /// <param name="flags">Options
        ///                    1 = ignore Case
        ///                    2 = Multiline mode 
        ///                    4 = Capture only named or numbered groups 
        ///                    8 = Compile 
        ///                    16 = Single line mode 
        ///                    32 = Ignore pattern whitespace 
        ///                    64 = Right to left 
        ///                    256 = ECMAScript 
        ///                    512 = Culture invariant
        ///                                   </param>
        /// <param name="matchstart">OUT: Location of first character in match</param>
        /// <param name="matchlength">OUT: Length of match in characters</param>
        /// <returns></returns>
        private string RegExSnap(string pattern, string snap, string data, int start, int occur, int flags, ref int matchstart, ref int matchlength)
        {
            string sData = "";
            int j = 0;

            System.Text.RegularExpressions.MatchCollection mc = null;
            System.Text.RegularExpressions.Match m = null;

            matchstart = 0;
            matchlength = 0;
            // start is 1-based and is converted to a 0-based index for Regex; occur 1 takes a
            // single Match, while 0 and n use Matches.
            if (start < 1) { start = 1; }
            if (occur < 0) { occur = 0; }

            System.Text.RegularExpressions.RegexOptions RegOptions = System.Text.RegularExpressions.RegexOptions.None;
            if ((flags & 1) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnoreCase; }
            if ((flags & 2) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Multiline; }
            if ((flags & 4) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ExplicitCapture; }
            if ((flags & 8) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Compiled; }
            if ((flags & 16) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Singleline; }
            if ((flags & 32) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace; }
            if ((flags & 64) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.RightToLeft; }
            if ((flags & 256) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ECMAScript; }
            if ((flags & 512) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.CultureInvariant; }


            try
            {
                System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex(pattern, RegOptions);

                if (occur == 1)
                {
                    m = r.Match(data, start - 1);
                }
                else
                {
                    mc = r.Matches(data, start - 1);
                    if (occur == 0 && mc.Count > 0) { m = mc[occur]; }
                    else if (occur != 0 && mc.Count >= occur) { m = mc[occur - 1]; }
                    else { return sData; } //No match found
                }

                do
                {
                    if (m.Success)
                    {
                        if (j == 0) //If first match, return match start and match length
                        {
                            matchstart = m.Index + 1;
                            matchlength = m.Length;
                        }
                        if (m.Groups.Count > 1) //If sub expression matches found, look to replace them
                        {
                            // When the pattern has groups the snap text is expanded through
                            // m.Result, so callers pass a literal such as "true" and compare
                            // against it.
                            if (snap != "") { sData = sData + m.Result(snap); }
                            else
                            {
                                for (int i = 1; i < m.Groups.Count; i++) //If no substitution syntax, verbatim match sub expressions
                                {
                                    sData = sData + m.Groups[i].Value;
                                }
                            }
                        }
                        else { sData = sData + m.Groups[0].Value; } //If no sub expression matches found, verbatim match group 1 value
                    }
                    else { return sData; }

                    if (occur != 0) { break; } //If specific occurance, we can exit now

                    j = j + 1;

                    if (j >= mc.Count) { break; } //If we've tested every match found, exit
                    else { m = mc[j]; } //Load the next match and continue
                }
                while (true);
            }
            catch (Exception ex)
            {
                string s = ex.ToString();
                // Only the first line of the exception text is returned, with an "*ERROR* - "
                // prefix, so callers comparing against "true" or "found" treat it as no match.
                return "*ERROR* - " + s.Substring(0, s.IndexOf("\r\n"));
            }

            return sData;
        }


        /// <summary>
        /// Processes a RegEx search and replace on the supplied data
        /// </summary>
        /// <param name="pattern">RegEx Search expression</param>
        /// <param name="replace">Replace expression</param>
        /// <param name="data">Data to search</param>
        /// <param name="start">Starting place (left = 1)</param>
        /// <param name="occur">0 - All accurances, 1 - first, n for nth occurance</param>
        /// <param name="flags">Options
        ///                    1 = ignore Case
        ///                    2 = Multiline mode 
        ///                    4 = Capture only named or numbered groups 
        ///                    8 = Compile 
        ///                    16 = Singleline mode 
        ///                    32 = Ignore pattern whitespace 
        ///                    64 = Right to left 
        ///                    256 = ECMAScript 
        ///                    512 = Culture invariant
        ///                                   </param>
        /// <param name="matchstart">OUT: Location of first character in match</param>
        /// <param name="matchlength">OUT: Length of match in characters</param>
        /// <param name="replacelength">OUT: Length of replaced text</param>
        /// <returns></returns>
        private string RegExReplace(string pattern, string replace, string data, int start, int occur, int flags, ref int matchstart, ref int matchlength, ref int replacelength)
        {
            matchstart = 0;
            matchlength = 0;
            replacelength = 0;

            if (start < 1) { start = 1; }
            // Any occur below 1 becomes -1, which Regex.Replace takes as replace all.
            if (occur < 1) { occur = -1; }

            System.Text.RegularExpressions.RegexOptions RegOptions = System.Text.RegularExpressions.RegexOptions.None;
            if ((flags & 1) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnoreCase; }
            if ((flags & 2) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Multiline; }
            if ((flags & 4) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ExplicitCapture; }
            if ((flags & 8) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Compiled; }
            if ((flags & 16) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Singleline; }
            if ((flags & 32) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace; }
            if ((flags & 64) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.RightToLeft; }
            if ((flags & 256) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ECMAScript; }
            if ((flags & 512) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.CultureInvariant; }

            try
            {
                System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex(pattern, RegOptions);

                if (occur == 1)
                {
                    System.Text.RegularExpressions.Match m = r.Match(data, start - 1);
                    if (m.Success)
                    {
                        matchstart = m.Index + 1;
                        matchlength = m.Length;
                        replacelength = m.Result(replace).Length;
                    }
                    else
                    {
                        // When occur is 1 and nothing matches, an empty string comes back instead
                        // of the unchanged input.
                        return "";
                    }

                }


                return r.Replace(data, replace, occur, start - 1);
            }
            catch (Exception ex)
            {
                string s = ex.ToString();
                return "*ERROR* - " + s.Substring(0, s.IndexOf("\r\n"));
            }

        }

        /// <summary>
        /// Processes a RegEx search and replace on the supplied data replacing all occurances of the match
        /// </summary>
        /// <param name="pattern">RegEx Search expression</param>
        /// <param name="replace">Replace expression</param>
        /// <param name="data">Data to search</param>
        /// <param name="flags">Options
        ///                    1 = ignore Case
        ///                    2 = Multiline mode 
        ///                    4 = Capture only named or numbered groups 
        ///                    8 = Compile 
        ///                    16 = Single line mode 
        ///                    32 = Ignore pattern whitespace 
        ///                    64 = Right to left 
        ///                    256 = ECMAScript 
        ///                    512 = Culture invariant
        ///                                   </param>
        /// <returns></returns>
        private string RegExReplaceAll(string pattern, string replace, string data, int flags)
        {

            string s = "";
            System.Text.RegularExpressions.RegexOptions RegOptions = System.Text.RegularExpressions.RegexOptions.None;
            if ((flags & 1) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnoreCase; }
            if ((flags & 2) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Multiline; }
            if ((flags & 4) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ExplicitCapture; }
            if ((flags & 8) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Compiled; }
            if ((flags & 16) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.Singleline; }
            if ((flags & 32) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace; }
            if ((flags & 64) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.RightToLeft; }
            if ((flags & 256) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.ECMAScript; }
            if ((flags & 512) > 0) { RegOptions = RegOptions | System.Text.RegularExpressions.RegexOptions.CultureInvariant; }

            try
            {
                s = System.Text.RegularExpressions.Regex.Replace(data, pattern, replace, RegOptions);
            }
            catch (Exception ex)
            {
                string sx = ex.ToString();
                return "*ERROR* - " + sx.Substring(0, sx.IndexOf("\r\n"));
            }

            return s;
        }

        #endregion

    }

}
