// Stand-in for the VMware vSphere SDK (VMware.Vim): inventory entities (virtual machines, hosts, datastores, networks) and their data.
using System;
using System.Linq;
using VMware.Vim.StandIn;

namespace VMware.Vim
{
    public enum VirtualMachinePowerState { poweredOff, poweredOn, suspended }
    public enum VirtualMachineToolsStatus { toolsNotInstalled, toolsNotRunning, toolsOk, toolsOld }
    public enum HostSystemConnectionState { connected, notResponding, disconnected }
    public enum HostSystemPowerState { poweredOn, poweredOff, standBy, unknown }
    public enum ManagedEntityStatus { gray, green, yellow, red }

    public class VirtualMachineFileInfo { public string VmPathName; }
    public class VirtualHardware { public int NumCPU; public int MemoryMB; }

    public class VirtualMachineConfigInfo
    {
        public string Name;
        public string Uuid;
        public string InstanceUuid;
        public string GuestId;
        public string GuestFullName;
        public string Version;
        public VirtualMachineFileInfo Files;
        public VirtualHardware Hardware;
    }

    public class VirtualMachineRuntimeInfo
    {
        public ManagedObjectReference Host;
        public VirtualMachinePowerState PowerState;
        public DateTime? BootTime;
    }

    public class GuestNicInfo
    {
        public string Network;
        public string MacAddress;
        public bool Connected;
        public int DeviceConfigId;
        public string[] IpAddress;
    }

    public class GuestInfo
    {
        public VirtualMachineToolsStatus? ToolsStatus;
        public string ToolsRunningStatus;
        public string ToolsVersion;
        public string GuestFamily;
        public string GuestFullName;
        public string GuestState;
        public string HostName;
        public string IpAddress;
        public GuestNicInfo[] Net;
    }

    public class VirtualMachineSnapshotTree
    {
        public ManagedObjectReference Snapshot;
        public string Name;
        public string Description;
        public DateTime CreateTime;
        public int Id;
        public VirtualMachinePowerState State;
        public VirtualMachineSnapshotTree[] ChildSnapshotList;
    }

    public class VirtualMachineSnapshotInfo
    {
        public ManagedObjectReference CurrentSnapshot;
        public VirtualMachineSnapshotTree[] RootSnapshotList;
    }

    public class VirtualMachine : EntityViewBase
    {
        public VirtualMachineConfigInfo Config;
        public VirtualMachineRuntimeInfo Runtime;
        public GuestInfo Guest;
        public VirtualMachineSnapshotInfo Snapshot;
        public ManagedObjectReference[] Datastore;
        public ManagedObjectReference[] Network;

        public VirtualMachine() { }
        public VirtualMachine(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        /// <summary>
        /// Unlike the vSphere SDK, which fills a view from the server through the client, this stub
        /// copies the data from the Inventory entry with the same MoRef. Config, Runtime, Snapshot
        /// and the reference arrays are the entry's own objects, not copies.
        /// </summary>
        internal override void Load(Inventory inv)
        {
            var r = inv.Find<VirtualMachine>(MoRef);
            Name = r.Name; Config = r.Config; Runtime = r.Runtime; Snapshot = r.Snapshot; Datastore = r.Datastore; Network = r.Network;
            // The guest answers only while it runs: tools state, name and addresses follow the power state.
            bool on = r.Runtime.PowerState == VirtualMachinePowerState.poweredOn;
            bool tools = r.Guest.ToolsStatus != VirtualMachineToolsStatus.toolsNotInstalled;
            Guest = new GuestInfo
            {
                ToolsStatus = !tools ? VirtualMachineToolsStatus.toolsNotInstalled : on ? r.Guest.ToolsStatus : VirtualMachineToolsStatus.toolsNotRunning,
                ToolsRunningStatus = on && tools ? "guestToolsRunning" : "guestToolsNotRunning",
                ToolsVersion = r.Guest.ToolsVersion,
                GuestFamily = r.Guest.GuestFamily,
                GuestFullName = on ? r.Guest.GuestFullName : null,
                GuestState = on && tools ? "running" : "notRunning",
                HostName = on && tools ? r.Guest.HostName : null,
                IpAddress = on && tools ? r.Guest.IpAddress : null,
                Net = on && tools ? r.Guest.Net : new GuestNicInfo[0]
            };
        }

        /// <summary>
        /// The power change is made directly on the Inventory entry, under a lock on that
        /// Inventory, rather than as a task run on a server.
        /// </summary>
        private void SetPowerState(VirtualMachinePowerState from, VirtualMachinePowerState to, bool needsTools, ManagedObjectReference host = null)
        {
            var inv = Inventory.For(Client);
            lock (inv)
            {
                var r = inv.Find<VirtualMachine>(MoRef);
                if ((r.Runtime.PowerState == VirtualMachinePowerState.poweredOn) != (from == VirtualMachinePowerState.poweredOn))
                    throw new VimException("The attempted operation cannot be performed in the current state (" + r.Runtime.PowerState + ").");
                if (needsTools && !new[] { VirtualMachineToolsStatus.toolsOk, VirtualMachineToolsStatus.toolsOld }.Contains(r.Guest.ToolsStatus ?? VirtualMachineToolsStatus.toolsNotInstalled))
                    throw new VimException("Operation failed since VMware tools are not running in this virtual machine.");
                r.Runtime = new VirtualMachineRuntimeInfo
                {
                    Host = host ?? r.Runtime.Host,
                    PowerState = to,
                    BootTime = to == VirtualMachinePowerState.poweredOn ? DateTime.UtcNow : (DateTime?)null
                };
                inv.Guests.First(g => g.Vm == r.MoRef.Value).Running = null;
            }
        }

        public void PowerOnVM(ManagedObjectReference host) { SetPowerState(VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.poweredOn, false, host); }
        public void PowerOffVM() { SetPowerState(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOff, false); }
        public void SuspendVM() { SetPowerState(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.suspended, false); }
        /// <summary>
        /// Here the guest is already poweredOff when the call returns. In vSphere, ShutdownGuest
        /// only passes the request to the guest's tools and returns before the guest has stopped.
        /// </summary>
        public void ShutdownGuest() { SetPowerState(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOff, true); }
        /// <summary>
        /// As with ShutdownGuest, the reboot here is complete on return. vSphere's RebootGuest
        /// returns once the request has been handed to the guest.
        /// </summary>
        public void RebootGuest() { SetPowerState(VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOn, true); }
    }

