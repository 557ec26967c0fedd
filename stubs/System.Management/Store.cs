// Stands in for WMI namespaces reached through a ManagementScope (System.Management, Windows only), e.g. the
// access-control host's \\<host>\root\OnGuard: each namespace of this machine is a DataSet file
// (<temp>/wmi-standin/<namespace>.xml), one table per class, one row per instance. A namespace is made as WMI makes
// one: an instance of __Namespace put into its parent (root always exists). Another machine is unreachable
// (RPC server unavailable). Put/Delete raise the __Instance*Event that this process's ManagementEventWatchers wait
// for; InvokeMethod keeps each call as an instance of "<class>_<method>" (the target's key and the in-parameters).
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;

namespace System.Management
{
	public enum AuthenticationLevel { Packet = 4 }

	public class ConnectionOptions
	{
		public string Username { get; set; }
		public string Password { get; set; }
		public AuthenticationLevel Authentication { get; set; }
	}

	public class ManagementPath
	{
		public ManagementPath(string path) { Path = path ?? ""; }
		public string Path { get; set; }
		public string RelativePath { get { int c = Path.IndexOf(':'); return c >= 0 ? Path.Substring(c + 1) : Path; } }
		public string ClassName
		{
			get
			{
				if (Path.IndexOf(':') < 0 && Path.Contains("\\")) return "";
				string s = RelativePath; int d = s.IndexOf('.');
				return d >= 0 ? s.Substring(0, d) : s;
			}
		}
		public override string ToString() => Path;
		internal KeyValuePair<string, string> ParseKey()
		{
			string s = RelativePath; int d = s.IndexOf('.'), e = s.IndexOf('=');
			if (Path.IndexOf(':') < 0 && Path.Contains("\\") || d < 0 || e < d) return new KeyValuePair<string, string>(null, null);
			return new KeyValuePair<string, string>(s.Substring(d + 1, e - d - 1), s.Substring(e + 1).Trim('"'));
		}
	}

	public class ManagementScope
	{
		/// <summary>
		/// Options are stored but never read here, so the credentials and the authentication level
		/// have no effect, whereas WMI uses them to authenticate a remote connection.
		/// </summary>
		public ManagementScope(string path, ConnectionOptions options) { Path = new ManagementPath(path); Options = options; }
		public ManagementPath Path { get; }
		public ConnectionOptions Options { get; }
		public bool IsConnected { get; private set; }
		public void Connect() { WmiStore.Open(Path.Path); IsConnected = true; }
		internal WmiStore Store() { if (!IsConnected) Connect(); return WmiStore.Open(Path.Path); }
	}

	public static class ManagementDateTimeConverter
	{
		public static string ToDmtfDateTime(DateTime date)
		{
			var off = date.Kind == DateTimeKind.Utc ? TimeSpan.Zero : TimeZoneInfo.Local.GetUtcOffset(date);
			int m = (int)off.TotalMinutes;
			return date.ToString("yyyyMMddHHmmss.ffffff", Globalization.CultureInfo.InvariantCulture) + (m < 0 ? "-" : "+") + Math.Abs(m).ToString("000");
		}
		public static DateTime ToDateTime(string dmtfDate)
		{
			var t = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", Globalization.CultureInfo.InvariantCulture);
			int m = dmtfDate.Length >= 25 ? int.Parse(dmtfDate.Substring(21, 4), Globalization.CultureInfo.InvariantCulture) : 0;
			return DateTime.SpecifyKind(t.AddMinutes(-m), DateTimeKind.Utc).ToLocalTime();
		}
	}

	public class EventWatcherOptions { public TimeSpan Timeout { get; set; } = TimeSpan.MaxValue; }
	public class ManagementEventArgs : EventArgs { }
	public class EventArrivedEventArgs : ManagementEventArgs
	{
		internal EventArrivedEventArgs(ManagementBaseObject e) { NewEvent = e; }
		public ManagementBaseObject NewEvent { get; }
	}
	public enum ManagementStatus { CallCanceled = unchecked((int)0x80041032) }
	public class StoppedEventArgs : ManagementEventArgs
	{
		internal StoppedEventArgs(ManagementStatus status) { Status = status; }
		public ManagementStatus Status { get; }
	}
	public delegate void EventArrivedEventHandler(object sender, EventArrivedEventArgs e);
	public delegate void StoppedEventHandler(object sender, StoppedEventArgs e);

	public class ManagementEventWatcher : ComponentModel.Component
	{
		private readonly ManagementScope _scope;
		private readonly EventWatcherOptions _options;
		private readonly BlockingCollection<ManagementBaseObject> _events = new BlockingCollection<ManagementBaseObject>();
		private readonly string _eventClass, _isa, _cond;
		private volatile bool _running;
		private WmiStore _store;
		public event EventArrivedEventHandler EventArrived;
		public event StoppedEventHandler Stopped;

