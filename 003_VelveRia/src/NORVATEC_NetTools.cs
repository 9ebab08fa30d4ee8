using System;
using System.Net.Sockets;
using System.Net.NetworkInformation;

namespace VelveRia
{ 
    /// <summary>
    /// <para>Description of NORVATEC_NetTools.</para>
    /// </summary>
    public class NORVATEC_NetTools
    {
        public NORVATEC_NetTools()
        {
        }
        /// <summary>
        /// Holds one device's answer to the UDP discovery broadcast. Every value except the three
        /// flags is kept as text exactly as it arrived, so callers parse addresses and ports
        /// themselves.
        /// </summary>
        public class Discovery_Device
        {
            // Response to UDP Discovery package:
            // 1.       Device IP address: Example: 192.168.0.1 (String)
            // 2.       Device MAC address: Example: 00:06:77:BD:70:3E (String)
            // 3.       Subnet mask: ie. 255.255.255.0 (String)
            // 4.       Gateway: ie. 192.168.0.1 (String)
            // 5.       Host port: Depends on device (for AIC400 it is 2112, for NAV300 it is 80) (String)
            // 6.       Device type name: (String)
            // 7.       Firmware version: (String)
            // 8.       Serial Number: (String)
            // 9.       Device locater name: (can be assigned through setup software – not part of the UDPdiscovery package. (String)
            // 10.      Has DHCP client: TRUE, FALSE (Bool)
            // 11.      DHCP enabled: TRUE, FALSE
            // 12.      DHCP is read only: TRUE, FALSE 
            // 13      *RAW XML data string

            public string IPaddress;          // 192.168.0.1
            public string MAC;                // 00:06:77:BD:70:3E
            public string SubnetMask;         // 255.255.255.0
            public string GateWay;            // 192.168.0.1
            public string Hostport;           // AIC400 = 2112, NAV300 = 80
            public string DeviceType;         // "AIC400HDTSRP_V1"
            public string FirmWareVersion;    // 4.0.6.8R
            public string SerialNumber;       // 1030340
            public string LocationName;       // We have had no luck decoding this...!
            public bool HAsDHCPclient;        // true or false
            public bool DHCPenabled;          // true or false
            public bool DHCPisReadOnly;       // true or false
            /// <summary>
            /// This starts as "Not available" and stays so unless something later fills it in, so
            /// an unknown order number never shows up as null.
            /// </summary>
            public string Ordernumber = "Not available"; // works for some devices, others need login
            /// <summary>
            /// The whole reply is kept here so that fields not mapped above can still be read
            /// later.
            /// </summary>
            public string RAWxmlString;       // full XML dump of UDP discovery message
            
        }
        /// <summary>
        /// Describes one local network adapter. AdapterSpeed is a long, so a fast link speed fits
        /// without overflow.
        /// </summary>
        public class NICinfo
        {
            public string Adaptername;
            public string IPaddress;
            public string MACaddress;
            public string NICtype;
            public bool DHCPenabled;
            public bool AdapterActive;
            public long AdapterSpeed;
            public string SubnetMask;
        }
        /// <summary>
        /// Holds the fields of a DHCP message in the order they go on the wire, followed by the
        /// options area. Addresses are kept as dotted strings and must be turned into 4 bytes each
        /// when a packet is built.
        /// </summary>
        public class DHCPStruct
        {
            //******DHCP message field 'op' (1 byte)******//
            public enum _OpCode : int
            {
                Request = 0x01,
                Reply = 0x02
            }

