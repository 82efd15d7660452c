// Stand-in store model shared by the Redemption, Independentsoft.Pst and Outlook stand-ins: one message store = one XML file.
//
// Store file (.pst or .ost; a store read from an .ost file counts as an Exchange store):
//   <store guid="{store GUID}" name="display name">
//     <named guid="{property set GUID}" id="820D" prop="8000"/>   named property (set, id) -> property id, hex
//     <folder id="1" name="Root">                                 the store root
//       <folder id="2" name="Top of Personal Folders" ipmRoot="true" class="IPF.Note">   the IPM root
//         <folder id="3" name="Inbox" class="IPF.Note" itemType="0" default="6" hidden="false">
//           <item id="4">                                          a message; associated="true" for a hidden item
//             <prop tag="0037001F">Subject text</prop>             MAPI property, tag in hex; value by the tag's type:
//                                                                  number, true/false, UTC date (ISO 8601), hex bytes, text
//             <attachment name="file name">content as hex</attachment>   an attachment; it travels with the item
//           </item>
//           <folder .../>                                          subfolders
// Ids are unique in the file; an EntryID is the store GUID (32 hex digits) followed by the id (16 hex digits),
// the store's own EntryID is the GUID alone. itemType and class are optional (each follows from the other);
// default is the rdoDefaultFolders number of a default folder (6 = Inbox, 9 = Calendar, ...).
// An exported message (Item.Save / RDOMail.Import) is one <item> in this form, with the <named> entries it uses.
// The profile is <AppData>/StubOutlook/profile.xml: <profile><store path="..."/>...</profile>, the first store is
// the default one (AppData = Environment.SpecialFolder.ApplicationData; under Mono $XDG_CONFIG_HOME or ~/.config).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace Redemption.StubStore
{
    /// <summary>
    /// MAPI property tags and values the stand-ins read or write.
    /// </summary>
    public static partial class PropTags
    {
        public const int PR_MESSAGE_CLASS = 0x001A001F;
        public const int PR_SUBJECT = 0x0037001F;
        public const int PR_SENSITIVITY = 0x00360003;
        public const int PR_CLIENT_SUBMIT_TIME = 0x00390040;
        public const int PR_SENDER_NAME = 0x0C1A001F;
        public const int PR_NORMALIZED_SUBJECT = 0x0E1D001F;
        public const int PR_MESSAGE_DELIVERY_TIME = 0x0E060040;
        public const int PR_MESSAGE_FLAGS = 0x0E070003;
        public const int PR_MESSAGE_SIZE = 0x0E080003;
        public const int PR_OBJECT_TYPE = 0x0FFE0003;
        public const int PR_ENTRYID = 0x0FFF0102;
        public const int PR_DISPLAY_NAME = 0x3001001F;
        public const int PR_CREATION_TIME = 0x30070040;
        public const int PR_LAST_MODIFICATION_TIME = 0x30080040;
        public const int PR_CONTAINER_CLASS = 0x3613001F;
        public const int PR_ATTR_HIDDEN = 0x10F4000B;
        public const int PR_LONGTERM_ENTRYID_FROM_TABLE = 0x66700102;

        /// <summary>MSGFLAG_READ, MSGFLAG_UNSENT and MSGFLAG_ASSOCIATED bits of PR_MESSAGE_FLAGS.</summary>
        public const int MsgFlagRead = 0x1, MsgFlagUnsent = 0x8, MsgFlagAssociated = 0x40;

        /// <summary>What a table cell holds for a missing property (MAPI_E_NOT_FOUND).</summary>
        public const int NotFound = -2147221233;

        /// <summary>The date MAPI gives for "no date".</summary>
        public static readonly DateTime NoDate = new DateTime(4501, 1, 1);

        /// <summary>A tag given as any integer or enum value.</summary>
        public static int ToTag(object tag) => unchecked((int)Convert.ToInt64(tag, CultureInfo.InvariantCulture));

        /// <summary>Converts a value to the .NET type of the tag's property type (dates to UTC).</summary>
        public static object Coerce(int tag, object value)
        {
            if (value == null || value is System.Reflection.Missing || value is DBNull)
                return null;
            switch (tag & 0xFFFF)
            {
                case 0x0002: case 0x0003: return Convert.ToInt32(value, CultureInfo.InvariantCulture);
                case 0x0014: return Convert.ToInt64(value, CultureInfo.InvariantCulture);
                case 0x0005: return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                case 0x000B: return Convert.ToBoolean(value, CultureInfo.InvariantCulture);
                case 0x0040:
                    DateTime d = Convert.ToDateTime(value, CultureInfo.InvariantCulture);
                    return d.Kind == DateTimeKind.Local ? d.ToUniversalTime() : DateTime.SpecifyKind(d, DateTimeKind.Utc);
                case 0x0102: return value is string s ? HexToBytes(s) : (byte[])value;
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        internal static string ToText(object value)
        {
            switch (value)
            {
                case DateTime d: return d.ToString("o", CultureInfo.InvariantCulture);
                case byte[] b: return BytesToHex(b);
                case bool f: return f ? "true" : "false";
                default: return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        internal static object FromText(int tag, string text)
        {
            if ((tag & 0xFFFF) == 0x0040)
                return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            return Coerce(tag, text);
        }

        public static string BytesToHex(byte[] bytes)
        {
            var sb = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
                sb.Append(b.ToString("X2", CultureInfo.InvariantCulture));
            return sb.ToString();
        }

        public static byte[] HexToBytes(string hex)
        {
            var bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return bytes;
        }
    }

    /// <summary>
    /// A message or an associated (hidden) item: an id and its MAPI properties keyed by tag.
    /// </summary>
    public partial class StoreItem
    {
        public StoreItem(Store store) { Store = store; }

        public Store Store { get; internal set; }
        public long Id { get; internal set; }
        public bool Associated { get; set; }
        /// <summary>The folder holding the item; null until the item is first saved.</summary>
        public StoreFolder Folder { get; internal set; }
        public Dictionary<int, object> Props { get; } = new Dictionary<int, object>();
        /// <summary>The attachments: file name and content.</summary>
        public List<KeyValuePair<string, byte[]>> Attachments { get; } = new List<KeyValuePair<string, byte[]>>();

        public string EntryID => Store.EntryIdOf(Id);

        /// <summary>
        /// The property's value or null. A string tag finds the value under either string type, type 0 under any
        /// type; EntryIDs, object type and a missing normalized subject are worked out from the item.
        /// </summary>
        public object Get(int tag)
        {
            object v;
            if (Props.TryGetValue(tag, out v))
                return v;
            int id = (int)((uint)tag >> 16), type = tag & 0xFFFF;
            foreach (var p in Props)
                if ((int)((uint)p.Key >> 16) == id && (type == 0 || (type & 0xFFFE) == 0x1E && (p.Key & 0xFFFE) == 0x1E))
                    return p.Value;
            if (tag == PropTags.PR_ENTRYID || tag == PropTags.PR_LONGTERM_ENTRYID_FROM_TABLE)
                return PropTags.HexToBytes(EntryID);
            if (tag == PropTags.PR_OBJECT_TYPE)
                return 5;
            if (id == 0x0E1D)
                return Get(PropTags.PR_SUBJECT);
            return null;
        }

        /// <summary>Sets a property (null removes it), replacing any value under the other string type.</summary>
        public void Set(int tag, object value)
        {
            if ((tag & 0xFFFE) == 0x1E)
            {
                Props.Remove(tag ^ 1);
            }
            value = PropTags.Coerce(tag, value);
            if (value == null)
                Props.Remove(tag);
            else
                Props[tag] = value;
        }

        /// <summary>Copies every property to another item, mapping named properties into its store; the attachments replace the target's.</summary>
        public void CopyPropsTo(StoreItem target)
        {
            foreach (var p in Props.ToList())
                target.Set(Store.MapTag(p.Key, target.Store), p.Value);
            target.Attachments.Clear();
            target.Attachments.AddRange(Attachments);
        }

        /// <summary>Writes the item alone to a file (an exported message).</summary>
        public void Export(string path)
        {
            XElement x = ToXml();
            foreach (int propId in Props.Keys.Select(t => (int)((uint)t >> 16)).Where(i => i >= 0x8000).Distinct())
                x.AddFirst(Store.NamedToXml(propId));
            new XDocument(x).Save(path);
        }

        /// <summary>Reads the properties and attachments of an exported message into this item.</summary>
        public void Import(string path)
        {
            XElement x = XDocument.Load(path).Root;
            var names = x.Elements("named").ToDictionary(n => ParseHex(n.Attribute("prop").Value),
                n => Store.GetNamedId(new Guid(n.Attribute("guid").Value), ParseHex(n.Attribute("id").Value)));
            foreach (XElement p in x.Elements("prop"))
            {
                int tag = ParseHex(p.Attribute("tag").Value);
                int propId = (int)((uint)tag >> 16);
                if (propId >= 0x8000)
                    tag = (names[propId] << 16) | (tag & 0xFFFF);
                Set(tag, PropTags.FromText(tag, p.Value));
            }
            ReadAttachments(x);
        }

        internal void ReadAttachments(XElement x)
        {
            foreach (XElement a in x.Elements("attachment"))
                Attachments.Add(new KeyValuePair<string, byte[]>((string)a.Attribute("name"), PropTags.HexToBytes(a.Value.Trim())));
        }

        internal XElement ToXml()
        {
            var x = new XElement("item", new XAttribute("id", Id));
            if (Associated)
                x.Add(new XAttribute("associated", "true"));
            foreach (var p in Props)
                x.Add(new XElement("prop", new XAttribute("tag", p.Key.ToString("X8", CultureInfo.InvariantCulture)), PropTags.ToText(p.Value)));
            foreach (var a in Attachments)
                x.Add(new XElement("attachment", new XAttribute("name", a.Key ?? ""), PropTags.BytesToHex(a.Value)));
            return x;
        }

        internal static int ParseHex(string s) =>
            (int)uint.Parse(s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? s.Substring(2) : s, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// A folder: its name, container class, default item type, items, associated items and subfolders.
    /// </summary>
    public partial class StoreFolder
    {
        private static readonly string[] ItemTypeClasses = { "IPF.Note", "IPF.Appointment", "IPF.Contact", "IPF.Task", "IPF.Journal", "IPF.StickyNote", "IPF.Post" };

        public StoreFolder(Store store) { Store = store; }

        public Store Store { get; }
        public long Id { get; internal set; }
        public string Name { get; set; }
        public string ContainerClass { get; set; }
        /// <summary>0 mail, 1 appointment, 2 contact, 3 task, 4 journal, 5 note, 6 post.</summary>
        public int DefaultItemType { get; set; }
        /// <summary>The rdoDefaultFolders number when this is a default folder, else 0.</summary>
        public int DefaultFolderKind { get; set; }
        /// <summary>PR_ATTR_HIDDEN, null when the folder does not have it.</summary>
        public bool? Hidden { get; set; }
        public bool IsIpmRoot { get; internal set; }
        public StoreFolder Parent { get; internal set; }
        public List<StoreFolder> Folders { get; } = new List<StoreFolder>();
        public List<StoreItem> Items { get; } = new List<StoreItem>();
        public List<StoreItem> HiddenItems { get; } = new List<StoreItem>();

        public string EntryID => Store.EntryIdOf(Id);

        /// <summary>The item type that a container class stands for (IPF.Note and unknown classes: 0).</summary>
        public static int ItemTypeOf(string containerClass)
        {
            int i = Array.FindIndex(ItemTypeClasses, c => string.Equals(c, containerClass, StringComparison.OrdinalIgnoreCase));
            return i < 0 ? 0 : i;
        }

        public static string ContainerClassOf(int itemType) =>
            itemType >= 0 && itemType < ItemTypeClasses.Length ? ItemTypeClasses[itemType] : ItemTypeClasses[0];

        /// <summary>Adds a subfolder (not saved); a sibling of the same name is an error, as in MAPI.</summary>
        public StoreFolder AddFolder(string name, string containerClass)
        {
            CheckName(name, null);
            var f = new StoreFolder(Store)
            {
                Id = Store.NewId(), Name = name, Parent = this,
                ContainerClass = containerClass ?? "IPF.Note", DefaultItemType = ItemTypeOf(containerClass),
            };
            Folders.Add(f);
            return f;
        }

        /// <summary>Throws when another subfolder already has the name.</summary>
        public void CheckName(string name, StoreFolder except)
        {
            if (Folders.Any(f => f != except && string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("A folder named '" + name + "' already exists (MAPI_E_COLLISION)");
        }

        /// <summary>This folder and every folder below it, parents first.</summary>
        public IEnumerable<StoreFolder> Descendants()
        {
            foreach (StoreFolder f in Folders)
            {
                yield return f;
                foreach (StoreFolder d in f.Descendants())
                    yield return d;
            }
        }

        internal XElement ToXml()
        {
            var x = new XElement("folder", new XAttribute("id", Id), new XAttribute("name", Name ?? ""));
            if (IsIpmRoot) x.Add(new XAttribute("ipmRoot", "true"));
            if (ContainerClass != null) x.Add(new XAttribute("class", ContainerClass));
            x.Add(new XAttribute("itemType", DefaultItemType));
            if (DefaultFolderKind != 0) x.Add(new XAttribute("default", DefaultFolderKind));
            if (Hidden.HasValue) x.Add(new XAttribute("hidden", Hidden.Value ? "true" : "false"));
            x.Add(Items.Select(i => i.ToXml()), HiddenItems.Select(i => i.ToXml()), Folders.Select(f => f.ToXml()));
            return x;
        }

        internal static StoreFolder FromXml(Store store, XElement x, StoreFolder parent)
        {
            var f = new StoreFolder(store)
            {
                Id = long.Parse(x.Attribute("id").Value, CultureInfo.InvariantCulture),
                Name = (string)x.Attribute("name"), Parent = parent,
                ContainerClass = (string)x.Attribute("class"),
                DefaultFolderKind = (int?)x.Attribute("default") ?? 0,
                Hidden = (bool?)x.Attribute("hidden"),
                IsIpmRoot = (bool?)x.Attribute("ipmRoot") ?? false,
            };
            f.DefaultItemType = (int?)x.Attribute("itemType") ?? ItemTypeOf(f.ContainerClass);
            if (f.ContainerClass == null && x.Attribute("itemType") != null)
                f.ContainerClass = ContainerClassOf(f.DefaultItemType);
            foreach (XElement i in x.Elements("item"))
            {
                var item = new StoreItem(store) { Id = long.Parse(i.Attribute("id").Value, CultureInfo.InvariantCulture), Folder = f, Associated = (bool?)i.Attribute("associated") ?? false };
                foreach (XElement p in i.Elements("prop"))
                {
                    int tag = StoreItem.ParseHex(p.Attribute("tag").Value);
                    item.Props[tag] = PropTags.FromText(tag, p.Value);
                }
                item.ReadAttachments(i);
                (item.Associated ? f.HiddenItems : f.Items).Add(item);
            }
            foreach (XElement c in x.Elements("folder"))
                f.Folders.Add(FromXml(store, c, f));
            return f;
        }
    }

    /// <summary>
    /// One store file. Every stand-in in a process shares one Store object per file (see <see cref="Open"/>);
    /// each change is written to the file by <see cref="Save"/>.
    /// </summary>
    public partial class Store
    {
        private static readonly Dictionary<string, Store> Cache = new Dictionary<string, Store>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<Tuple<Guid, int>, int> named = new Dictionary<Tuple<Guid, int>, int>();
        private long nextId = 1;
        private DateTime stampTime;
        private long stampLength;

        private Store(string path) { FilePath = path; }

        public string FilePath { get; }
        public Guid Guid { get; private set; }
        public string DisplayName { get; set; }
        public StoreFolder Root { get; private set; }
        public StoreFolder IpmRoot { get; private set; }

        /// <summary>A store read from an .ost file counts as an Exchange store.</summary>
        public bool IsExchange => string.Equals(Path.GetExtension(FilePath), ".ost", StringComparison.OrdinalIgnoreCase);

        /// <summary>The store's own EntryID: its GUID in 32 hex digits.</summary>
        public string EntryID => Guid.ToString("N").ToUpperInvariant();

        /// <summary>
        /// Creates a new store file: a root folder holding the IPM root ("IPM_SUBTREE" in an .ost file,
        /// "Top of Personal Folders" in a .pst file). An existing file is overwritten.
        /// </summary>
        public static Store Create(string path, string displayName = null)
        {
            path = Path.GetFullPath(path);
            var s = new Store(path) { Guid = Guid.NewGuid(), DisplayName = displayName ?? Path.GetFileNameWithoutExtension(path) };
            s.Root = new StoreFolder(s) { Id = s.NewId(), Name = "Root" };
            s.IpmRoot = s.Root.AddFolder(s.IsExchange ? "IPM_SUBTREE" : "Top of Personal Folders", "IPF.Note");
            s.IpmRoot.IsIpmRoot = true;
            lock (Cache) Cache[path] = s;
            s.Save();
            return s;
        }

        /// <summary>
        /// Opens a store file. The file is opened for reading each time, so a file that another handle holds
        /// exclusively throws an IOException; a file that is not a store throws an EndOfStreamException. The
        /// store already loaded in this process is reused while the file has not changed since.
        /// </summary>
        public static Store Open(string path)
        {
            path = Path.GetFullPath(path);
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                var info = new FileInfo(path);
                Store s;
                lock (Cache)
                {
                    if (Cache.TryGetValue(path, out s) && s.stampTime == info.LastWriteTimeUtc && s.stampLength == info.Length)
                        return s;
                }
                try
                {
                    s = Parse(path, XDocument.Load(stream).Root);
                }
                catch (Exception ex) when (ex is XmlException || ex is FormatException || ex is NullReferenceException || ex is OverflowException)
                {
                    throw new EndOfStreamException("Not a store file (corrupt): " + path + ": " + ex.Message, ex);
                }
                s.stampTime = info.LastWriteTimeUtc;
                s.stampLength = info.Length;
                lock (Cache) Cache[path] = s;
                return s;
            }
        }

        private static Store Parse(string path, XElement x)
        {
            if (x.Name != "store")
                throw new FormatException("the root element is not <store>");
            var s = new Store(path) { Guid = new Guid(x.Attribute("guid").Value), DisplayName = (string)x.Attribute("name") };
            foreach (XElement n in x.Elements("named"))
                s.named[Tuple.Create(new Guid(n.Attribute("guid").Value), StoreItem.ParseHex(n.Attribute("id").Value))] = StoreItem.ParseHex(n.Attribute("prop").Value);
            s.Root = StoreFolder.FromXml(s, x.Element("folder"), null);
            var all = new[] { s.Root }.Concat(s.Root.Descendants()).ToList();
            s.IpmRoot = all.FirstOrDefault(f => f.IsIpmRoot) ?? s.Root.Folders.FirstOrDefault() ?? s.Root;
            s.IpmRoot.IsIpmRoot = true;
            s.nextId = all.SelectMany(f => f.Items.Concat(f.HiddenItems).Select(i => i.Id).Concat(new[] { f.Id })).Max() + 1;
            return s;
        }

        /// <summary>Writes the whole store to its file.</summary>
        public void Save()
        {
            lock (this)
            {
                var x = new XElement("store", new XAttribute("guid", Guid), new XAttribute("name", DisplayName ?? ""));
                foreach (int propId in named.Values)
                    x.Add(NamedToXml(propId));
                x.Add(Root.ToXml());
                new XDocument(x).Save(FilePath);
                var info = new FileInfo(FilePath);
                stampTime = info.LastWriteTimeUtc;
                stampLength = info.Length;
            }
        }

        public long NewId()
        {
            lock (this) return nextId++;
        }

        public string EntryIdOf(long id) => EntryID + id.ToString("X16", CultureInfo.InvariantCulture);

        /// <summary>The id in an EntryID of this store, or -1 when the EntryID belongs to another store.</summary>
        public long IdOf(string entryId)
        {
            if (entryId == null || entryId.Length != 48 || !entryId.StartsWith(EntryID, StringComparison.OrdinalIgnoreCase))
                return -1;
            long id;
            return long.TryParse(entryId.Substring(32), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out id) ? id : -1;
        }

        public IEnumerable<StoreFolder> AllFolders() => new[] { Root }.Concat(Root.Descendants());

        public StoreFolder FindFolder(long id) => AllFolders().FirstOrDefault(f => f.Id == id);

        public StoreItem FindItem(long id) =>
            AllFolders().SelectMany(f => f.Items.Concat(f.HiddenItems)).FirstOrDefault(i => i.Id == id);

        /// <summary>The default folder of a kind (rdoDefaultFolders number), or null.</summary>
        public StoreFolder DefaultFolder(int kind) => AllFolders().FirstOrDefault(f => f.DefaultFolderKind == kind);

        /// <summary>The property id (0x8000 and up) of a named property, added to the store when new.</summary>
        public int GetNamedId(Guid propertySet, int id)
        {
            lock (named)
            {
                var key = Tuple.Create(propertySet, id);
                int propId;
                if (!named.TryGetValue(key, out propId))
                {
                    propId = 0x8000 + named.Count;
                    named[key] = propId;
                }
                return propId;
            }
        }

        /// <summary>A tag of this store as the same property in another store (named properties differ by store).</summary>
        public int MapTag(int tag, Store target)
        {
            int propId = (int)((uint)tag >> 16);
            if (propId < 0x8000 || target == this)
                return tag;
            var key = named.First(n => n.Value == propId).Key;
            return (target.GetNamedId(key.Item1, key.Item2) << 16) | (tag & 0xFFFF);
        }

        internal XElement NamedToXml(int propId)
        {
            var key = named.First(n => n.Value == propId).Key;
            return new XElement("named", new XAttribute("guid", key.Item1), new XAttribute("id", key.Item2.ToString("X4", CultureInfo.InvariantCulture)),
                new XAttribute("prop", propId.ToString("X4", CultureInfo.InvariantCulture)));
        }
    }

    /// <summary>
    /// The stand-in Outlook profile: the list of store files in &lt;AppData&gt;/StubOutlook/profile.xml.
    /// </summary>
    public static partial class Profile
    {
        public static string FilePath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "StubOutlook", "profile.xml");

        /// <summary>The store file paths of the profile, the default store first (empty when there is no profile).</summary>
        public static List<string> StorePaths()
        {
            if (!File.Exists(FilePath))
                return new List<string>();
            return XDocument.Load(FilePath).Root.Elements("store").Select(s => s.Attribute("path").Value).ToList();
        }

        /// <summary>Writes the profile's list of store files.</summary>
        public static void Save(IEnumerable<string> paths)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
            new XDocument(new XElement("profile", paths.Select(p => new XElement("store", new XAttribute("path", p))))).Save(FilePath);
        }

        /// <summary>Adds a store file to the profile unless it is there already.</summary>
        public static void Add(string path)
        {
            path = Path.GetFullPath(path);
            List<string> paths = StorePaths();
            if (!paths.Contains(path, StringComparer.OrdinalIgnoreCase))
            {
                paths.Add(path);
                Save(paths);
            }
        }
    }
}
