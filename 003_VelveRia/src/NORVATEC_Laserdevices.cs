/*
 * Data model for one decoded scan telegram from a laser measurement device, together with the
 * enums and channel types it uses. Scandata keeps every value in a public field. Each
 * underscore-prefixed property returns one of those fields, unchanged or as text, and carries
 * Category, DisplayName and Description attributes that property-grid style tools read through
 * System.ComponentModel. Distance and remission channels keep raw ushort samples next to scale and
 * angle fields. Calibrated_DistanceChannel holds its results as integer drawing points with their
 * limits.
 */
using System;
using System.Drawing;
using System.ComponentModel;

namespace VelveRia
{
    public class NORVATEC_Laserdevices
    {
        public NORVATEC_Laserdevices() { }

        /// <summary>
        /// Because this is a struct, a copy duplicates every field, but the DataPoints arrays
        /// inside the channel slots are shared, so a sample changed through one copy also shows in
        /// the other. A default value has zero counts, false flags and null strings.
        /// </summary>
        public struct Scandata
        {
            [Category("Error Handling")]
            [DisplayName("Error_Occured")]
            [Description("Is True if an error caused the function to premature abort")]
            public bool _Error_Occured { get { return Error_Occured; } }
            [Category("Error Handling")]
            [DisplayName("Error_section")]
            [Description("Discribes the error that caused the function to abort")]
            public String _Error_section { get { return Error_section; } }
            [Category("Telegram header")]
            [DisplayName("Versionumber")]
            [Description("For detecting format changes by the version. Version is always 1 up to now")]
            public ushort _Versionnumber { get { return Versionnumber; } }
            [Category("Device Information")]
            [DisplayName("DeviceNumber")]
            [Description("Defined with SOPAS")]
            public ushort _Devicenumber { get { return DeviceNumber; } }
            [Category("Device Information")]
            [DisplayName("DeviceSerialNumber")]
            [Description("Defined in facotry")]
            public uint _DeviceSerialNumber { get { return DeviceSerialNumber; } }
            [Category("Device Information")]
            [DisplayName("DeviceStatus")]
            [Description("00=OK 01=Error 02=Polution Waring 04=Polution Error")]
            public DeviceStatus _DeviceStatus { get { return DeviceStatus; } }
            [Category("Status Info")]
            [DisplayName("TelegramCounter")]
            [Description("Counter starting with first measured value after reaching the highest number")]
            public uint _TelegramCounter { get { return TelegramCounter; } }
            [Category("Status Info")]
            [DisplayName("ScanCounter")]
            [Description("Counter starting with first measured value after reaching the highest number")]
            public ushort _ScanCounter { get { return Scancounter; } }
            [Category("Status Info")]
            [DisplayName("Time_Since_Startup")]
            [Description("Counting the time since power up the device; starting with 0. In the output telegram this is the time at the zero index (-14°) before the measurement itself starts.")]
            public String _TimeSinceStartup
            {
                get
                {
                    // Days come first, then hours:minutes:seconds/milliseconds/microseconds, with
                    // no zero padding and no Years. For example, Days 2, Hours 3, Minutes 4,
                    // Seconds 5, Milliseconds 6 and Microseconds 7 give "2 days - 3:4:5/6/7".
                    return string.Format("{0} days - {1}:{2}:{3}/{4}/{5}", Time_Since_Startup.Days, Time_Since_Startup.Hours, Time_Since_Startup.Minutes, Time_Since_Startup.Seconds, Time_Since_Startup.Milliseconds, Time_Since_Startup.Microseconds);
                }
            }
            [Category("Status Info")]
            [DisplayName("Time_of_Transmission")]
            [Description("Time in μs when the complete scan is transmitted to the buffer for data output; starting with 0 at scanner boot up.")]
            public uint _Time_of_Transmission { get { return Time_of_Transmission; } }
            [Category("Status Info - Inputs")]
            [DisplayName("Input1_Status")]
            [Description("The Status of input 1")]
            public bool _Input1_Status { get { return Input1_Status; } }
            [Category("Status Info - Inputs")]
            [DisplayName("Input2_Status")]
            [Description("The Status of input 2")]
            public bool _Input2_Status { get { return Input2_Status; } }
            [Category("Status Info - Inputs")]
            [DisplayName("Input3_Status")]
            [Description("The Status of input 3")]
            public bool _Input3_Status { get { return Input3_Status; } }
            [Category("Status Info - Inputs")]
            [DisplayName("Input4_Status")]
            [Description("The Status of input 4")]
            public bool _Input4_Status { get { return Input4_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output1_Status")]
            [Description("The Status of Output 1")]
            public bool _Output1_Status { get { return Output1_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output2_Status")]
            [Description("The Status of Output 2")]
            public bool _Output2_Status { get { return Output2_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output3_Status")]
            [Description("The Status of Output 3")]
            public bool _Output3_Status { get { return Output3_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output4_Status")]
            [Description("The Status of Output 4")]
            public bool _Output4_Status { get { return Output4_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output5_Status")]
            [Description("The Status of Output 5")]
            public bool _Output5_Status { get { return Output5_Status; } }
            [Category("Status Info - Outputs")]
            [DisplayName("Output6_Status")]
            [Description("The Status of Output 6")]
            public bool _Output6_Status { get { return Output6_Status; } }
            [Category("Frequencies")]
            [DisplayName("Scan_Frequency")]
            [Description("Output in 1/100Hz")]
            public String _ScanFrequency { get { return Scan_Frequency.ToString(); } }
            [Category("Frequencies")]
            [DisplayName("Measurement_Frequency")]
            [Description("Inverse of the time between two measurement shots (in 100Hz) example: 50Hz,0,5° Resolution=720 shots/20ms=36 kHz")]
            public uint _Measurement_Frequency { get { return Measurement_Frequency; } }
            [Category("Encoder")]
            [DisplayName("Amount_of_Encoder")]
            [Description("Amount of encoders configured")]
            public int _Amount_of_encoder { get { return Amount_of_Encoder; } }
            [Category("Encoder")]
            [DisplayName("Encoder_position")]
            [Description("Info in Ticks")]
            public uint _Encoder_position { get { return Encoder_Position; } }
            [Category("Encoder")]
            [DisplayName("TicksPerMM")]
            [Description("Belt speed in mm/sec (depending on the SOPAS settings for ticks/mm)")]
            public String _TicksPerMM { get { return Encoder_TicksPerMM.ToString(); } }
            [Category("Measurement types")]
            [DisplayName("Amount_of_Distance_channels")]
            [Description("Amount of distance channels in the telegram")]
            public int _Amount_of_Distance_channels { get { return Amount_of_Distance_channels; } }
            [Category("Measurement types")]
            [DisplayName("Amount_of_Remission_Channels")]
            [Description("Amount of remission channels in the telegram")]
            public int _Amount_of_Remission_channels { get { return Amount_of_Remission_Channels; } }
            [Category("Device Information")]
            [DisplayName("DeviceName_transmitted")]
            [Description("Indicates wether the Devicename as set in SOPAS is being transmitted")]
            public bool _DeviceName_transmitted { get { return DeviceName_transmitted; } }
            [Category("Device Information")]
            [DisplayName("DeviceName_string")]
            [Description("If a devicename is transmit it will display here")]
            public String _DeviceName { get { return DeviceName_string; } }
            [Category("Device Information")]
            [DisplayName("Comment_transmitted")]
            [Description("Indicates wether the Commentstring as set in SOPAS is being transmitted")]
            public bool _Comment_transmitted { get { return Comment_transmitted; } }
            [Category("Device Information")]
            [DisplayName("Comment_string")]
            [Description("If a devicename is transmit it will display here")]
            public String _Comment_string { get { return Comment_string; } }
            /// <summary>
            /// Read back through _Error_Occured and _Error_section. They stay false and null unless
            /// whatever fills the struct sets them, and nothing here clears the other fields when
            /// they are set.
            /// </summary>
            public bool Error_Occured;
            public String Error_section;
            public ushort Versionnumber;
            public ushort DeviceNumber;
            public uint DeviceSerialNumber;
            public DeviceStatus DeviceStatus;
            /// <summary>
            /// TelegramCounter, a uint, reaches 4,294,967,295, while Scancounter, a ushort, tops
            /// out at 65,535, so code relating the two must allow for their different ranges.
            /// </summary>
            public uint TelegramCounter;
            public ushort Scancounter;
            public LMD_Time Time_Since_Startup;
            /// <summary>
            /// If this counts microseconds, as its property description says, a uint ends at
            /// 4,294,967,295 µs, about 71.6 minutes after boot.
            /// </summary>
            public uint Time_of_Transmission;
            public bool Input1_Status;
            public bool Input2_Status;
            public bool Input3_Status;
            public bool Input4_Status;
            public bool Output1_Status;
            public bool Output2_Status;
            public bool Output3_Status;
            public bool Output4_Status;
            public bool Output5_Status;
            public bool Output6_Status;
            /// <summary>
            /// Stored as the enum, so the raw value in hundredths of a hertz goes in directly. For
            /// example, 2500 is _25Hz, and 2500 / 100 = 25 Hz.
            /// </summary>
            public Scanfrequencies Scan_Frequency;
            public uint Measurement_Frequency;
            public int Amount_of_Encoder;
            public uint Encoder_Position;
            public uint Encoder_TicksPerMM;
            public int Amount_of_Distance_channels;
            /// <summary>
            /// There are five fixed slots. DistanceChannel is a struct, so each slot always exists,
            /// and an unused one has null DataPoints and zero counts. Nothing here ties
            /// Amount_of_Distance_channels to how many slots are filled.
            /// </summary>
            public DistanceChannel Dist1;
            public DistanceChannel Dist2;
            public DistanceChannel Dist3;
            public DistanceChannel Dist4;
            public DistanceChannel Dist5;
            public int Amount_of_Remission_Channels;
            /// <summary>
            /// These remission slots behave like the distance slots: each always exists, and an
            /// unused one has null DataPoints and zero counts.
            /// </summary>
            public RemissionChannel RSSI1;
            public RemissionChannel RSSI2;
            public RemissionChannel RSSI3;
            public RemissionChannel RSSI4;
            public RemissionChannel RSSI5;
            /// <summary>
            /// Position, rotation, the channel slots, the time stamp and the event info fields have
            /// no wrapper property. Tools that list properties through TypeDescriptor therefore do
            /// not show them; only code that reads the fields sees them.
            /// </summary>
            public bool Position_Data_Available;
            public int X_position;
            public int Y_position;
            public int Z_position;
            public int X_rotation;
            public int Y_rotation;
            public int Z_rotation;
            public RotationTypes Rotation_Type;
            public bool DeviceName_transmitted;
            public String DeviceName_string;
            public bool Comment_transmitted;
            public String Comment_string;
            public bool TimeStamp_transmitted;
            /// <summary>
            /// The date parts are separate ushorts, not a DateTime, so nothing checks their range.
            /// Building a DateTime from a default value, with month 0, would throw
            /// ArgumentOutOfRangeException.
            /// </summary>
            public ushort TimeStamp_Year;
            public ushort TimeStamp_Month;
            public ushort TimeStamp_Day;
            public ushort TimeStamp_Hour;
            public ushort TimeStamp_Minute;
            public ushort TimeStamp_Second;
            public ulong TimeStamp_MicroSecond;
            public bool EventInfo_transmitted;
            public String EventInfo_type;
            public uint EventInfo_Encoder_position;
            public uint EventInfo_EventTime;
            public uint EventInfo_Encoder_Angle;
        }

        /// <summary>
        /// Values are in hundredths of a hertz, so each name's number is its value divided by 100,
        /// as in 7500 / 100 = 75 for _75Hz. Casting any other int is still legal; the result just
        /// has no name.
        /// </summary>
        public enum Scanfrequencies
        {
            _25Hz = 2500,
            _35Hz = 3500,
            _50Hz = 5000,
            _75Hz = 7500,
            _100Hz = 10000
        }

        /// <summary>
        /// Members start at 1, so a default-initialized DrawingTypes holds 0, which matches no
        /// member.
        /// </summary>
        public enum DrawingTypes
        {
            Scan1 = 1,
            Scan1_2 = 2,
            Scan1_2_3 = 3,
            Scan1_2_3_4 = 4,
            Scan1_2_3_4_5 = 5,
            All_Available = 6,
            Combined_Max = 7,
            Combined_Median = 8,
            Combined_Min = 9
        }

        /// <summary>
        /// none is 0, so a default Scandata reports Rotation_Type as none.
        /// </summary>
        public enum RotationTypes
        {
            none = 0,
            pitch = 1,
            rollin = 2,
            free = 3
        }

        /// <summary>
        /// Each value is a single bit, but there is no [Flags] attribute, so ToString prints a
        /// combined value such as 3 as "3" rather than as member names.
        /// </summary>
        public enum DeviceStatus
        {
            OK = 0x00,
            Err = 0x01,
            Pollution_Warning = 0x02,
            Pollution_Error = 0x04
        }

        /// <summary>
        /// Raw samples are ushort, from 0 to 65,535. Amount_of_points is separate from
        /// DataPoints.Length, and nothing here keeps the two equal.
        /// </summary>
        public struct DistanceChannel
        {
            public string Channelname;
            public double ScaleFactor;
            public double ScaleFactor_Offset;
            public int StartAngle;
            public double InterBeamAngle_Degrees;
            public int Amount_of_points;
            public ushort[] DataPoints;
        }

        /// <summary>
        /// It has the same fields as DistanceChannel, but it is a separate type, so a value of one
        /// cannot be assigned to the other.
        /// </summary>
        public struct RemissionChannel
        {
            public string Channelname;
            public double ScaleFactor;
            public double ScaleFactor_Offset;
            public int StartAngle;
            public double InterBeamAngle_Degrees;
            public int Amount_of_points;
            public ushort[] DataPoints;
        }

        /// <summary>
        /// Years is stored, but _TimeSinceStartup leaves it out of its text.
        /// </summary>
        public struct LMD_Time
        {
            public int Years;
            public int Days;
            public int Hours;
            public int Minutes;
            public int Seconds;
            public int Milliseconds;
            public int Microseconds;
        };

        /// <summary>
        /// The results are System.Drawing.Point values, so every coordinate is an int. Xmin through
        /// Ymax sit beside the array, and nothing here computes them from it.
        /// </summary>
        public struct Calibrated_DistanceChannel
        {
            public String Channelname;
            //for pitching
            public int Scanner_X_offset_used;
            public int Scanner_Y_offset_used;
            //for rollin
            public double Scanner_Rotation_used;
            
            //always
            public Point[] DataPoints;
            public int Xmin;
            public int Xmax;
            public int Ymin;
            public int Ymax;
        }
    };
}