            public enum _HType : int
            {
                Ethernet10Mb = 1, //Ethernet (10Mb)
                IEEE802Network = 6, //IEEE 802 Networks
                ARCNET = 7, //ARCNET
                LocalTalk = 11, //LocalTalk
                LocalNet = 12, //LocalNet (IBM PCNet or SYTEK LocalNET)
                SMDS = 14, //Fddi Fibre Distributed Data Interface
                FrameRealy = 15, //Frame Relay
                AsynchronousTransferMode1 = 16, //ATM AsynchronousTransferMode
                HDLC = 17, //HDLC (Highspeed Data Link Control)
                FibreChannel = 18, //Fibre_Channel
                AsynchronousTransferMode2 = 19, //ATM (Asynchronous Transmission Mode)
                SerialLine = 20 //Serial Line
            }
            /// <summary>
            /// The value 0x0080 is the broadcast bit as it sits in the low byte of a little-endian
            /// short. If the flags are written big-endian, the bytes have to be swapped first or
            /// the bit lands in the wrong place.
            /// </summary>
            public enum _Flags : int
            {
                IPknown = 0x0000,
                IPunknow = 0x0080
            }
            //******DHCP message field options******//
            //This is incomplete but has all the common ones that NORVATEC use
            public enum OptionCodes : int
            {
                /// <summary>
                /// Several codes share a value with an Undefined_ name, for example 150, 175, 208,
                /// 220, 224 and 255. Parsing a number, or calling ToString on it, may give either
                /// name for these. Some numbers, such as 158, 178, 214, 222 and 225, have no name,
                /// so Enum.IsDefined is false for them.
                /// </summary>
                Pad = 0,
                Subnet_Mask = 1,
                Time_Offset_deprecated = 2,
                Router = 3,
                Time_Server = 4,
                Name_Server = 5,
                Domain_Name_Server = 6,
                Log_Server = 7,
                Quote_Server = 8,
                LPR_Server = 9,
                Impress_Server = 10,
                Resource_Location_Server = 11,
                Host_Name = 12,
                Boot_File_Size = 13,
                Merit_Dump_File = 14,
                Domain_Name = 15,
                Swap_Server = 16,
                Root_Path = 17,
                Extensions_Path = 18,
                IP_Forwarding_enable_disable = 19,
                Non_local_Source_Routing_enable_disable = 20,
                Policy_Filter = 21,
                Maximum_Datagram_Reassembly_Size = 22,
                Default_IP_TTL = 23,
                Path_MTU_Aging_Timeout = 24,
                Path_MTU_Plateau_Table = 25,
                Interface_MTU = 26,
                All_Subnets_are_Local = 27,
                Broadcast_Address = 28,
                Perform_Mask_Discovery = 29,
                Mask_supplier = 30,
                Perform_router_discovery = 31,
                Router_solicitation_address = 32,
                Static_routing_table = 33,
                Trailer_encapsulation = 34,
                ARP_cache_timeout = 35,
                Ethernet_encapsulation = 36,
                Default_TCP_TTL = 37,
                TCP_keepalive_interval = 38,
                TCP_keepalive_garbage = 39,
                Network_Information_Service_Domain = 40,
                Network_Information_Servers = 41,
                NTP_servers = 42,
                Vendor_specific_information = 43,
                NetBIOS_over_TCP_IP_name_server = 44,
                NetBIOS_over_TCP_IP_Datagram_Distribution_Server = 45,
                NetBIOS_over_TCP_IP_Node_Type = 46,
                NetBIOS_over_TCP_IP_Scope = 47,
                X_Window_System_Font_Server = 48,
                X_Window_System_Display_Manager = 49,
                Requested_IP_Address = 50,
                IP_address_lease_time = 51,
                Option_overload = 52,
                DHCP_message_type = 53,
                Server_identifier = 54,
                Parameter_request_list = 55,
                Message = 56,
                Maximum_DHCP_message_size = 57,
                Renew_time_value = 58,
                Rebinding_time_value = 59,
                Class_identifier = 60,
                Client_identifier = 61,
                NetWare_IP_Domain_Name = 62,
                NetWare_IP_information = 63,
                Network_Information_Service_Domain2 = 64,
                Network_Information_Service_Servers = 65,
                TFTP_server_name = 66,
                Bootfile_name = 67,
                Mobile_IP_Home_Agent = 68,
                Simple_Mail_Transport_Protocol_Server = 69,
                Post_Office_Protocol_Server = 70,
                Network_News_Transport_Protocol_Server = 71,
                Default_World_Wide_Web_Server = 72,
                Default_Finger_Server = 73,
                Default_Internet_Relay_Chat_Server = 74,
                StreetTalk_Server = 75,
                StreetTalk_Directory_Assistance_Server = 76,
                User_Class_Information = 77,
                SLP_Directory_Agent = 78,
                SLP_Service_Scope = 79,
                Rapid_Commit = 80,
                FQDN_Fully_Qualified_Domain_Name = 81,
                Relay_Agent_Information = 82,
                Internet_Storage_Name_Service = 83,
                Undefined_84 = 84,
                NDS_servers = 85,
                NDS_tree_name = 86,
                NDS_context = 87,
                BCMCS_Controller_Domain_Name_list = 88,
                BCMCS_Controller_IPv4_address_list = 89,
                Authentication = 90,
                client_last_transaction_time = 91,
                associated_ip = 92,
                Client_System_Architecture_Type = 93,
                Client_Network_Interface_Identifier = 94,
                LDAP_Lightweight_Directory_Access_Protocol = 95,
                Undefined_96 = 96,
                Client_Machine_Identifier = 97,
                Open_Groups_User_Authentication = 98,
                GEOCONF_CIVIC = 99,
                IEEE_10031_TZ_String = 100,
                Reference_to_the_TZ_Database = 101,
                Undefined_102 = 102,
                Undefined_103 = 103,
                Undefined_104 = 104,
                Undefined_105 = 105,
                Undefined_106 = 106,
                Undefined_107 = 107,
                Undefined_108 = 108,
                Undefined_109 = 109,
                Undefined_110 = 110,
                Undefined_111 = 111,
                NetInfo_Parent_Server_Address = 112,
                NetInfo_Parent_Server_Tag = 113,
                URL = 114,
                Undefined_115 = 115,
                Auto_Configure = 116,
                Name_Service_Search = 117,
                Subnet_Selection = 118,
                DNS_domain_search_list = 119,
                SIP_Servers_DHCP_Option = 120,
                Classless_Static_Route_Option = 121,
                CCC_CableLabs_Client_Configuration = 122,
                GeoConf = 123,
                Vendor_Identifying_Vendor_Class = 124,
                Vendor_Identifying_Vendor_Specific = 125,
                Undefined_126 = 126,
                Undefined_127 = 127,
                TFTP_Server_IP_address = 128,
                Call_Server_IP_address = 129,
                Discrimination_string = 130,
                Remote_statistics_server_IP_address = 131,
                _8021P_VLAN_ID = 132,
                _8021Q_L2_Priority = 133,
                Diffserv_Code_Point = 134,
                HTTP_Proxy_for_phone_specific_applications = 135,
                PANA_Authentication_Agent = 136,
                LoST_Server = 137,
                CAPWAP_Access_Controller_addresses = 138,
                OPTION_IPv4_Address_MoS = 139,
                OPTION_IPv4_FQDN_MoS = 140,
                SIP_UA_Configuration_Service_Domains = 141,
                OPTION_IPv4_Address_ANDSF = 142,
                OPTION_IPv6_Address_ANDSF = 143,
                Undefined_144 = 144,
                Undefined_145 = 145,
                Undefined_146 = 146,
                Undefined_147 = 147,
                Undefined_148 = 148,
                Undefined_149 = 149,
                Undefined_150 = 150,
                TFTP_server_address = 150,
                status_code = 151,
                base_time = 152,
                start_time_of_state = 153,
                query_start_time = 154,
                query_end_time = 155,
                dhcp_state = 156,
                data_source = 157,
                Undefined_159 = 159,
                Undefined_160 = 160,
                Undefined_161 = 161,
                Undefined_162 = 162,
                Undefined_163 = 163,
                Undefined_164 = 164,
                Undefined_165 = 165,
                Undefined_166 = 166,
                Undefined_167 = 167,
                Undefined_168 = 168,
                Undefined_169 = 169,
                Undefined_170 = 170,
                Undefined_171 = 171,
                Undefined_172 = 172,
                Undefined_173 = 173,
                Undefined_174 = 174,
                Undefined_175 = 175,
                Etherboot_175 = 175,
                IP_Telephone = 176,
                Etherboot_177 = 177,
                Undefined_179 = 179,
                Undefined_180 = 180,
                Undefined_181 = 181,
                Undefined_182 = 182,
                Undefined_183 = 183,
                Undefined_184 = 184,
                Undefined_185 = 185,
                Undefined_186 = 186,
                Undefined_187 = 187,
                Undefined_188 = 188,
                Undefined_189 = 189,
                Undefined_190 = 190,
                Undefined_191 = 191,
                Undefined_192 = 192,
                Undefined_193 = 193,
                Undefined_194 = 194,
                Undefined_195 = 195,
                Undefined_196 = 196,
                Undefined_197 = 197,
                Undefined_198 = 198,
                Undefined_199 = 199,
                Undefined_200 = 200,
                Undefined_201 = 201,
                Undefined_202 = 202,
                Undefined_203 = 203,
                Undefined_204 = 204,
                Undefined_205 = 205,
                Undefined_206 = 206,
                Undefined_207 = 207,
                Undefined_208 = 208,
                pxelinuxmagic = 208,
                pxelinuxconfigfile_text = 209,
                pxelinuxpathprefix_text = 210,
                pxelinuxreboottime_unsigned_integer_32_bits = 211,
                OPTION_6RD = 212,
                OPTION_V4_ACCESS_DOMAIN = 213,
                Undefined_215 = 215,
                Undefined_216 = 216,
                Undefined_217 = 217,
                Undefined_218 = 218,
                Undefined_219 = 219,
                Undefined_220 = 220,
                Subnet_Allocation = 220,
                Virtual_Subnet_Selection = 221,
                Undefined_223 = 223,
                Undefined_224 = 224,
                Private_use = 224,
                Undefined_226 = 226,
                Undefined_227 = 227,
                Undefined_228 = 228,
                Undefined_229 = 229,
                Undefined_230 = 230,
                Undefined_231 = 231,
                Undefined_232 = 232,
                Undefined_233 = 233,
                Undefined_234 = 234,
                Undefined_235 = 235,
                Undefined_236 = 236,
                Undefined_237 = 237,
                Undefined_238 = 238,
                Undefined_239 = 239,
                Undefined_240 = 240,
                Undefined_241 = 241,
                Undefined_242 = 242,
                Undefined_243 = 243,
                Undefined_244 = 244,
                Undefined_245 = 245,
                Undefined_246 = 246,
                Undefined_247 = 247,
                Undefined_248 = 248,
                Undefined_249 = 249,
                Undefined_250 = 250,
                Undefined_251 = 251,
                Undefined_252 = 252,
                Undefined_253 = 253,
                Undefined_254 = 254,
                Undefined_255 = 255,
                /// <summary>
                /// _End is 255 and marks the end of the options list. It shares its value with
                /// Undefined_255, so test it as a number.
                /// </summary>
                _End = 255
            }
            /// <summary>
            /// These numbers are the values carried in option 53 (DHCP_message_type).
            /// </summary>
            public enum DHCPMessageType : int
            {
                DHCPDiscover = 1,
                DHCPOffer = 2,
                DHCPRequest = 3,
                DHCPDecline = 4,
                DHCPACK = 5,
                DHCPNACK = 6,
                DHCPRelease = 7,
                DHCPInformal = 8
            }

