// Stand-in for System.Management (WMI), which Mono does not implement (ManagementObjectSearcher.Get
// throws): a Win32_PnPEntity query answers one entity per serial port of this machine, named
// "Serial port (<port>)"; any other query answers none. Only the members the plug-in uses.
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private readonly string query;

        public ManagementObjectSearcher(string query)
        {
            this.query = query;
        }

        public ManagementObjectCollection Get()
        {
            IEnumerable<string> ports = query.IndexOf("Win32_PnPEntity", StringComparison.OrdinalIgnoreCase) >= 0
                ? SerialPort.GetPortNames() : new string[0];
            return new ManagementObjectCollection(ports.Select(p => new ManagementBaseObject("Serial port (" + p + ")")).ToList());
        }
    }

    public class ManagementObjectCollection : IEnumerable<ManagementBaseObject>
    {
        private readonly List<ManagementBaseObject> objects;

        internal ManagementObjectCollection(List<ManagementBaseObject> objects)
        {
            this.objects = objects;
        }

        public IEnumerator<ManagementBaseObject> GetEnumerator() => objects.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ManagementBaseObject
    {
        public PropertyDataCollection Properties { get; } = new PropertyDataCollection();

        internal ManagementBaseObject(string name)
        {
            Properties.values["Name"] = name;
        }
    }

    public class PropertyDataCollection
    {
        internal readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public PropertyData this[string name] => new PropertyData { Value = values.TryGetValue(name, out object v) ? v : null };
    }

    public class PropertyData
    {
        public object Value { get; internal set; }
    }
}
