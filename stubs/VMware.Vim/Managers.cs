// Stand-in for the VMware vSphere SDK (VMware.Vim): views and the session, search, event and guest-operations managers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using VMware.Vim.StandIn;

namespace VMware.Vim
{
    public abstract class ViewBase
    {
        [XmlIgnore] public VimClient Client { get; private set; }
        public ManagedObjectReference MoRef { get; set; }

        protected ViewBase() { }
        protected ViewBase(VimClient client, ManagedObjectReference moRef) { Client = client; MoRef = moRef; }

        public void UpdateViewData()
        {
            var inv = Inventory.For(Client);
            lock (inv) Load(inv);
        }

        internal virtual void Load(Inventory inv) { }
    }

    public abstract class EntityViewBase : ViewBase
    {
        public string Name;
        protected EntityViewBase() { }
        protected EntityViewBase(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }
    }

    public class SessionManager : ViewBase
    {
        public UserSession[] SessionList;
        public SessionManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        internal override void Load(Inventory inv) { SessionList = inv.Sessions.Values.ToArray(); }

        public bool SessionIsActive(string sessionID, string userName)
        {
            var inv = Inventory.For(Client);
            lock (inv) return inv.Sessions.TryGetValue(sessionID ?? "", out var s) && string.Equals(s.UserName, userName, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class SearchIndex : ViewBase
    {
        public SearchIndex(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        // vmSearch finds a virtual machine by BIOS uuid, or by instance uuid when instanceUuid is true; else a host by its uuid.
        public ManagedObjectReference FindByUuid(ManagedObjectReference datacenter, string uuid, bool vmSearch, bool? instanceUuid)
        {
            // The datacenter argument is ignored, so a match in any datacenter is returned. The
            // vSphere SearchIndex confines the search to the given datacenter when one is passed.
            var inv = Inventory.For(Client);
            lock (inv)
            {
                EntityViewBase found;
                if (vmSearch)
                    found = inv.VirtualMachines.FirstOrDefault(v => string.Equals(instanceUuid == true ? v.Config.InstanceUuid : v.Config.Uuid, uuid, StringComparison.OrdinalIgnoreCase));
                else
                    found = inv.HostSystems.FirstOrDefault(h => string.Equals(h.Hardware.SystemInfo.Uuid, uuid, StringComparison.OrdinalIgnoreCase));
                return found?.MoRef;
            }
        }
    }

    public class EventDescription { }

    public enum EventFilterSpecRecursionOption { self, children, all }

    public class EventFilterSpecByEntity
    {
        public ManagedObjectReference Entity;
        public EventFilterSpecRecursionOption Recursion;
    }

    public class EventFilterSpec
    {
        public EventFilterSpecByEntity Entity;
    }

    public class EventManager : ViewBase
    {
        public EventDescription Description;
        public EventManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        /// <summary>
        /// The description here is an empty object, whereas vSphere fills it with descriptions of
        /// event categories and event types.
        /// </summary>
        internal override void Load(Inventory inv) { Description = new EventDescription(); }

        public ManagedObjectReference CreateCollectorForEvents(EventFilterSpec filter)
        {
            // The filter is ignored and no events are ever gathered: each call only mints a new
            // reference. In vSphere, this call creates a collector on the server that pages
            // through events matching the filter.
            Inventory.For(Client);
            return new ManagedObjectReference("EventHistoryCollector", "session[" + Guid.NewGuid() + "]");
        }
    }

    public class EventHistoryCollector : ViewBase
    {
        public EventHistoryCollector(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }
    }

    public class GuestAuthManager : ViewBase
    {
        public GuestAuthManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }
    }

    public abstract class GuestAuthentication { }

    public class NamePasswordAuthentication : GuestAuthentication
    {
        public string Username;
        public string Password;
    }

    public class GuestProgramSpec
    {
        public string ProgramPath;
        public string Arguments;
        public string WorkingDirectory;
    }

    public class GuestProcessInfo
    {
        public string Name;
        public long Pid;
        public string Owner;
        public string CmdLine;
        public DateTime StartTime;
        public DateTime? EndTime;
        public int? ExitCode;
    }

    public class GuestFileInfo
    {
        public string Path;
        public string Type;
        public long Size;
    }

    public class GuestListFileInfo
    {
        public GuestFileInfo[] Files;
        public int Remaining;
    }

    public class GuestFileAttributes { }

    public class FileTransferInformation
    {
        public GuestFileAttributes Attributes;
        public long Size;
        public string Url;
    }

    public class GuestOperationsManager : ViewBase
    {
        public ManagedObjectReference ProcessManager;
        public ManagedObjectReference FileManager;
        public ManagedObjectReference AuthManager;
        public GuestOperationsManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        internal override void Load(Inventory inv)
        {
            ProcessManager = new ManagedObjectReference("GuestProcessManager", "guestOperationsProcessManager");
            FileManager = new ManagedObjectReference("GuestFileManager", "guestOperationsFileManager");
            AuthManager = new ManagedObjectReference("GuestAuthManager", "guestOperationsAuthManager");
        }
    }

    public class GuestProcessManager : ViewBase
    {
        public GuestProcessManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        public long StartProgramInGuest(ManagedObjectReference vm, GuestAuthentication auth, GuestProgramSpec spec)
        {
            var inv = Inventory.For(Client);
            lock (inv)
            {
                var guest = inv.GuestFor(vm, auth);
                if (!File.Exists(guest.Map(spec.ProgramPath))) throw new VimException("File " + spec.ProgramPath + " was not found");
                // The pid is made up as the highest pid in Running plus 4, so an empty list gives
                // 4 and pids 4 and 120 give 124. In vSphere, the guest operating system issues the
                // pid.
                var process = new GuestProcessInfo
                {
                    Name = spec.ProgramPath.Substring(spec.ProgramPath.LastIndexOfAny(new[] { '\\', '/' }) + 1),
                    Pid = guest.Running.Select(p => p.Pid).DefaultIfEmpty(0).Max() + 4,
                    Owner = ((NamePasswordAuthentication)auth).Username,
                    CmdLine = ("\"" + spec.ProgramPath + "\" " + spec.Arguments).Trim(),
                    StartTime = DateTime.UtcNow
                };
                // No guest code runs here: the program is recorded as having run and ended at once with exit code 0.
                process.EndTime = process.StartTime;
                process.ExitCode = 0;
                guest.Running.Add(process);
                return process.Pid;
            }
        }

        public GuestProcessInfo[] ListProcessesInGuest(ManagedObjectReference vm, GuestAuthentication auth, long[] pids)
        {
            var inv = Inventory.For(Client);
            lock (inv) return inv.GuestFor(vm, auth).Running.Where(p => pids == null || pids.Contains(p.Pid)).ToArray();
        }
    }

    public class GuestFileManager : ViewBase
    {
        public GuestFileManager(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        private T OnDisk<T>(ManagedObjectReference vm, GuestAuthentication auth, string guestPath, Func<string, T> action)
        {
            var inv = Inventory.For(Client);
            lock (inv)
            {
                try { return action(inv.GuestFor(vm, auth).Map(guestPath)); }
                catch (IOException ex) { throw new VimException(ex.Message); }
            }
        }

        public GuestListFileInfo ListFilesInGuest(ManagedObjectReference vm, GuestAuthentication auth, string filePath, int? index, int? maxResults, string matchPattern)
        {
            return OnDisk(vm, auth, filePath, path =>
            {
                IEnumerable<string> entries;
                if (Directory.Exists(path)) entries = Directory.GetFileSystemEntries(path);
                else if (File.Exists(path)) entries = new[] { path };
                else throw new VimException("File " + filePath + " was not found");
                var files = entries.Select(e => new GuestFileInfo
                {
                    Path = System.IO.Path.GetFileName(e),
                    Type = Directory.Exists(e) ? "directory" : "file",
                    Size = Directory.Exists(e) ? 0 : new FileInfo(e).Length
                }).Where(f => matchPattern == null || Regex.IsMatch(f.Path, matchPattern)).ToList();
                var page = files.Skip(index ?? 0).Take(maxResults ?? int.MaxValue).ToArray();
                return new GuestListFileInfo { Files = page, Remaining = files.Count - (index ?? 0) - page.Length };
            });
        }

        public void MakeDirectoryInGuest(ManagedObjectReference vm, GuestAuthentication auth, string directoryPath, bool createParentDirectories)
        {
            OnDisk(vm, auth, directoryPath, path =>
            {
                if (Directory.Exists(path) || File.Exists(path)) throw new VimException("File " + directoryPath + " already exists");
                if (!createParentDirectories && !Directory.Exists(System.IO.Path.GetDirectoryName(path))) throw new VimException("File " + directoryPath + " was not found");
                Directory.CreateDirectory(path);
                return true;
            });
        }

        public void DeleteDirectoryInGuest(ManagedObjectReference vm, GuestAuthentication auth, string directoryPath, bool recursive)
        {
            OnDisk(vm, auth, directoryPath, path =>
            {
                if (!Directory.Exists(path)) throw new VimException("File " + directoryPath + " was not found");
                Directory.Delete(path, recursive);
                return true;
            });
        }

        public void DeleteFileInGuest(ManagedObjectReference vm, GuestAuthentication auth, string filePath)
        {
            OnDisk(vm, auth, filePath, path =>
            {
                if (!File.Exists(path)) throw new VimException("File " + filePath + " was not found");
                File.Delete(path);
                return true;
            });
        }

        // The transfer URL points straight at the file on the guest's disk; the caller PUTs or GETs it.
        public string InitiateFileTransferToGuest(ManagedObjectReference vm, GuestAuthentication auth, string guestFilePath, GuestFileAttributes fileAttributes, long fileSize, bool overwrite)
        {
            return OnDisk(vm, auth, guestFilePath, path =>
            {
                if (!Directory.Exists(System.IO.Path.GetDirectoryName(path))) throw new VimException("File " + guestFilePath + " was not found");
                if (File.Exists(path) && !overwrite) throw new VimException("File " + guestFilePath + " already exists");
                return new Uri(path).AbsoluteUri;
            });
        }

        public FileTransferInformation InitiateFileTransferFromGuest(ManagedObjectReference vm, GuestAuthentication auth, string guestFilePath)
        {
            return OnDisk(vm, auth, guestFilePath, path =>
            {
                if (!File.Exists(path)) throw new VimException("File " + guestFilePath + " was not found");
                // Attributes is always empty here, and Url is a local file URI. vSphere instead
                // returns the file's attributes and an HTTPS URL served by the host.
                return new FileTransferInformation { Attributes = new GuestFileAttributes(), Size = new FileInfo(path).Length, Url = new Uri(path).AbsoluteUri };
            });
        }
    }
}