            //*****DHCP message******//
            public _OpCode OpCode = _OpCode.Reply; //1-byte Message op code/message type. 1 - BOOTREQUEST, 2 - BOOTREPLY
            public _HType Htype = _HType.Ethernet10Mb; //1-byte Hardware address type, see ARP section in "Assigned Numbers" RFC; e.g., '1' = 10mb ethernet. 
            /// <summary>
            /// Hlen and Hops are ints in this class but take one byte each on the wire, so values
            /// must stay between 0 and 255.
            /// </summary>
            public int Hlen; //1-byte Hardware address length (e.g.  '6' for 10mb ethernet).
            public int Hops; //1-byte  Client sets to zero, optionally used by gateways in cross-gateway booting. 
            /// <summary>
            /// This is a string here but takes 4 bytes in the packet. It needs converting both when
            /// a packet is built and when one is parsed.
            /// </summary>
            public string XID = ""; //4-byte Transaction ID, a random number, used to match this boot request with the responses it generates.
            public short Secs; //2-byte Filled in by client, seconds elapsed since client started trying to boot. The value is 0 until DHCPDISCOVER or DHCPREQUEST is sent.
            /// <summary>
            /// The default sets the broadcast flag, which asks for the reply to be broadcast
            /// because the client may not have an IP address yet.
            /// </summary>
            public _Flags Flags = _Flags.IPunknow; //2-byte Flags (16 bits):   The leftmost bit of the flags field is defined as the BROADCAST (B) flag, indicating that the IP datagram containing the BOOTP reply should be sent as a broadcast (destination IP = 255.255.255.255) (useful for clients that do not yet know their configured IP address). The remainder of the flags field is reserved, and must be set to zero by both clients and servers. Leftmost bit represents the least significant bit (i.e., the low-order bit of the (16 bits).
            // Client-side fields:  The IP address, if any, the client is currently using. If the client does not use an IP address, these fields are set to zero.
            public string ClAddr = "0.0.0.0"; //If the client does not use an IP address, these fields are set to zero.
            public string YiAddr = "0.0.0.0"; //'Your (client) IP address'. This field is filled in by the server.
            public string SiAddr = "0.0.0.0"; //'Server IP address'. IP address of server to use in next step of client's boot sequence, e.g. BOOTP step. Filled in by server. 
            public string GiAddr = "0.0.0.0"; //'Gateway IP address'. IP address of gateway, filled in by client (only if doing cross-gateway booting). 
            public string ChAddr = "0.0.0.0"; //Hardware address of client, e.g., Ethernet MAC address (as per ARP RFC).
            /// <summary>
            /// Ten zero bytes follow a 6-byte MAC address to fill the 16-byte chaddr field, since 6
            /// + 10 = 16. A longer hardware address needs less padding.
            /// </summary>
            public byte[] ChAddr_Padding = new byte[10]; //16 bytes allocated for hardware address - extra bytes should be zero
            public string SName = "";//64-byte null-terminated server host name (e.g. Server.Com)
            public string File = "";//128-byte filename (e.g. /tftpboot/unix.rom).  See chapters for BOOTP service and BOOTP file naming policies for more discussion on this.

