/*
 * Data holders for devices found on a network and for the parts of a DHCP packet. SOPAS_Discovery
 * keeps one device's network settings and identity as strings and flags. NORVATEC_DHCP mirrors the
 * fixed DHCP header fields, with addresses kept as text. It adds enums for the op code, hardware
 * type, flags, message type and option tags, plus structs for the four cookie bytes and a list of
 * tagged options. Nothing here parses or writes bytes. Both classes are reference types, so a
 * change made through one reference is seen through every other reference to the same instance.
 */
using System;

namespace VelveRia
{
    public class WelteRio
    {
        public WelteRio() { }

        /// <summary>
        /// This is the discovery data as it is transmitted by the NORVATEC laser devices
        /// </summary>
        public class SOPAS_Discovery
        {
            /// <summary>
            /// Every string starts null except Ordernumber, and all three bools start false, so a
            /// reader must handle null for any field that nobody set.
            /// </summary>
            public string IPaddress;
            public string MAC;
            public string SubnetMask;
            public string GateWay;
            public string Hostport;
            public string DeviceType;
            public string Ordernumber = "Not available";
            public string FirmWareVersion;
            public string SerialNumber;
            public string LocationName;
            public bool HAsDHCPclient;
            public bool DHCPenabled;
            public bool DHCPisReadOnly;
            /// <summary>
            /// Kept as its own text field, and nothing here keeps it consistent with the other
            /// fields of the instance.
            /// </summary>
            public string RAWxmlString;
        }

        /// <summary>
        /// This is the DHCP format as it is commonly defines in RFC2131 and RFC2132
        /// </summary>
        public class NORVATEC_DHCP
        {
            /// <summary>
            /// An op byte other than 1 or 2 can still be cast to this enum; the result just has no
            /// member name.
            /// </summary>
            public enum _OpCode
            {
                Request = 0x01, //Client request
                Reply = 0x02,   //Server reply
            }

            /// <summary>
            /// Each value is the number carried in the hardware-type byte. Ethernet10Mb, value 1,
            /// is the usual one for Ethernet, where the matching Hlen is 6.
            /// </summary>
            public enum _HType
            {
                Ethernet10Mb = 0x01,
                IEEE802Network = 0x06,
                ARCNET = 0x07,
                LocalTalk = 0x0B,
                LocalNet = 0x0C,
                SMDS = 0x0E,
                FrameRealy = 0x0F,
                AsynchronousTransferMode1 = 0x10,
                HDLC = 0x11,
                FibreChannel = 0x12,
                AsynchronousTransferMode2 = 0x13,
                SerialLine = 0x14
            }

            /// <summary>
            /// 0x80 sets only the high bit of a byte. With no other members and no [Flags]
            /// attribute, any other value prints as its number.
            /// </summary>
            public enum _Flags
            {
                IPknown = 0x00,
                IPunknow = 0x80
            }

            /// <summary>
            /// These are the values carried by option 53, DHCP_message_type. A plain lease exchange
            /// of discover, offer, request and acknowledge uses 1, 2, 3 and then 5.
            /// </summary>
            public enum DHCPMessageType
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

            /// <summary>
            /// Each member's value is the one-byte option tag, so any byte from 0 to 255 can be
            /// cast in. Six values have two names: 150, 175, 208, 220, 224 and 255. C# allows this
            /// and Enum.Parse by either name works, but which name ToString returns for such a
            /// value is not specified, so compare by value. 158, 178, 214, 222 and 225 have no
            /// member, so Enum.IsDefined returns false for them and ToString gives their digits.
            /// </summary>
            public enum OptionCodes
            {
                /// <summary>
                /// Pad and _End are the two tags that DHCP sends as a single byte, with no length
                /// or data after them.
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
                /// _End shares 255 with Undefined_255, so a switch can use only one of the two
                /// names as a case label; using both is a duplicate-label compile error.
                /// </summary>
                _End = 255
            }

            public struct DHCP_single_option
            {
                /// <summary>
                /// OptionLength is kept apart from OptionData.Length, and nothing here keeps them
                /// equal. On the wire the length is one byte, so 0 to 255, and Pad and _End carry
                /// none.
                /// </summary>
                public OptionCodes OptionCode;
                public int OptionLength;
                public byte[] OptionData;
            }

            public struct _DHCPoptionsArray
            {
                /// <summary>
                /// These are the four bytes that come before the option list in a DHCP packet. Each
                /// is its own field so their order is explicit, and all are 0 in a default value.
                /// </summary>
                public Byte MagicCookie_1;
                public Byte MagicCookie_2;
                public Byte MagicCookie_3;
                public Byte MagicCookie_4;
                /// <summary>
                /// Null in a default _DHCPoptionsArray, and DHCPoptionsArr below starts as that
                /// default, so the array must be allocated before options are stored.
                /// </summary>
                public DHCP_single_option[] Telegrams;
            }

            /// <summary>
            /// Hlen and Hops each occupy one byte in the DHCP header, range 0 to 255, but are held
            /// as int, so that range is not enforced here. Hlen is 6 for an Ethernet MAC address.
            /// </summary>
            public int Hlen;
            public int Hops;
            public Int16 Secs;
            /// <summary>
            /// Kept as text, empty by default, rather than as the four raw bytes of the header
            /// field.
            /// </summary>
            public string XID = "";
            /// <summary>
            /// A newly constructed instance describes a reply over hardware type 1 with the 0x80
            /// flag value, until a caller overwrites these three fields.
            /// </summary>
            public _OpCode OpCode = _OpCode.Reply;
            public _HType Htype = _HType.Ethernet10Mb;
            public _Flags Flags = _Flags.IPunknow;
            public string ClAddr = "0.0.0.0";
            public string YiAddr = "0.0.0.0";
            public string SiAddr = "0.0.0.0";
            public string GiAddr = "0.0.0.0";
            public string ChAddr = "0.0.0.0";
            /// <summary>
            /// With a six-byte Ethernet hardware address (Hlen 6), these ten bytes complete the
            /// 16-byte client hardware address field of the DHCP header: 6 + 10 = 16.
            /// </summary>
            public Byte[] ChAddr_Padding = new Byte[10];
            /// <summary>
            /// SName and File start empty. In the DHCP header they are fixed areas of 64 and 128
            /// bytes, padded with zero bytes.
            /// </summary>
            public string SName = "";
            public string File = "";
            /// <summary>
            /// This is a struct field, so it always exists. Its cookie bytes are 0 and its
            /// Telegrams array is null until something sets them.
            /// </summary>
            public _DHCPoptionsArray DHCPoptionsArr;
        }
    }
}