    public class HostSystemInfo { public string Vendor; public string Model; public string Uuid; }
    public class HostCpuInfo { public short NumCpuPackages; public short NumCpuCores; public short NumCpuThreads; public long Hz; }

    public class HostHardwareInfo
    {
        public HostSystemInfo SystemInfo;
        public HostCpuInfo CpuInfo;
        public long MemorySize;
    }

    public class HostConfigSummary { public string Name; public AboutInfo Product; }
    public class HostListSummaryQuickStats { public int? OverallCpuUsage; public int? OverallMemoryUsage; public int? Uptime; }

    public class HostListSummary
    {
        public HostConfigSummary Config;
        public HostListSummaryQuickStats QuickStats;
        public ManagedEntityStatus OverallStatus;
    }

    public class ElementDescription { public string Label; public string Summary; public string Key; }

    public class HostNumericSensorInfo
    {
        public string Name;
        public ElementDescription HealthState;
        public long CurrentReading;
        public int UnitModifier;
        public string BaseUnits;
        public string SensorType;
    }

    public class HostSystemHealthInfo { public HostNumericSensorInfo[] NumericSensorInfo; }
    public class HealthSystemRuntime { public HostSystemHealthInfo SystemHealthInfo; }

    public class HostRuntimeInfo
    {
        public HostSystemConnectionState ConnectionState;
        public HostSystemPowerState PowerState;
        public DateTime? BootTime;
        public HealthSystemRuntime HealthSystemRuntime;
    }

    public class PhysicalNicLinkInfo { public int SpeedMb; public bool Duplex; }

    public class PhysicalNic
    {
        public string Key;
        public string Device;
        public string Driver;
        public string Mac;
        public PhysicalNicLinkInfo LinkSpeed;
    }

    public class HostIpConfig { public string IpAddress; public string SubnetMask; }
    public class HostVirtualNicSpec { public HostIpConfig Ip; public string Mac; }
    public class HostVirtualNic { public string Device; public string Portgroup; public HostVirtualNicSpec Spec; }
    public class HostNetworkInfo { public PhysicalNic[] Pnic; public HostVirtualNic[] Vnic; }
    public class HostConfigInfo { public HostNetworkInfo Network; }

    public class HostSystem : EntityViewBase
    {
        public HostHardwareInfo Hardware;
        public HostListSummary Summary;
        public HostRuntimeInfo Runtime;
        public HostConfigInfo Config;
        public ManagedObjectReference[] Datastore;
        public ManagedObjectReference[] Vm;

        public HostSystem() { }
        public HostSystem(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        /// <summary>
        /// The host's data also comes from the Inventory. Vm is rebuilt from the machines whose
        /// Runtime.Host matches this host, and QuickStats are computed here rather than reported by
        /// the host as in vSphere.
        /// </summary>
        internal override void Load(Inventory inv)
        {
            var r = inv.Find<HostSystem>(MoRef);
            Name = r.Name; Hardware = r.Hardware; Runtime = r.Runtime; Config = r.Config; Datastore = r.Datastore;
            Vm = inv.VirtualMachines.Where(v => v.Runtime.Host.Value == r.MoRef.Value).Select(v => v.MoRef).ToArray();
            // Memory in use is what the powered-on machines of the host are given; uptime runs from the boot time.
            var running = inv.VirtualMachines.Where(v => v.Runtime.Host.Value == r.MoRef.Value && v.Runtime.PowerState == VirtualMachinePowerState.poweredOn);
            Summary = new HostListSummary
            {
                Config = r.Summary.Config,
                OverallStatus = r.Summary.OverallStatus,
                QuickStats = new HostListSummaryQuickStats
                {
                    OverallCpuUsage = r.Summary.QuickStats.OverallCpuUsage,
                    OverallMemoryUsage = r.Summary.QuickStats.OverallMemoryUsage + running.Sum(v => v.Config.Hardware.MemoryMB),
                    Uptime = r.Runtime.BootTime.HasValue ? (int)(DateTime.UtcNow - r.Runtime.BootTime.Value).TotalSeconds : (int?)null
                }
            };
        }
    }

    public class DatastoreSummary
    {
        public string Name;
        public string Url;
        public string Type;
        public long Capacity;
        public long FreeSpace;
        public bool Accessible;
    }

    public class Datastore : EntityViewBase
    {
        public DatastoreSummary Summary;
        public Datastore() { }
        public Datastore(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        /// <summary>
        /// Only Name and Summary are filled, taken from the Inventory entry rather than read from a
        /// server.
        /// </summary>
        internal override void Load(Inventory inv)
        {
            var r = inv.Find<Datastore>(MoRef);
            Name = r.Name; Summary = r.Summary;
        }
    }

    public class Network : EntityViewBase
    {
        public Network() { }
        public Network(VimClient client, ManagedObjectReference moRef) : base(client, moRef) { }

        /// <summary>
        /// Only the name is filled, and it comes from the Inventory entry.
        /// </summary>
        internal override void Load(Inventory inv) { Name = inv.Find<Network>(MoRef).Name; }
    }
}