            //////
            /// This is the variable length options that occurs after the standard DHCP structure.
            //////
            public _DHCPoptionsArray DHCPoptionsArr; //Tag = option code
            // This is the list of the Options we are sending. 
            public struct _DHCPoptionsArray
            {
                /// <summary>
                /// The four cookie bytes must come before the first option, in the order 99, 130,
                /// 83, 99. If they are missing, a receiver will not read what follows as DHCP
                /// options.
                /// </summary>
                public byte MagicCookie_1; // 99  this is the ASCII value of the char C
                public byte MagicCookie_2; // 130 this is the ASCII value of the char '‚' if using the Codepage 437
                public byte MagicCookie_3; // 83  this is the ASCII value of the char S
                public byte MagicCookie_4; // 99  this is the ASCII value of the char C
                public DHCP_single_option[] Telegrams;
            }

            //single_structure = Tag+Length+Value. Tag 1,2,3 are of length 4) Tag 4,5,6 are of length 8. Tag 7 occurs once. Size = 4+4+4+8+8+8+1 = 37 octets plus the size of the single_structure.
            public struct DHCP_single_option
            {
                //option codes http://en.wikipedia.org/wiki/Dynamic_Host_Configuration_Protocol#DHCP_Options
                //full list: http://www.iana.org/assignments/bootp-dhcp-parameters/bootp-dhcp-parameters.xml#options
                public OptionCodes OptionCode; //RFC3011 
                /// <summary>
                /// OptionLength is an int, but on the wire the length is one byte. It should match
                /// OptionData.Length and stay at 255 or below.
                /// </summary>
                public int OptionLength;
                public byte[] OptionData; // each field is defined in the RFC. only the desired options are coded.
            }
        }
        /// <summary>
        /// Holds just an address and MAC pair, as used in AutoNet.Online.
        /// </summary>
        public class NetInfo
        {
            public string IPaddress;
            public string MACaddress;
        }
        /// <summary>
        /// Online holds devices that have both an address and a MAC, while Offline holds plain
        /// strings only.
        /// </summary>
        public class AutoNet
        {
            public NetInfo[] Online;
            public string[] Offline;
        }
    }
}
