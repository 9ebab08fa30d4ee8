// Stand-in for WMI's System.Management, which Mono does not implement (it throws
// NotImplementedException). It answers the two queries that getDevices makes, from a fixed
// table of stand-in USB devices: a hub, the "TiM" of the LibUsbDotNet stand-in, and a mouse.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private static readonly Dictionary<string, object>[] Entities =
        {
            Entity("USB Root Hub", "usbhub", @"USB\ROOT_HUB30\4&2A6C1F9&0&0", "{36fc9e60-c465-11cf-8056-444553540000}"),
            Entity("TiM", "WinUSB", @"USB\VID_0ABC&PID_1234\TIM0001", "{88bae032-5a81-49f0-bc3d-a4ff138216d6}"),
            Entity("USB Input Device", "HidUsb", @"USB\VID_046D&PID_C077\5&1B2C3D4&0&2", "{745a17a0-74d3-11d0-b6fe-00a0c90f57da}")
        };

        private readonly string _query;

        public ManagementObjectSearcher(string queryString)
        {
            _query = queryString;
        }

        private static Dictionary<string, object> Entity(string description, string service, string id, string classGuid)
        {
            return new Dictionary<string, object>
            {
                { "Description", description }, { "SERVICE", service }, { "DeviceID", id },
                { "PNPDeviceID", id }, { "CLASSGUID", classGuid }
            };
        }

        /// <summary>
        /// Only the controller query and the DeviceID lookup are understood; this stub throws
        /// ManagementException on any other WQL, whereas WMI would evaluate it.
        /// </summary>
        public ManagementObjectCollection Get()
        {
            const string controllerQuery = "Select * from Win32_USBControllerDevice";
            const string entityQuery = "Select * From Win32_PnPEntity Where DeviceID = '";
            if (string.Equals(_query, controllerQuery, StringComparison.OrdinalIgnoreCase))
            {
                // Dependent is the WMI path of the entity: the id quoted, its backslashes doubled.
                return new ManagementObjectCollection(Entities.Select(e => new ManagementObject(new Dictionary<string, object>
                {
                    { "Dependent", "\\\\STANDIN\\root\\cimv2:Win32_PnPEntity.DeviceID=\"" + ((string)e["DeviceID"]).Replace("\\", "\\\\") + "\"" }
                })));
            }
            if (_query.StartsWith(entityQuery, StringComparison.OrdinalIgnoreCase) && _query.EndsWith("'"))
            {
                string id = _query.Substring(entityQuery.Length, _query.Length - entityQuery.Length - 1).Replace("\\\\", "\\");
                return new ManagementObjectCollection(Entities.Where(e => (string)e["DeviceID"] == id).Select(e => new ManagementObject(e)));
            }
            throw new ManagementException("Invalid query");
        }
    }

    /// <summary>
    /// Unlike the WMI class, this collection has no Count and does not implement IDisposable.
    /// </summary>
    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> _items;

        internal ManagementObjectCollection(IEnumerable<ManagementObject> items)
        {
            _items = items.ToList();
        }

        public IEnumerator GetEnumerator()
        {
            return _items.GetEnumerator();
        }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> _properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            _properties = properties;
        }

        public object this[string propertyName]
        {
            get
            {
                object value;
                if (_properties.TryGetValue(propertyName, out value)) return value;
                throw new ManagementException("Not found");
            }
        }
    }

    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }
}
