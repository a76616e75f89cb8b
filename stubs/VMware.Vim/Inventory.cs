// Stand-in for the VMware vSphere SDK (VMware.Vim): the in-memory inventory that plays the server, read from VMware.Vim.inventory.xml beside this assembly.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace VMware.Vim.StandIn
{
    // A guest's own side: its account, its disk (a folder, seeded with Files) and its processes.
    public class GuestRecord
    {
        [XmlAttribute] public string Vm;
        public string UserName;
        public string Password;
        public List<string> Files = new List<string>();
        public List<GuestProcessInfo> Processes = new List<GuestProcessInfo>();
        [XmlIgnore] internal string Disk;
        [XmlIgnore] internal List<GuestProcessInfo> Running;

        // Guest paths (C:\dir\file or /dir/file) map to files under the guest's disk folder; Windows paths ignore case.
        internal string Map(string guestPath)
        {
            var windows = guestPath.Contains(":") || guestPath.Contains("\\");
            var parts = guestPath.Replace(":", "").Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
            return Path.Combine(new[] { Disk }.Concat(parts.Select(p => windows ? p.ToLowerInvariant() : p)).ToArray());
        }
    }

    [XmlRoot("Inventory")]
    public class Inventory
    {
        public string UserName;
        public string Password;
        public AboutInfo About;
        [XmlElement("HostSystem")] public List<HostSystem> HostSystems = new List<HostSystem>();
        [XmlElement("VirtualMachine")] public List<VirtualMachine> VirtualMachines = new List<VirtualMachine>();
        [XmlElement("Datastore")] public List<Datastore> Datastores = new List<Datastore>();
        [XmlElement("Network")] public List<Network> Networks = new List<Network>();
        [XmlElement("Guest")] public List<GuestRecord> Guests = new List<GuestRecord>();
        [XmlIgnore] internal Dictionary<string, UserSession> Sessions = new Dictionary<string, UserSession>();

        private static readonly Lazy<Inventory> current = new Lazy<Inventory>(() =>
        {
            var file = Path.Combine(Path.GetDirectoryName(new Uri(typeof(Inventory).Assembly.CodeBase).LocalPath), "VMware.Vim.inventory.xml");
            using (var reader = File.OpenRead(file))
            {
                var inv = (Inventory)new XmlSerializer(typeof(Inventory)).Deserialize(reader);
                var root = Path.Combine(Path.GetTempPath(), "VMware.Vim.standin-" + Process.GetCurrentProcess().Id);
                EventHandler cleanUp = (s, e) => { if (Directory.Exists(root)) Directory.Delete(root, true); };
                AppDomain.CurrentDomain.ProcessExit += cleanUp;
                AppDomain.CurrentDomain.DomainUnload += cleanUp;
                foreach (var g in inv.Guests)
                {
                    g.Disk = Path.Combine(root, g.Vm);
                    Directory.CreateDirectory(g.Disk);
                    foreach (var f in g.Files)
                    {
                        var path = g.Map(f);
                        if (f.EndsWith("\\") || f.EndsWith("/")) Directory.CreateDirectory(path);
                        else { Directory.CreateDirectory(Path.GetDirectoryName(path)); File.WriteAllBytes(path, new byte[0]); }
                    }
                }
                return inv;
            }
        });

        internal static Inventory Current => current.Value;

        // Every call but Connect and Login needs a live session of the client.
        internal static Inventory For(VimClient client)
        {
            var c = client as VimClientImpl;
            var inv = c?.Inventory;
            if (inv == null || c.SessionKey == null) throw new VimException("The session is not authenticated.");
            lock (inv) if (!inv.Sessions.ContainsKey(c.SessionKey)) throw new VimException("The session is not authenticated.");
            return inv;
        }

        internal UserSession Login(string username, string password)
        {
            if (!string.Equals(username, UserName, StringComparison.OrdinalIgnoreCase) || password != Password)
                throw new VimException("Cannot complete login due to an incorrect user name or password.");
            var session = new UserSession { Key = Guid.NewGuid().ToString(), UserName = username, LoginTime = DateTime.UtcNow };
            lock (this) Sessions[session.Key] = session;
            return session;
        }

        internal void Logout(string key) { lock (this) Sessions.Remove(key); }

        internal IEnumerable<EntityViewBase> All() =>
            HostSystems.Cast<EntityViewBase>().Concat(VirtualMachines).Concat(Datastores).Concat(Networks);

        internal T Find<T>(ManagedObjectReference moRef) where T : EntityViewBase
        {
            var found = All().OfType<T>().FirstOrDefault(e => e.MoRef.Type == moRef?.Type && e.MoRef.Value == moRef?.Value);
            if (found == null) throw new VimException("The object '" + moRef?.Type + ":" + moRef?.Value + "' has already been deleted or has not been completely created");
            return found;
        }

        // Guest operations need a running machine with running tools and the guest's own account.
        internal GuestRecord GuestFor(ManagedObjectReference vm, GuestAuthentication auth)
        {
            var r = new VirtualMachine(null, vm);
            r.Load(this);
            if (r.Guest.ToolsRunningStatus != "guestToolsRunning") throw new VimException("The guest operations agent could not be contacted.");
            var guest = Guests.First(g => g.Vm == vm.Value);
            var np = auth as NamePasswordAuthentication;
            if (np == null || !string.Equals(np.Username, guest.UserName, StringComparison.OrdinalIgnoreCase) || np.Password != guest.Password)
                throw new VimException("Failed to authenticate with the guest operating system using the supplied credentials.");
            if (guest.Running == null)
            {
                var boot = r.Runtime.BootTime ?? DateTime.UtcNow;
                // Every seeded process gets the machine's boot time as its start time, or the
                // current time when no boot time is set. In vSphere, by contrast, each guest
                // process reports its own start time.
                guest.Running = guest.Processes.Select(p => new GuestProcessInfo { Name = p.Name, Pid = p.Pid, Owner = p.Owner, CmdLine = p.CmdLine, StartTime = boot }).ToList();
            }
            return guest;
        }
    }
}