		public ManagementEventWatcher(ManagementScope scope, EventQuery query, EventWatcherOptions options)
		{
			_scope = scope; _options = options ?? new EventWatcherOptions();
			var m = WmiStore.Wql.Match(query.QueryString);
			_eventClass = m.Groups[2].Value;
			string where = m.Groups[3].Value;
			var isa = Regex.Match(where, @"TargetInstance\s+ISA\s+'([^']+)'", RegexOptions.IgnoreCase);
			_isa = isa.Success ? isa.Groups[1].Value : null;
			if (isa.Success) where = Regex.Replace(where.Remove(isa.Index, isa.Length), @"^\s*AND\s+", "", RegexOptions.IgnoreCase);
			_cond = Regex.Replace(where, @"TargetInstance\.", "", RegexOptions.IgnoreCase).Trim();
		}

		private void Subscribe() { if (_store == null) { _store = _scope.Store(); _store.AddWatcher(this); } }

		public void Start()
		{
			Subscribe(); _running = true;
			new Thread(() =>
			{
				while (_running)
					if (_events.TryTake(out var e, 500)) EventArrived?.Invoke(this, new EventArrivedEventArgs(e));
			}) { IsBackground = true }.Start();
		}

		public void Stop()
		{
			_running = false;
			_store?.RemoveWatcher(this); _store = null;
			Stopped?.Invoke(this, new StoppedEventArgs(ManagementStatus.CallCanceled));
		}

		public ManagementBaseObject WaitForNextEvent()
		{
			Subscribe();
			int ms = _options.Timeout == TimeSpan.MaxValue ? -1 : (int)_options.Timeout.TotalMilliseconds;
			if (_events.TryTake(out var e, ms)) return e;
			throw new ManagementException("Timed out ");
		}

		internal void Offer(string kind, string cls, Dictionary<string, object> inst)
		{
			bool isInstanceEvent = _eventClass.StartsWith("__Instance", StringComparison.OrdinalIgnoreCase);
			if (isInstanceEvent)
			{
				if (!(_eventClass.Equals("__InstanceOperationEvent", StringComparison.OrdinalIgnoreCase) || _eventClass.Equals(kind, StringComparison.OrdinalIgnoreCase))) return;
				if (_isa == null || !_isa.Equals(cls, StringComparison.OrdinalIgnoreCase)) return;
			}
			else if (kind != "__InstanceCreationEvent" || !_eventClass.Equals(cls, StringComparison.OrdinalIgnoreCase)) return;
			if (_cond.Length > 0 && !WmiStore.Matches(inst, _cond)) return;
			var target = new ManagementBaseObject(inst, cls);
			_events.Add(isInstanceEvent ? new ManagementBaseObject(new Dictionary<string, object> { ["TargetInstance"] = target, ["TIME_CREATED"] = (ulong)DateTime.UtcNow.ToFileTimeUtc() }, kind) : target);
		}
	}

	internal class WmiStore
	{
		internal static readonly Regex Wql = new Regex(@"^\s*SELECT\s+(.+?)\s+FROM\s+(\S+)(?:\s+WHERE\s+(.*))?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
		private static readonly Dictionary<string, WmiStore> s_open = new Dictionary<string, WmiStore>();
		private readonly string _file, _machine, _ns;
		private DataSet _ds = new DataSet("wmi");
		private DateTime _stamp;
		private readonly List<ManagementEventWatcher> _watchers = new List<ManagementEventWatcher>();

		private WmiStore(string file, string machine, string ns) { _file = file; _machine = machine; _ns = ns; }

		private static string FileOf(string ns) => Path.Combine(Path.GetTempPath(), "wmi-standin", ns.Replace('\\', '_').ToLowerInvariant() + ".xml");

		private static bool IsThisMachine(string name)
		{
			if (name == "." || name.Equals("localhost", StringComparison.OrdinalIgnoreCase) || name.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase)) return true;
			try { return Dns.GetHostAddresses(name).All(IPAddress.IsLoopback); } catch (Exception) { return false; }
		}

