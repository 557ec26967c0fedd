// Stands in for WMI's System.Management (Windows only): a WQL "SELECT * FROM <class>" query answered from this
// machine's own state. Win32_NetworkAdapterConfiguration: one object per network interface (IPEnabled, IPAddress,
// IPSubnet), from System.Net.NetworkInformation. Another class is refused as WMI refuses an unknown one.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace System.Management
{
	public class ManagementException : SystemException
	{
		public ManagementException(string message) : base(message) { }
	}

	public class ManagementBaseObject
	{
		private readonly Dictionary<string, object> _props;
		internal ManagementBaseObject(Dictionary<string, object> props) { _props = props; }
		public object this[string propertyName] => _props.TryGetValue(propertyName, out var o) ? o : throw new ManagementException("Not found");
	}

	public class ManagementObject : ManagementBaseObject
	{
		internal ManagementObject(Dictionary<string, object> props) : base(props) { }
	}

	public class ManagementObjectCollection : IEnumerable
	{
		private readonly List<ManagementObject> _items;
		internal ManagementObjectCollection(List<ManagementObject> items) { _items = items; }
		public int Count => _items.Count;
		public IEnumerator GetEnumerator() => _items.GetEnumerator();
	}

	public class ManagementObjectSearcher
	{
		private readonly string _query;
		public ManagementObjectSearcher(string queryString) { _query = queryString; }

		public ManagementObjectCollection Get()
		{
			var words = _query.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
			int i = Array.FindIndex(words, w => w.Equals("FROM", StringComparison.OrdinalIgnoreCase));
			string cls = i >= 0 && i + 1 < words.Length ? words[i + 1] : "";
			if (!cls.Equals("Win32_NetworkAdapterConfiguration", StringComparison.OrdinalIgnoreCase))
				throw new ManagementException("Invalid class");
			var items = new List<ManagementObject>();
			foreach (var ni in NetworkInterface.GetAllNetworkInterfaces())
			{
				var addrs = ni.GetIPProperties().UnicastAddresses.OrderBy(a => a.Address.AddressFamily == AddressFamily.InterNetwork ? 0 : 1).ToList();
				items.Add(new ManagementObject(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
				{
					["IPEnabled"] = ni.OperationalStatus == OperationalStatus.Up && addrs.Count > 0,
					["IPAddress"] = addrs.Select(a => a.Address.ToString()).ToArray(),
					["IPSubnet"] = addrs.Select(a => a.IPv4Mask?.ToString() ?? "").ToArray(),
				}));
			}
			return new ManagementObjectCollection(items);
		}
	}
}
