// Stand-in for the System.DirectoryServices members that FenriRio.Net.AdUtility and Tray Users
// call, which Mono leaves unimplemented. Binds, searches and changes go to the domain controller
// through Novell.Directory.Ldap; only the members those callers use are here.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Text.RegularExpressions;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    public enum SearchScope { Base, OneLevel, Subtree }

    public enum SortDirection { Ascending, Descending }

    public class SortOption
    {
        public SortOption(string propertyName, SortDirection direction)
        {
            PropertyName = propertyName;
            Direction = direction;
        }
        public string PropertyName { get; set; }
        public SortDirection Direction { get; set; }
    }

    public class DirectoryEntry
    {
        internal readonly string Host, Dn, UserName, Password;
        readonly Dictionary<string, PropertyValueCollection> changed = new Dictionary<string, PropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Binds anonymously, unlike System.DirectoryServices, where a path alone binds as the
        /// current Windows login.
        /// </summary>
        public DirectoryEntry(string path) : this(path, null, null) { }

        /// <summary>path is LDAP://host[/dn]; a null username binds anonymously.</summary>
        public DirectoryEntry(string path, string username, string password)
        {
            string rest = path.Substring(path.IndexOf("//", StringComparison.Ordinal) + 2);
            int slash = rest.IndexOf('/');
            Host = slash < 0 ? rest : rest.Substring(0, slash);
            Dn = slash < 0 ? null : rest.Substring(slash + 1);
            UserName = username;
            Password = password;
        }

        /// <summary>Binds, so that a failed bind throws here.</summary>
        public object NativeObject
        {
            // Returns the entry itself; the real NativeObject returns the underlying ADSI object.
            get { using (Ldap.Open(this)) return this; }
        }

        /// <summary>
        /// Only values set since the last CommitChanges are held: a property never set reads as a
        /// null Value here, whereas the real class loads it from the directory.
        /// </summary>
        public PropertyCollection Properties => new PropertyCollection(changed);

        /// <summary>Writes what was set through Properties(name).Value.</summary>
        public void CommitChanges()
        {
            var mods = changed.Select(p => new LdapModification(LdapModification.REPLACE, new LdapAttribute(p.Key, Convert.ToString(p.Value.Value)))).ToArray();
            using (var c = Ldap.Open(this))
                c.Connection.Modify(Dn, mods);
            changed.Clear();
        }
    }

    public class PropertyCollection
    {
        readonly Dictionary<string, PropertyValueCollection> values;
        internal PropertyCollection(Dictionary<string, PropertyValueCollection> values) { this.values = values; }

        public PropertyValueCollection this[string propertyName]
        {
            get
            {
                if (!values.TryGetValue(propertyName, out var value))
                    values[propertyName] = value = new PropertyValueCollection();
                return value;
            }
        }
    }

    public class PropertyValueCollection
    {
        public object Value { get; set; }
    }

    public class DirectorySearcher
    {
        readonly DirectoryEntry root;

        public DirectorySearcher(DirectoryEntry searchRoot) : this(searchRoot, "(objectClass=*)", new string[0], SearchScope.Subtree) { }

        public DirectorySearcher(DirectoryEntry searchRoot, string filter, string[] propertiesToLoad, SearchScope scope)
        {
            root = searchRoot;
            Filter = filter;
            PropertiesToLoad.AddRange(propertiesToLoad);
            SearchScope = scope;
        }

        public string Filter { get; set; }
        public StringCollection PropertiesToLoad { get; } = new StringCollection();
        public SearchScope SearchScope { get; set; }
        /// <summary>
        /// CacheResults, PageSize and ServerPageTimeLimit are stored but never read by this stub;
        /// the real searcher uses them to cache and page results.
        /// </summary>
        public bool CacheResults { get; set; }
        public int PageSize { get; set; }
        public TimeSpan ServerPageTimeLimit { get; set; }
        public SortOption Sort { get; set; } = new SortOption(null, SortDirection.Ascending);

        public SearchResult FindOne() => FindAll().FirstOrDefault();

        public SearchResultCollection FindAll()
        {
            // ADSI takes (!attr=value), which LDAP writes (!(attr=value)).
            string filter = Regex.Replace(Filter, @"\(!([^()]+)\)", "(!($1))");
            var attrs = PropertiesToLoad.Cast<string>().ToList();
            if (attrs.Count > 0 && Sort.PropertyName != null)
                attrs.Add(Sort.PropertyName);
            var results = new List<SearchResult>();
            using (var c = Ldap.Open(root))
            {
                string dn = root.Dn ?? c.RootDse("defaultNamingContext");
                foreach (LdapEntry e in c.Search(dn, (int)SearchScope, filter, attrs.Count > 0 ? attrs.ToArray() : null))
                {
                    var properties = new ResultPropertyCollection();
                    foreach (LdapAttribute a in e.getAttributeSet())
                        properties.Add(a.Name, c.Typed(a));
                    results.Add(new SearchResult(new DirectoryEntry("LDAP://" + root.Host + "/" + e.DN, root.UserName, root.Password), properties));
                }
            }
            // Sorting happens in memory after the search here, while the real searcher asks the
            // server to sort.
            if (Sort.PropertyName != null)
            {
                Func<SearchResult, object> key = r => r.Properties.Contains(Sort.PropertyName) ? r.Properties[Sort.PropertyName][0] : null;
                results = (Sort.Direction == SortDirection.Ascending ? results.OrderBy(key) : results.OrderByDescending(key)).ToList();
            }
            return new SearchResultCollection(results);
        }
    }

    public class SearchResult
    {
        readonly DirectoryEntry entry;
        internal SearchResult(DirectoryEntry entry, ResultPropertyCollection properties)
        {
            this.entry = entry;
            Properties = properties;
        }
        public ResultPropertyCollection Properties { get; }
        public DirectoryEntry GetDirectoryEntry() => new DirectoryEntry("LDAP://" + entry.Host + "/" + entry.Dn, entry.UserName, entry.Password);
    }

    public class SearchResultCollection : ReadOnlyCollection<SearchResult>, IDisposable
    {
        internal SearchResultCollection(IList<SearchResult> results) : base(results) { }
        public void Dispose() { }
    }

    /// <summary>Names are matched ignoring case.</summary>
    public class ResultPropertyCollection
    {
        readonly Dictionary<string, ResultPropertyValueCollection> values = new Dictionary<string, ResultPropertyValueCollection>(StringComparer.OrdinalIgnoreCase);
        internal void Add(string name, IList<object> value) { values[name] = new ResultPropertyValueCollection(value); }
        public bool Contains(string propertyName) => values.ContainsKey(propertyName);
        public ResultPropertyValueCollection this[string name] => values.TryGetValue(name, out var v) ? v : new ResultPropertyValueCollection(new object[0]);
    }

    public class ResultPropertyValueCollection : ReadOnlyCollection<object>
    {
        internal ResultPropertyValueCollection(IList<object> values) : base(values) { }
    }

    /// <summary>One bound connection to a domain controller.</summary>
    internal sealed class Ldap : IDisposable
    {
        // attribute name -> attributeSyntax from the schema
        static readonly Dictionary<string, string> syntaxes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal readonly LdapConnection Connection = new LdapConnection();

        internal static Ldap Open(DirectoryEntry entry) => Open(entry.Host, entry.UserName, entry.Password);

        internal static Ldap Open(string host, string user = null, string password = null)
        {
            var c = new Ldap();
            try
            {
                c.Connection.Connect(host, LdapConnection.DEFAULT_PORT);
                c.Connection.Bind(LdapConnection.Ldap_V3, user ?? "", password ?? "");
            }
            catch
            {
                c.Dispose();
                throw;
            }
            return c;
        }

        internal string RootDse(string attribute) => Connection.Read("", new[] { attribute }).getAttribute(attribute).StringValue;

        /// <summary>The entries found; continuation references are skipped.</summary>
        internal IEnumerable<LdapEntry> Search(string dn, int scope, string filter, string[] attributes)
        {
            var results = Connection.Search(dn, scope, filter, attributes, false);
            var entries = new List<LdapEntry>();
            while (results.hasMore())
            {
                try { entries.Add(results.next()); }
                catch (LdapReferralException) { }
            }
            return entries;
        }

        /// <summary>Large Integer values as Long, Integer as Integer, the rest as String.</summary>
        internal IList<object> Typed(LdapAttribute attribute)
        {
            string syntax;
            lock (syntaxes)
            {
                if (!syntaxes.TryGetValue(attribute.Name, out syntax))
                {
                    var found = Search(RootDse("schemaNamingContext"), LdapConnection.SCOPE_ONE, "(lDAPDisplayName=" + attribute.Name + ")", new[] { "attributeSyntax" });
                    syntaxes[attribute.Name] = syntax = found.Select(e => e.getAttribute("attributeSyntax")?.StringValue).FirstOrDefault();
                }
            }
            // Boolean, time and binary attributes come back as strings here, whereas
            // System.DirectoryServices gives bool, DateTime and byte[].
            return attribute.StringValueArray.Select(v => syntax == "2.5.5.16" ? long.Parse(v) : syntax == "2.5.5.9" ? int.Parse(v) : (object)v).ToList();
        }

        public void Dispose()
        {
            if (Connection.Connected)
                Connection.Disconnect();
        }
    }
}
