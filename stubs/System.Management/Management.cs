// Stands in for WMI's System.Management (Windows only): a WQL "SELECT * FROM <class>" query answered from this
// machine's own state. Win32_NetworkAdapterConfiguration: one object per network interface (IPEnabled, IPAddress,
// IPSubnet), from System.Net.NetworkInformation. Another class is refused as WMI refuses an unknown one.
// A query through a ManagementScope (e.g. \\host\root\OnGuard) is answered from the local store in Store.cs.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace System.Management
{
	[Serializable]
	public class ManagementException : SystemException
	{
		public ManagementException(string message) : base(message) { }
		protected ManagementException(Runtime.Serialization.SerializationInfo info, Runtime.Serialization.StreamingContext context) : base(info, context) { }
	}

	[Serializable]
	public class ManagementBaseObject : IDisposable
	{
		internal readonly Dictionary<string, object> _props;
		internal string _class;
		internal ManagementBaseObject(Dictionary<string, object> props, string className = "")
		{
			_props = new Dictionary<string, object>(props, StringComparer.OrdinalIgnoreCase);
			_class = className;
		}
		public object this[string propertyName]
		{
			get => _props.TryGetValue(propertyName, out var o) ? o : throw new ManagementException("Not found ");
			set => _props[propertyName] = value;
		}
		public virtual ManagementPath ClassPath => new ManagementPath(_class);
		public PropertyDataCollection Properties => new PropertyDataCollection(_props.Select(kv => new PropertyData(kv.Key, kv.Value, _class)));
		public QualifierDataCollection Qualifiers => new QualifierDataCollection();
		public void Dispose() { }
	}

	[Serializable]
	public class ManagementObject : ManagementBaseObject
	{
		[NonSerialized] internal ManagementScope _scope;
		internal ManagementObject(Dictionary<string, object> props, string className = "", ManagementScope scope = null) : base(props, className) { _scope = scope; Path = new ManagementPath(className); }
		public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(new Dictionary<string, object>())
		{
			_scope = scope;
			Path = path;
			var p = path.ParseKey();
			if (p.Value != null)
			{
				var found = scope.Store().Find(path.ClassName, p.Key, p.Value);
				if (found == null) throw new ManagementException("Not found ");
				foreach (var kv in found) _props[kv.Key] = kv.Value;
			}
		}
		public ManagementPath Path { get; private set; }
		public override ManagementPath ClassPath => new ManagementPath(Path.ClassName);
		public ManagementPath Put() => Put(new PutOptions());
		public ManagementPath Put(PutOptions options)
		{
			Path = _scope.Store().Put(Path.ClassName, _props, options.Type, _scope);
			return Path;
		}
		public void Delete() => _scope.Store().Delete(Path.ClassName, _props);
		public ManagementBaseObject GetMethodParameters(string methodName) => new ManagementBaseObject(new Dictionary<string, object>(), "__PARAMETERS");
		public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
		{
			_scope.Store().Invoke(Path.ClassName, methodName, _props, inParameters?._props);
			// ReturnValue is always 0 and no out parameters come back, whatever the store did,
			// while WMI returns the provider's own result object.
			return new ManagementBaseObject(new Dictionary<string, object> { ["ReturnValue"] = 0 }, "__PARAMETERS");
		}
	}

	public class ManagementClass : ManagementObject
	{
		public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(scope, new ManagementPath(path.ClassName), options) { }
		public ManagementObject CreateInstance() => new ManagementObject(_scope.Store().Blank(Path.ClassName), Path.ClassName, _scope);
		public new PropertyDataCollection Properties => new PropertyDataCollection(_scope.Store().Blank(Path.ClassName).Select(kv => new PropertyData(kv.Key, null, Path.ClassName)));
	}

	public class InvokeMethodOptions { }
	public class ObjectGetOptions { }
	public enum PutType { None = 0, UpdateOnly = 1, CreateOnly = 2, UpdateOrCreate = 3 }
	public class PutOptions { public PutType Type { get; set; } = PutType.UpdateOrCreate; }
	public class EnumerationOptions { public int BlockSize { get; set; } = 1; public bool Rewindable { get; set; } = true; }

	public class PropertyData
	{
		internal PropertyData(string name, object value, string origin) { Name = name; Value = value; Origin = origin; }
		public string Name { get; }
		public object Value { get; }
		public string Origin { get; }
		public QualifierDataCollection Qualifiers => new QualifierDataCollection();
	}

	public class PropertyDataCollection : IEnumerable
	{
		private readonly List<PropertyData> _items;
		internal PropertyDataCollection(IEnumerable<PropertyData> items) { _items = items.ToList(); }
		public PropertyData this[string propertyName] => _items.FirstOrDefault(p => p.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase)) ?? throw new ManagementException("Not found ");
		public PropertyDataEnumerator GetEnumerator() => new PropertyDataEnumerator(_items);
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
		public class PropertyDataEnumerator : IEnumerator
		{
			private readonly List<PropertyData> _items; private int _i = -1;
			internal PropertyDataEnumerator(List<PropertyData> items) { _items = items; }
			public PropertyData Current => _items[_i];
			object IEnumerator.Current => Current;
			public bool MoveNext() => ++_i < _items.Count;
			public void Reset() { _i = -1; }
		}
	}

	// The store keeps no qualifiers: every collection is empty, and asking for one is refused as WMI refuses a missing one.
	public class QualifierData { public string Name { get; internal set; } public object Value { get; internal set; } }
	public class QualifierDataCollection : IEnumerable
	{
		public QualifierData this[string qualifierName] => throw new ManagementException("Not found ");
		public QualifierDataEnumerator GetEnumerator() => new QualifierDataEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
		public class QualifierDataEnumerator : IEnumerator
		{
			public QualifierData Current => throw new InvalidOperationException();
			object IEnumerator.Current => Current;
			public bool MoveNext() => false;
			public void Reset() { }
		}
	}

	public class ManagementObjectCollection : IEnumerable, IDisposable
	{
		private readonly List<ManagementObject> _items;
		internal ManagementObjectCollection(List<ManagementObject> items) { _items = items; }
		public int Count => _items.Count;
		public IEnumerator GetEnumerator() => _items.GetEnumerator();
		public void Dispose() { }
	}

	public class ObjectQuery
	{
		public ObjectQuery(string query) { QueryString = query; }
		public string QueryString { get; set; }
	}
	public class EventQuery : ObjectQuery { public EventQuery(string query) : base(query) { } }

	public class ManagementObjectSearcher : IDisposable
	{
		private readonly string _query;
		private readonly ManagementScope _scope;
		public ManagementObjectSearcher(string queryString) { _query = queryString; }
		public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) { _scope = scope; _query = query.QueryString; }
		/// <summary>
		/// The options are ignored: the result is a list that can be walked any number of times,
		/// even where WMI with Rewindable false allows only one pass.
		/// </summary>
		public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query, EnumerationOptions options) : this(scope, query) { }
		public void Dispose() { }

		public ManagementObjectCollection Get()
		{
			if (_scope != null)
				return new ManagementObjectCollection(_scope.Store().Select(_query).Select(r => new ManagementObject(r.Value, r.Key, _scope)).ToList());
			// Only the word after FROM is used. A WHERE clause is ignored, so every interface is
			// returned, where WMI filters by the condition.
			var words = _query.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
			int i = Array.FindIndex(words, w => w.Equals("FROM", StringComparison.OrdinalIgnoreCase));
			string cls = i >= 0 && i + 1 < words.Length ? words[i + 1] : "";
			if (!cls.Equals("Win32_NetworkAdapterConfiguration", StringComparison.OrdinalIgnoreCase))
				throw new ManagementException("Invalid class");
			var items = new List<ManagementObject>();
			foreach (var ni in NetworkInterface.GetAllNetworkInterfaces())
			{
				var addrs = ni.GetIPProperties().UnicastAddresses.OrderBy(a => a.Address.AddressFamily == AddressFamily.InterNetwork ? 0 : 1).ToList();
				// Only these three properties exist, so reading any other, such as a description
				// or MAC address, throws Not found, unlike the WMI class, which has many more.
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
