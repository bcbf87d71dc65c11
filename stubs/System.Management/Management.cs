// Replacement for System.Management (WMI), of which Mono implements no query: only the members 003 calls
// (SupportUniversal.IsInvokeByPcta). A WQL query "Select * From Win32_Process [Where Prop=value [And ...]]" is
// answered from /proc: one ManagementObject per process, with ProcessId, ParentProcessId and Name (property
// names as WMI's, matched without regard to case). Other classes or query forms throw ManagementException.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message)
        {
        }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> mProperties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementObject(IDictionary<string, object> properties)
        {
            foreach (var property in properties)
            {
                mProperties[property.Key] = property.Value;
            }
        }

        public object this[string propertyName]
        {
            get
            {
                object value;
                if (!mProperties.TryGetValue(propertyName, out value))
                {
                    throw new ManagementException("Not found: " + propertyName);
                }
                return value;
            }
        }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> mObjects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            mObjects = objects;
        }

        public int Count => mObjects.Count;

        public IEnumerator GetEnumerator() => mObjects.GetEnumerator();

        public void Dispose()
        {
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private static readonly Regex Wql = new Regex(@"^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$", RegexOptions.IgnoreCase);
        private static readonly Regex Condition = new Regex(@"^\s*(\w+)\s*=\s*(?:'([^']*)'|""([^""]*)""|(\S+))\s*$");

        private readonly string mQuery;

        public ManagementObjectSearcher(string queryString)
        {
            mQuery = queryString;
        }

        public ManagementObjectCollection Get()
        {
            Match query = Wql.Match(mQuery ?? "");
            if (!query.Success || !query.Groups[1].Value.Equals("Win32_Process", StringComparison.OrdinalIgnoreCase))
            {
                throw new ManagementException("Invalid query: " + mQuery);
            }
            var conditions = new List<KeyValuePair<string, string>>();
            if (query.Groups[2].Success)
            {
                foreach (string part in Regex.Split(query.Groups[2].Value, @"\s+and\s+", RegexOptions.IgnoreCase))
                {
                    Match condition = Condition.Match(part);
                    if (!condition.Success)
                    {
                        throw new ManagementException("Invalid query: " + mQuery);
                    }
                    string value = condition.Groups[2].Success ? condition.Groups[2].Value
                        : condition.Groups[3].Success ? condition.Groups[3].Value : condition.Groups[4].Value;
                    conditions.Add(new KeyValuePair<string, string>(condition.Groups[1].Value, value));
                }
            }

            var found = new List<ManagementObject>();
            foreach (IDictionary<string, object> process in Processes())
            {
                var properties = new Dictionary<string, object>(process, StringComparer.OrdinalIgnoreCase);
                if (conditions.All(c => properties.ContainsKey(c.Key)
                    && string.Equals(Convert.ToString(properties[c.Key]), c.Value, StringComparison.OrdinalIgnoreCase)))
                {
                    found.Add(new ManagementObject(process));
                }
            }
            return new ManagementObjectCollection(found);
        }

        // /proc/<pid>/stat: "pid (comm) state ppid ..."; comm may hold spaces and parentheses, so it ends at the last ')'.
        private static IEnumerable<IDictionary<string, object>> Processes()
        {
            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                uint pid;
                if (!uint.TryParse(Path.GetFileName(dir), out pid))
                {
                    continue;
                }
                string stat;
                try
                {
                    stat = File.ReadAllText(Path.Combine(dir, "stat"));
                }
                catch (IOException)
                {
                    continue; // ended meanwhile
                }
                catch (UnauthorizedAccessException)
                {
                    continue;
                }
                int open = stat.IndexOf('('), close = stat.LastIndexOf(')');
                string[] rest = stat.Substring(close + 1).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                // Name is the kernel's comm field, cut to 15 characters and usually without
                // extension. WMI's Win32_Process Name is the executable's file name, such as one
                // ending in .exe. Only these three properties exist here, where WMI offers many
                // more.
                yield return new Dictionary<string, object>
                {
                    ["ProcessId"] = pid,
                    ["ParentProcessId"] = uint.Parse(rest[1]),
                    ["Name"] = stat.Substring(open + 1, close - open - 1)
                };
            }
        }

        public void Dispose()
        {
        }
    }
}