		internal static WmiStore Open(string scopePath)
		{
			string p = scopePath.Trim().TrimEnd(':'), machine = ".";
			if (p.StartsWith("\\\\")) { int i = p.IndexOf('\\', 2); machine = i < 0 ? p.Substring(2) : p.Substring(2, i - 2); p = i < 0 ? "" : p.Substring(i + 1); }
			if (!IsThisMachine(machine)) throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
			string file = FileOf(p);
			lock (s_open)
			{
				if (!p.Equals("root", StringComparison.OrdinalIgnoreCase) && !File.Exists(file)) throw new ManagementException("Invalid namespace ");
				if (!s_open.TryGetValue(file, out var st)) s_open[file] = st = new WmiStore(file, machine, p);
				lock (st) if (File.Exists(file) && File.GetLastWriteTimeUtc(file) != st._stamp) { st._ds = new DataSet("wmi"); st._ds.ReadXml(file, XmlReadMode.ReadSchema); st._stamp = File.GetLastWriteTimeUtc(file); }
				return st;
			}
		}

		private void Save()
		{
			Directory.CreateDirectory(Path.GetDirectoryName(_file));
			_ds.WriteXml(_file, XmlWriteMode.WriteSchema);
			_stamp = File.GetLastWriteTimeUtc(_file);
		}

		internal void AddWatcher(ManagementEventWatcher w) { lock (_watchers) _watchers.Add(w); }
		internal void RemoveWatcher(ManagementEventWatcher w) { lock (_watchers) _watchers.Remove(w); }

		/// <summary>
		/// The key property is fixed by class name: BADGEKEY for Lnl_Badge and ID for any other
		/// class. In WMI the key comes from the class definition.
		/// </summary>
		private static string KeyOf(string cls) => cls.Equals("Lnl_Badge", StringComparison.OrdinalIgnoreCase) ? "BADGEKEY" : "ID";

		private static Dictionary<string, object> RowToDict(DataRow r) =>
			r.Table.Columns.Cast<DataColumn>().ToDictionary(c => c.ColumnName, c => r[c] is DBNull ? null : r[c], StringComparer.OrdinalIgnoreCase);

		private static object Plain(object v) => v is Array a && !(v is byte[]) ? string.Join(",", a.Cast<object>()) : v;

		private static void EnsureColumn(DataTable t, string name, object v)
		{
			if (!t.Columns.Contains(name)) t.Columns.Add(name, v == null ? typeof(string) : v.GetType());
		}

		/// <summary>
		/// Conditions run as DataTable expressions after != becomes &lt;&gt; and double quotes
		/// become single ones; they are not parsed as WQL. A property the table lacks is added as
		/// an empty string column and the query is retried, up to 50 times, so that property
		/// compares as null. WMI instead rejects a query that names a property its class does not
		/// define.
		/// </summary>
		private static DataRow[] Select(DataTable t, string cond)
		{
			string expr = Regex.Replace(cond.Replace("!=", "<>"), "\"([^\"]*)\"", "'$1'");
			for (int n = 0; ; n++)
			{
				try { return t.Select(expr); }
				catch (EvaluateException ex) when (n < 50 && Regex.IsMatch(ex.Message, @"\[(.+?)\]"))
				{ t.Columns.Add(Regex.Match(ex.Message, @"\[(.+?)\]").Groups[1].Value, typeof(string)); }
			}
		}

		internal static bool Matches(Dictionary<string, object> inst, string cond)
		{
			var t = new DataTable();
			foreach (var kv in inst) if (!(kv.Value is ManagementBaseObject)) EnsureColumn(t, kv.Key, Plain(kv.Value));
			t.Rows.Add(t.Columns.Cast<DataColumn>().Select(c => Plain(inst[c.ColumnName]) ?? (object)DBNull.Value).ToArray());
			return Select(t, cond).Length > 0;
		}

		internal Dictionary<string, object> Blank(string cls)
		{
			lock (this)
				return _ds.Tables.Contains(cls) ? _ds.Tables[cls].Columns.Cast<DataColumn>().ToDictionary(c => c.ColumnName, c => (object)null, StringComparer.OrdinalIgnoreCase)
					: new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		}

		private DataRow FindRow(string cls, string key, string value)
		{
			if (!_ds.Tables.Contains(cls) || !_ds.Tables[cls].Columns.Contains(key)) return null;
			return _ds.Tables[cls].Rows.Cast<DataRow>().FirstOrDefault(r => Convert.ToString(r[key], Globalization.CultureInfo.InvariantCulture) == value);
		}

		internal Dictionary<string, object> Find(string cls, string key, string value)
		{
			lock (this) { var r = FindRow(cls, key, value); return r == null ? null : RowToDict(r); }
		}

		private void Notify(string kind, string cls, Dictionary<string, object> inst)
		{
			ManagementEventWatcher[] ws; lock (_watchers) ws = _watchers.ToArray();
			foreach (var w in ws) w.Offer(kind, cls, inst);
		}

		internal ManagementPath Put(string cls, Dictionary<string, object> props, PutType type, ManagementScope scope)
		{
			if (cls.Equals("__Namespace", StringComparison.OrdinalIgnoreCase))
			{
				string file = FileOf(_ns + "\\" + props["Name"]);
				lock (s_open) if (!File.Exists(file)) { Directory.CreateDirectory(Path.GetDirectoryName(file)); new DataSet("wmi").WriteXml(file, XmlWriteMode.WriteSchema); }
				return new ManagementPath($"\\\\{_machine}\\{_ns}:__NAMESPACE.Name=\"{props["Name"]}\"");
			}
			string key = KeyOf(cls), kind;
			Dictionary<string, object> snap;
			object kv;
			lock (this)
			{
				var t = _ds.Tables.Contains(cls) ? _ds.Tables[cls] : _ds.Tables.Add(cls);
				if (!t.Columns.Contains(key)) t.Columns.Add(key, typeof(int));
				props.TryGetValue(key, out kv);
				var row = kv == null ? null : FindRow(cls, key, Convert.ToString(kv, Globalization.CultureInfo.InvariantCulture));
				if (row != null && type == PutType.CreateOnly) throw new ManagementException("Already exists ");
				if (row == null && type == PutType.UpdateOnly) throw new ManagementException("Not found ");
				if (kv == null)
					props[key] = kv = Convert.ChangeType(t.Rows.Cast<DataRow>().Select(r => r[key] is DBNull ? 0L : Convert.ToInt64(r[key])).DefaultIfEmpty(0L).Max() + 1, t.Columns[key].DataType);
				kind = row == null ? "__InstanceCreationEvent" : "__InstanceModificationEvent";
				if (row == null) row = t.NewRow();
				try
				{
					foreach (var p in props)
					{
						EnsureColumn(t, p.Key, Plain(p.Value));
						row[p.Key] = Plain(p.Value) == null ? DBNull.Value : Convert.ChangeType(Plain(p.Value), t.Columns[p.Key].DataType, Globalization.CultureInfo.InvariantCulture);
					}
				}
				catch (Exception ex) when (ex is InvalidCastException || ex is FormatException) { row.RejectChanges(); throw new ManagementException("Type mismatch "); }
				if (row.RowState == DataRowState.Detached) t.Rows.Add(row);
				t.AcceptChanges(); Save();
				snap = RowToDict(row);
			}
			Notify(kind, cls, snap);
			string sKey = kv is string ? $"\"{kv}\"" : Convert.ToString(kv, Globalization.CultureInfo.InvariantCulture);
			return new ManagementPath($"\\\\{_machine}\\{_ns}:{cls}.{key}={sKey}");
		}

		internal void Delete(string cls, Dictionary<string, object> props)
		{
			Dictionary<string, object> snap;
			lock (this)
			{
				props.TryGetValue(KeyOf(cls), out var kv);
				var row = kv == null ? null : FindRow(cls, KeyOf(cls), Convert.ToString(kv, Globalization.CultureInfo.InvariantCulture));
				if (row == null) throw new ManagementException("Not found ");
				snap = RowToDict(row);
				row.Table.Rows.Remove(row); Save();
			}
			Notify("__InstanceDeletionEvent", cls, snap);
		}

		/// <summary>
		/// Nothing runs and no out-parameters or return value come back, unlike WMI, which executes
		/// the method in its provider and returns its out-parameters.
		/// </summary>
		internal void Invoke(string cls, string method, Dictionary<string, object> target, Dictionary<string, object> inParams)
		{
			var call = new Dictionary<string, object>(inParams ?? new Dictionary<string, object>(), StringComparer.OrdinalIgnoreCase);
			if (target.TryGetValue(KeyOf(cls), out var k) && k != null) call["Target" + KeyOf(cls)] = k;
			Put(cls + "_" + method, call, PutType.CreateOnly, null);
		}

		/// <summary>
		/// Every property of each matching row is returned, whatever the SELECT list names, and a
		/// class with no table gives an empty list. WMI returns just the selected properties and
		/// reports an unknown class as invalid.
		/// </summary>
		internal List<KeyValuePair<string, Dictionary<string, object>>> Select(string wql)
		{
			var m = Wql.Match(wql);
			if (!m.Success) throw new ManagementException("Invalid query ");
			lock (this)
			{
				if (!_ds.Tables.Contains(m.Groups[2].Value)) return new List<KeyValuePair<string, Dictionary<string, object>>>();
				var t = _ds.Tables[m.Groups[2].Value];
				var rows = m.Groups[3].Success && m.Groups[3].Value.Trim().Length > 0 ? Select(t, m.Groups[3].Value) : t.Rows.Cast<DataRow>().ToArray();
				return rows.Select(r => new KeyValuePair<string, Dictionary<string, object>>(t.TableName, RowToDict(r))).ToList();
			}
		}
	}
}
