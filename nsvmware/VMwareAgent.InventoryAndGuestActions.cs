/*
 * Reads inventory, performance and health data from a vSphere server through the VMware.Vim client
 * and copies it into PelbeVel objects; it also runs power actions and guest file and process
 * operations on virtual machines. Lookups by UUID go through the SearchIndex, and every view is
 * refreshed with UpdateViewData before its properties are read. Conversion helpers then fetch
 * related host and datastore views one by one, so one converted object can cost several server
 * round trips. Most getters catch exceptions, report them through ReportError, which sets
 * StatusMessage and raises ErrorMessageEvent, and return null (0 for uptime). Action methods
 * instead return a VMActionResult or a bool. Guest operations share GuestActionByInstanceUUID and
 * build their guest credentials with getGuestAuthentication.
 */
using VMware.Vim;
using PelbeVel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace nsvmware
{
    public partial class VMwareAgent
    {
        public enum VMwareSessionType
        {
            None,
            SOAP,
            VirtualCenter,
            ESXi
        }

        // vCenter and ESXi hosts mostly present self-signed certificates
        private bool CheckRemoteserverCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        /// <summary>
        /// Builds the text "Error in &lt;Source&gt; : &lt;message&gt;", stores it in StatusMessage
        /// and passes the same text to the event, so a caller can read it afterwards either way;
        /// the calling method chooses its own failure value.
        /// </summary>
        private void ReportError(string Source, Exception ex)
        {
            StatusMessage = "Error in " + Source + " : " + ex.Message;
            // The handler is raised only when someone has subscribed; without the check, raising
            // an unsubscribed event would throw from inside a catch block.
            if (ErrorMessageEvent != null)
            {
                ErrorMessageEvent(StatusMessage);
            }
        }

        #region "Inventory"

        /// <summary>
        /// Searches the whole inventory (null datacenter) for a virtual machine by its instance
        /// UUID, not its BIOS UUID, and returns null when none matches. Exceptions from the search
        /// or refresh are left to the caller's try block.
        /// </summary>
        private VirtualMachine getVMByInstanceUUID(string InstanceUUID)
        {
            var searchIndex = new SearchIndex(vmClient, vmContent.SearchIndex);
            // The arguments are datacenter, uuid, vmSearch = true and instanceUuid = true, which
            // limits the match to virtual machines and to the instance UUID field.
            var moRef = searchIndex.FindByUuid(null, InstanceUUID, true, true);
            if (Information.IsNothing(moRef))
            {
                return null;
            }

            var vm = new VirtualMachine(vmClient, moRef);
            // Without this refresh, Config, Runtime and Guest would not be loaded for the
            // conversion helpers that read them.
            vm.UpdateViewData();
            return vm;
        }

        /// <summary>
        /// Same search with vmSearch false, so only hosts match, by the hardware UUID that
        /// vmHostFromHostSystem stores as vmUUID; returns null when none matches.
        /// </summary>
        private HostSystem getHostSystemByUUID(string HostUUID)
        {
            var searchIndex = new SearchIndex(vmClient, vmContent.SearchIndex);
            var moRef = searchIndex.FindByUuid(null, HostUUID, false, null);
            if (Information.IsNothing(moRef))
            {
                return null;
            }

            var host = new HostSystem(vmClient, moRef);
            host.UpdateViewData();
            return host;
        }

        /// <summary>
        /// Expects a datastore whose view data is already loaded. Sizes are taken from the summary
        /// in bytes, and the used size is derived, e.g. Capacity 500 GiB and FreeSpace 120 GiB give
        /// UsedStorage 380 GiB.
        /// </summary>
        private PelbeVel.vmDatastore vmDatastoreFromDatastore(Datastore ds)
        {
            var vmds = new PelbeVel.vmDatastore();
            vmds.Name = ds.Name;
            vmds.vmID = ds.MoRef.Value;
            vmds.TotalStorage = ds.Summary.Capacity;
            vmds.FreeStorage = ds.Summary.FreeSpace;
            vmds.UsedStorage = ds.Summary.Capacity - ds.Summary.FreeSpace;
            vmds.DatastoreType = ds.Summary.Type;
            vmds.DatastoreURL = ds.Summary.Url;
            vmds.Accessable = ds.Summary.Accessible;
            return vmds;
        }

        /// <summary>
        /// A null reference array yields an empty list. Each reference costs its own UpdateViewData
        /// call before it is converted.
        /// </summary>
        private List<PelbeVel.vmDatastore> vmDatastoresFromMoRefs(ManagedObjectReference[] MoRefs)
        {
            var vmdsList = new List<PelbeVel.vmDatastore>();
            // Host and VM datastore properties can be null, so null is replaced by an empty array
            // rather than being iterated.
            foreach (var moRef in MoRefs ?? new ManagedObjectReference[0])
            {
                var ds = new Datastore(vmClient, moRef);
                ds.UpdateViewData();
                vmdsList.Add(vmDatastoreFromDatastore(ds));
            }

            return vmdsList;
        }

        /// <summary>
        /// Hosts have a single hardware UUID, so it fills both vmUUID and vmInstanceUUID. The IP
        /// address is taken from the first VMkernel adapter only, and the datastore list adds one
        /// server call per datastore.
        /// </summary>
        private PelbeVel.vmHost vmHostFromHostSystem(HostSystem host)
        {
            var vmh = new PelbeVel.vmHost();
            vmh.vmMoref = host.MoRef.Value;
            vmh.vmUUID = host.Hardware.SystemInfo.Uuid;
            vmh.vmInstanceUUID = host.Hardware.SystemInfo.Uuid;
            vmh.Name = host.Name;
            vmh.Hostname = host.Summary.Config.Name;
            // The null-conditional chain covers hosts whose config or network section is not
            // loaded, such as disconnected hosts; IPAddress then keeps its default.
            if (!Information.IsNothing(host.Config?.Network?.Vnic) && host.Config.Network.Vnic.Length > 0)
            {
                vmh.IPAddress = host.Config.Network.Vnic[0].Spec.Ip.IpAddress;
            }

            vmh.vmHostRuntimeState = host.Runtime.PowerState.ToString();
            vmh.vmHostState = host.Runtime.ConnectionState.ToString();
            vmh.Datastore = vmDatastoresFromMoRefs(host.Datastore);
            vmh.ProductName = host.Summary.Config.Product.Name;
            vmh.ProductVersion = host.Summary.Config.Product.Version;
            vmh.ProductBuild = host.Summary.Config.Product.Build;
            vmh.CPUCount = host.Hardware.CpuInfo.NumCpuPackages;
            vmh.CPUCores = host.Hardware.CpuInfo.NumCpuCores;
            // Integer division truncates to whole MHz, e.g. 2,299,999,000 Hz gives 2299.
            vmh.CPUMhz = (int)(host.Hardware.CpuInfo.Hz / 1000000);
            return vmh;
        }

        /// <summary>
        /// Expects a refreshed VM view. It also loads the VM's host to read that host's hardware
        /// UUID, and loads each datastore, so every converted guest costs at least one extra round
        /// trip. The power flags are derived from the power state and the tools status.
        /// </summary>
        private PelbeVel.vmGuest vmGuestFromVirtualMachine(VirtualMachine vm)
        {
            var guest = new PelbeVel.vmGuest();
            bool poweredOn = vm.Runtime.PowerState == VirtualMachinePowerState.poweredOn;
            // Compared as a string with the vSphere value for running tools; any other value,
            // including null, counts as not running.
            bool toolsRunning = vm.Guest.ToolsRunningStatus == "guestToolsRunning";
            int hwVersion;
            guest.IPAddress = vm.Guest.IpAddress;
            guest.vmMoref = vm.MoRef.Value;
            guest.vmUUID = vm.Config.Uuid;
            guest.vmInstanceUUID = vm.Config.InstanceUuid;
            guest.vmPath = vm.Config.Files.VmPathName;
            guest.Name = vm.Name;
            guest.Hostname = vm.Guest.HostName;
            guest.ConfiguredGuestOS = vm.Config.GuestFullName;
            guest.RunningGuestOS = vm.Guest.GuestFullName;
            guest.GuestFamily = vm.Guest.GuestFamily;
            guest.GuestState = vm.Guest.GuestState;
            guest.PowerState = vm.Runtime.PowerState.ToString();
            // Stores the numeric value of the ToolsStatus enum as text, and uses toolsNotInstalled
            // when the server reports no status.
            guest.GuestToolState = ((int)(vm.Guest.ToolsStatus ?? VirtualMachineToolsStatus.toolsNotInstalled)).ToString();
            guest.GuestToolsVersion = vm.Guest.ToolsVersion;
            guest.GuestVersion = vm.Config.Version;
            // Strips the "vmx-" prefix, e.g. "vmx-13" gives 13; a null version becomes "" and
            // fails the parse, so GuestHWVersion keeps its default.
            if (int.TryParse((vm.Config.Version ?? "").Replace("vmx-", ""), out hwVersion))
            {
                guest.GuestHWVersion = hwVersion;
            }

            // vm.Runtime.Host is only a reference, so the host view has to be loaded to read its
            // UUID.
            var host = new HostSystem(vmClient, vm.Runtime.Host);
            host.UpdateViewData();
            guest.vmHostUUID = host.Hardware.SystemInfo.Uuid;
            // The Snapshot property is non-null only when the VM has at least one snapshot.
            guest.vmSnapshot = !Information.IsNothing(vm.Snapshot);
            guest.Datastore = vmDatastoresFromMoRefs(vm.Datastore);
            var nics = vm.Guest.Net ?? new GuestNicInfo[0];
            for (int i = 0; i < nics.Length; i++)
            {
                var nic = new PelbeVel.vmGuestNic();
                nic.Name = "Network adapter " + (i + 1);
                nic.Connected = nics[i].Connected;
                nic.MacAddress = nics[i].MacAddress;
                nic.NetworkName = nics[i].Network;
                nic.IPAddress = (nics[i].IpAddress ?? new string[0]).FirstOrDefault(ip => !ip.Contains(":"));
                nic.IPv6Address = (nics[i].IpAddress ?? new string[0]).FirstOrDefault(ip => ip.Contains(":"));
                guest.Nics.Add(nic);
                guest.MACAddresses.Add(nics[i].MacAddress);
                guest.IPAddresses.AddRange(nics[i].IpAddress ?? new string[0]);
            }

            // When no adapter reports addresses, the primary guest IP is kept so that IPAddresses
            // is not empty whenever the guest reports one.
            if (guest.IPAddresses.Count == 0 && !string.IsNullOrEmpty(vm.Guest.IpAddress))
            {
                guest.IPAddresses.Add(vm.Guest.IpAddress);
            }

            // Any state other than poweredOn, including suspended, allows power on. Restart,
            // shutdown and standby act through the guest OS, so they also need running tools,
            // while power off and suspend need only a running VM.
            guest.canPowerOn = !poweredOn;
            guest.canPowerOff = poweredOn;
            guest.canSuspend = poweredOn;
            guest.canRestart = poweredOn && toolsRunning;
            guest.canShutdown = poweredOn && toolsRunning;
            guest.canStandby = poweredOn && toolsRunning;
            // BootTime is optional; when it is absent LastPoweredOn keeps its default.
            if (vm.Runtime.BootTime.HasValue)
            {
                guest.LastPoweredOn = vm.Runtime.BootTime.Value;
            }

            guest.NumCPU = vm.Config.Hardware.NumCPU;
            guest.MemoryMB = vm.Config.Hardware.MemoryMB;
            return guest;
        }

        /// <summary>
        /// Converts one snapshot node and, recursively, all nodes below it; each child is given
        /// this node's moref as its parent, and a root is passed null. The recursion depth equals
        /// the depth of the snapshot tree.
        /// </summary>
        private PelbeVel.vmSnapshotInfo vmSnapshotFromSnapshotTree(VirtualMachine vm, VirtualMachineSnapshotTree tree, string ParentMoref)
        {
            var snapshot = new PelbeVel.vmSnapshotInfo();
            snapshot.SnapshotMoref = tree.Snapshot.Value;
            snapshot.Name = tree.Name;
            snapshot.Description = tree.Description;
            snapshot.Createtime = tree.CreateTime;
            snapshot.vmMoref = vm.MoRef.Value;
            snapshot.vmUUID = vm.Config.InstanceUuid;
            snapshot.vmName = vm.Name;
            snapshot.State = tree.State.ToString();
            snapshot.Id = tree.Id;
            snapshot.ParrentSnapshotMoref = ParentMoref;
            if (!Information.IsNothing(tree.ChildSnapshotList) && tree.ChildSnapshotList.Length > 0)
            {
                // Children are converted only when the list is non-empty, so a leaf keeps
                // ChildSnapshots at whatever the vmSnapshotInfo constructor sets.
                snapshot.ChildSnapshots = tree.ChildSnapshotList.Select(child => vmSnapshotFromSnapshotTree(vm, child, tree.Snapshot.Value)).ToList();
            }

            return snapshot;
        }

        private IEnumerable<VirtualMachineSnapshotTree> allSnapshotTrees(VirtualMachineSnapshotTree[] trees)
        {
            // Flattens the forest depth first, each node before its descendants, e.g. root A with
            // children B (which has child C) and D yields A, B, C, D. A null child list yields
            // nothing and ends the recursion; the result is lazy, so each enumeration walks the
            // trees again.
            return (trees ?? new VirtualMachineSnapshotTree[0]).SelectMany(tree => new[] { tree }.Concat(allSnapshotTrees(tree.ChildSnapshotList)));
        }

        public List<PelbeVel.vmGuest> getVMsByState(string VMState)
        {
            // An empty VMState returns every virtual machine, else those in that power state (poweredOn, poweredOff, suspended)
            try
            {
                var vmGuests = new List<PelbeVel.vmGuest>();
                // With no start entity and no filter, FindEntityViews returns every VirtualMachine
                // in the inventory with its properties loaded.
                foreach (VirtualMachine vm in vmClient.FindEntityViews(typeof(VirtualMachine), null, null, null))
                {
                    // The state name is compared exactly and case-sensitively, so an unknown or
                    // misspelled state returns an empty list, not null; null is returned only
                    // after an error.
                    if (string.IsNullOrEmpty(VMState) || vm.Runtime.PowerState.ToString() == VMState)
                    {
                        vmGuests.Add(vmGuestFromVirtualMachine(vm));
                    }
                }

                return vmGuests;
            }
            catch (Exception ex)
            {
                ReportError("getVMsByState", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns null both when no VM matches and after an error; only the error path goes
        /// through ReportError.
        /// </summary>
        public PelbeVel.vmGuest getvmGuestByInstanceUUID(string InstanceUUID)
        {
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                return Information.IsNothing(vm) ? null : vmGuestFromVirtualMachine(vm);
            }
            catch (Exception ex)
            {
                ReportError("getvmGuestByInstanceUUID", ex);
                return null;
            }
        }

        /// <summary>
        /// There is no try block here: errors are already caught in getvmGuestByInstanceUUID and
        /// come back as null. It builds the full guest, with its host and datastore lookups, and
        /// then copies only the state fields.
        /// </summary>
        public PelbeVel.vmGuestInfoState getvmGuestInfostateByInstanceUUID(string InstanceUUID)
        {
            var guest = getvmGuestByInstanceUUID(InstanceUUID);
            if (Information.IsNothing(guest))
            {
                return null;
            }

            var infoState = new PelbeVel.vmGuestInfoState();
            infoState.PowerState = guest.PowerState;
            infoState.GuestState = guest.GuestState;
            infoState.GuestToolState = guest.GuestToolState;
            infoState.GuestToolsVersion = guest.GuestToolsVersion;
            infoState.GuestVersion = guest.GuestVersion;
            infoState.GuestHWVersion = guest.GuestHWVersion;
            infoState.vmSnapShot = guest.vmSnapshot;
            infoState.canPowerOn = guest.canPowerOn;
            infoState.canPowerOff = guest.canPowerOff;
            infoState.canRestart = guest.canRestart;
            infoState.canShutdown = guest.canShutdown;
            infoState.canSuspend = guest.canSuspend;
            infoState.canStandby = guest.canStandby;
            return infoState;
        }

        /// <summary>
        /// Status is true whenever the VM is found, even if the guest reports no family and
        /// StatusText ends up null or empty.
        /// </summary>
        public PelbeVel.VMActionResult getvmguestFamilyByInstanceUUID(string InstanceUUID)
        {
            var oResult = new PelbeVel.VMActionResult();
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                if (!Information.IsNothing(vm))
                {
                    oResult.Status = true;
                    oResult.StatusText = vm.Guest.GuestFamily;
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Could not find Virtual Machine by InstanceUUID " + InstanceUUID;
                }
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in getvmguestFamilyByInstanceUUID " + ex.Message;
            }

            return oResult;
        }

        /// <summary>
        /// Each host is converted with its datastores loaded, so the number of server calls grows
        /// with hosts times datastores.
        /// </summary>
        public List<PelbeVel.vmHost> getAllHosts()
        {
            try
            {
                var vmHosts = new List<PelbeVel.vmHost>();
                foreach (HostSystem host in vmClient.FindEntityViews(typeof(HostSystem), null, null, null))
                {
                    vmHosts.Add(vmHostFromHostSystem(host));
                }

                return vmHosts;
            }
            catch (Exception ex)
            {
                ReportError("getAllHosts", ex);
                return null;
            }
        }

        public PelbeVel.vmHost getVMHostByUUID(string HostUUID)
        {
            try
            {
                var host = getHostSystemByUUID(HostUUID);
                return Information.IsNothing(host) ? null : vmHostFromHostSystem(host);
            }
            catch (Exception ex)
            {
                ReportError("getVMHostByUUID", ex);
                return null;
            }
        }

        /// <summary>
        /// Builds the reference straight from a moref value such as "host-42", with no search; an
        /// unknown value fails in UpdateViewData and ends in ReportError and null.
        /// </summary>
        public PelbeVel.vmHost getVMHostByMoRef(string MoRef)
        {
            try
            {
                var host = new HostSystem(vmClient, new ManagedObjectReference("HostSystem", MoRef));
                host.UpdateViewData();
                return vmHostFromHostSystem(host);
            }
            catch (Exception ex)
            {
                ReportError("getVMHostByMoRef", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns null when the host is not found or on error; otherwise returns one entry per
        /// physical NIC, indexed 1, 2, 3 in array order.
        /// </summary>
        public List<PelbeVel.SNMP_IfIndexOperationalStatus> getPhysicalNicsFromHostByHostUUID(string HostUUID)
        {
            try
            {
                var host = getHostSystemByUUID(HostUUID);
                if (Information.IsNothing(host))
                {
                    return null;
                }

                var nics = new List<PelbeVel.SNMP_IfIndexOperationalStatus>();
                var pnics = host.Config.Network.Pnic ?? new PhysicalNic[0];
                for (int i = 0; i < pnics.Length; i++)
                {
                    var nic = new PelbeVel.SNMP_IfIndexOperationalStatus();
                    nic.InterfaceType = PelbeVel.SNMP_InterfaceType.VMwareInterfaces;
                    nic.NodeIndex = i + 1;
                    nic.NodeIfName = pnics[i].Device;
                    nic.NodeDescr = host.Name + " " + pnics[i].Device + " " + pnics[i].Driver;
                    nic.NodePhysAddress = pnics[i].Mac;
                    // No link speed means the link is down (ifOperStatus 1 up, 2 down)
                    nic.NodeSpeed = Information.IsNothing(pnics[i].LinkSpeed) ? 0 : (long)pnics[i].LinkSpeed.SpeedMb * 1000000;
                    nic.NodeOperStatus = Information.IsNothing(pnics[i].LinkSpeed) ? 2 : 1;
                    nics.Add(nic);
                }

                return nics;
            }
            catch (Exception ex)
            {
                ReportError("getPhysicalNicsFromHostByHostUUID", ex);
                return null;
            }
        }

        /// <summary>
        /// FindEntityViews returns the datastore views already filled, so no extra UpdateViewData
        /// is needed per datastore.
        /// </summary>
        public List<PelbeVel.vmDatastore> getDataStores()
        {
            try
            {
                var vmdsList = new List<PelbeVel.vmDatastore>();
                foreach (Datastore ds in vmClient.FindEntityViews(typeof(Datastore), null, null, null))
                {
                    vmdsList.Add(vmDatastoreFromDatastore(ds));
                }

                return vmdsList;
            }
            catch (Exception ex)
            {
                ReportError("getDataStores", ex);
                return null;
            }
        }

        public PelbeVel.StorageData getDatastoreData(string DatastoreID)
        {
            try
            {
                // Builds the reference from a moref value such as "datastore-12"; an unknown value
                // throws, which is reported, and null is returned.
                var ds = new Datastore(vmClient, new ManagedObjectReference("Datastore", DatastoreID));
                ds.UpdateViewData();
                var storage = new PelbeVel.StorageData();
                storage.totalstorage = ds.Summary.Capacity;
                storage.freestorage = ds.Summary.FreeSpace;
                storage.usedstorage = ds.Summary.Capacity - ds.Summary.FreeSpace;
                return storage;
            }
            catch (Exception ex)
            {
                ReportError("getDatastoreData", ex);
                return null;
            }
        }

        public List<PelbeVel.vmNetwork> getAllNetworks()
        {
            try
            {
                var vmNetworks = new List<PelbeVel.vmNetwork>();
                foreach (Network net in vmClient.FindEntityViews(typeof(Network), null, null, null))
                {
                    var vmNet = new PelbeVel.vmNetwork();
                    vmNet.vmMoref = net.MoRef.Value;
                    vmNet.NetworkName = net.Name;
                    // The managed object type name is stored as SwitchType, so the value depends
                    // on the kind of object that FindEntityViews returned for each network.
                    vmNet.SwitchType = net.MoRef.Type;
                    vmNetworks.Add(vmNet);
                }

                return vmNetworks;
            }
            catch (Exception ex)
            {
                ReportError("getAllNetworks", ex);
                return null;
            }
        }

        public List<PelbeVel.vmSnapshotInfo> getAllSnapshots()
        {
            // Returns the root snapshot of each virtual machine, with the snapshots taken after it in ChildSnapshots
            try
            {
                var snapshots = new List<PelbeVel.vmSnapshotInfo>();
                foreach (VirtualMachine vm in vmClient.FindEntityViews(typeof(VirtualMachine), null, null, null))
                {
                    // VMs without snapshots are skipped, and a VM with several root snapshots adds
                    // one entry per root.
                    if (!Information.IsNothing(vm.Snapshot))
                    {
                        snapshots.AddRange(vm.Snapshot.RootSnapshotList.Select(tree => vmSnapshotFromSnapshotTree(vm, tree, null)));
                    }
                }

                return snapshots;
            }
            catch (Exception ex)
            {
                ReportError("getAllSnapshots", ex);
                return null;
            }
        }

        /// <summary>
        /// Walks every snapshot of the VM to find the node whose moref equals CurrentSnapshot, then
        /// walks again to find the node whose child list holds it. The list is empty when the VM is
        /// missing or has no snapshots, and the entry still carries the children of the current
        /// snapshot.
        /// </summary>
        public List<PelbeVel.vmSnapshotInfo> getCurrentSnapshotByVMUUID(string InstanceUUID)
        {
            try
            {
                var snapshots = new List<PelbeVel.vmSnapshotInfo>();
                var vm = getVMByInstanceUUID(InstanceUUID);
                if (!Information.IsNothing(vm) && !Information.IsNothing(vm.Snapshot))
                {
                    foreach (var tree in allSnapshotTrees(vm.Snapshot.RootSnapshotList))
                    {
                        if (tree.Snapshot.Value == vm.Snapshot.CurrentSnapshot.Value)
                        {
                            // A current snapshot at root level has no parent, so parent is null
                            // and ParrentSnapshotMoref stays null.
                            var parent = allSnapshotTrees(vm.Snapshot.RootSnapshotList).FirstOrDefault(p => (p.ChildSnapshotList ?? new VirtualMachineSnapshotTree[0]).Contains(tree));
                            snapshots.Add(vmSnapshotFromSnapshotTree(vm, tree, parent?.Snapshot.Value));
                        }
                    }
                }

                return snapshots;
            }
            catch (Exception ex)
            {
                ReportError("getCurrentSnapshotByVMUUID", ex);
                return null;
            }
        }

        public PelbeVel.VMActionResult checkIfSnapshotExistInGuestByVMUUID(string InstanceUUID, string SnapshotMoref)
        {
            // Status tells whether the check ran, StatusText holds TRUE or FALSE
            var oResult = new PelbeVel.VMActionResult();
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                // A missing VM or a VM without snapshots gives FALSE rather than an error. Morefs
                // are compared exactly, e.g. "snapshot-7", and at any depth of the tree.
                bool exists = !Information.IsNothing(vm) && !Information.IsNothing(vm.Snapshot) && allSnapshotTrees(vm.Snapshot.RootSnapshotList).Any(tree => tree.Snapshot.Value == SnapshotMoref);
                oResult.Status = true;
                oResult.StatusText = exists ? "TRUE" : "FALSE";
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in checkIfSnapshotExistInGuestByVMUUID " + ex.Message;
            }

            return oResult;
        }

        #endregion

        #region "Host performance and health"

        public PelbeVel.CPUData getHostCPUPerf(string HostUUID)
        {
            try
            {
                var host = getHostSystemByUUID(HostUUID);
                if (Information.IsNothing(host))
                {
                    return null;
                }

                // Usage in MHz against the capacity of all cores, in percent
                var cpu = new PelbeVel.CPUData();
                // Capacity is whole MHz per core times the core count, e.g. 2,400,000,000 Hz and
                // 16 cores give 38,400 MHz.
                long capacityMhz = host.Hardware.CpuInfo.Hz / 1000000 * host.Hardware.CpuInfo.NumCpuCores;
                // Usage 9,600 MHz against 38,400 gives 25. The 100L keeps the product in long, a
                // missing usage counts as 0, and zero capacity yields 0 instead of dividing by
                // zero.
                cpu.avgval = capacityMhz > 0 ? (int)((host.Summary.QuickStats.OverallCpuUsage ?? 0) * 100L / capacityMhz) : 0;
                return cpu;
            }
            catch (Exception ex)
            {
                ReportError("getHostCPUPerf", ex);
                return null;
            }
        }

        public PelbeVel.MemoryData getHostMemPerf(string HostUUID)
        {
            try
            {
                var host = getHostSystemByUUID(HostUUID);
                if (Information.IsNothing(host))
                {
                    return null;
                }

                var mem = new PelbeVel.MemoryData();
                mem.totalmemory = host.Hardware.MemorySize;
                // The quick stat is in MB, while MemorySize is in bytes, so it is scaled by
                // 1,048,576 to match.
                mem.usedmemory = (host.Summary.QuickStats.OverallMemoryUsage ?? 0) * 1048576L;
                mem.freememory = mem.totalmemory - mem.usedmemory;
                // e.g. 68,719,476,736 bytes total with 16,384 MB used gives 25 percent used and 75
                // percent free, truncated to whole percent; at zero total the percentages keep
                // their defaults.
                if (mem.totalmemory > 0)
                {
                    mem.usedmemoryPercent = mem.usedmemory * 100 / mem.totalmemory;
                    mem.freememoryPercent = 100 - mem.usedmemoryPercent;
                }

                return mem;
            }
            catch (Exception ex)
            {
                ReportError("getHostMemPerf", ex);
                return null;
            }
        }

        public long getHostSysUptimeByHostUUID(string HostUUID)
        {
            // Uptime in seconds
            try
            {
                var host = getHostSystemByUUID(HostUUID);
                // A missing host, a missing uptime value and an error all give 0, so callers
                // cannot tell them apart.
                return Information.IsNothing(host) ? 0 : host.Summary.QuickStats.Uptime ?? 0;
            }
            catch (Exception ex)
            {
                ReportError("getHostSysUptimeByHostUUID", ex);
                return 0;
            }
        }

        public PelbeVel.SNMP_Data getHostAvailabilityStatusByHostUUID(string HostUUID)
        {
            try
            {
                // Times only the UUID search and view refresh against the server, not a network
                // ping to the host.
                var stopper = Stopwatch.StartNew();
                var host = getHostSystemByUUID(HostUUID);
                stopper.Stop();
                if (Information.IsNothing(host))
                {
                    return null;
                }

                var status = new PelbeVel.SNMP_Data();
                // Available only when the host is both connected and powered on; DataLoss is then
                // 0, and it is 100 in every other case.
                status.Status = host.Runtime.ConnectionState == HostSystemConnectionState.connected && host.Runtime.PowerState == HostSystemPowerState.poweredOn;
                status.Value = host.Runtime.ConnectionState.ToString();
                status.StatusText = "vmHost " + host.Name + " " + host.Runtime.ConnectionState + ", " + host.Runtime.PowerState;
                status.ResponseTime = (int)stopper.ElapsedMilliseconds;
                status.DataLoss = status.Status ? 0 : 100;
                return status;
            }
            catch (Exception ex)
            {
                ReportError("getHostAvailabilityStatusByHostUUID", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns null when the host or its health info is missing, and an empty array when the
        /// health info has no numeric sensors, so callers can tell no data from no sensors.
        /// Exceptions reach the caller's try block.
        /// </summary>
        private HostNumericSensorInfo[] getHostSensors(string HostUUID)
        {
            var host = getHostSystemByUUID(HostUUID);
            if (Information.IsNothing(host) || Information.IsNothing(host.Runtime.HealthSystemRuntime?.SystemHealthInfo))
            {
                return null;
            }

            return host.Runtime.HealthSystemRuntime.SystemHealthInfo.NumericSensorInfo ?? new HostNumericSensorInfo[0];
        }

        public List<PelbeVel.vmHostHardwareHealthSensor> getHostHardwareHealthSensors(string HostUUID)
        {
            try
            {
                var sensors = getHostSensors(HostUUID);
                if (Information.IsNothing(sensors))
                {
                    return null;
                }

                var vmSensors = new List<PelbeVel.vmHostHardwareHealthSensor>();
                foreach (var sensor in sensors)
                {
                    var vmSensor = new PelbeVel.vmHostHardwareHealthSensor();
                    vmSensor.Name = sensor.Name;
                    vmSensor.Category = sensor.SensorType;
                    // The reading is CurrentReading times ten to the power of UnitModifier
                    vmSensor.CurrentReading = (sensor.CurrentReading * Math.Pow(10, sensor.UnitModifier)).ToString();
                    vmSensor.BaseUnit = sensor.BaseUnits;
                    // Holds the health key as reported, such as "green", or null when the sensor
                    // has no health state.
                    vmSensor.State = sensor.HealthState?.Key;
                    vmSensors.Add(vmSensor);
                }

                return vmSensors;
            }
            catch (Exception ex)
            {
                ReportError("getHostHardwareHealthSensors", ex);
                return null;
            }
        }

        public PelbeVel.VMActionResult getHostHardwareHealthSensorStatus(string HostUUID)
        {
            // DataString holds the number of green, yellow, red and other sensors, in that order
            var oResult = new PelbeVel.VMActionResult();
            try
            {
                var sensors = getHostSensors(HostUUID);
                if (Information.IsNothing(sensors))
                {
                    oResult.Status = false;
                    oResult.StatusText = "No hardware health information for host " + HostUUID;
                    return oResult;
                }

                // Keys are lowered first, so the match ignores case; a missing key becomes "" and,
                // like any other key, falls into the fourth count.
                var states = sensors.Select(sensor => (sensor.HealthState?.Key ?? "").ToLower()).ToList();
                int greens = states.Count(state => state == "green");
                int yellows = states.Count(state => state == "yellow");
                int reds = states.Count(state => state == "red");
                oResult.DataString.Add(greens.ToString());
                oResult.DataString.Add(yellows.ToString());
                oResult.DataString.Add(reds.ToString());
                // e.g. states green, green, yellow and "" give the strings 2, 1, 0 and 1.
                oResult.DataString.Add((states.Count - greens - yellows - reds).ToString());
                oResult.Status = true;
                oResult.StatusText = "Green " + greens + ", Yellow " + yellows + ", Red " + reds;
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in getHostHardwareHealthSensorStatus " + ex.Message;
            }

            return oResult;
        }

        #endregion

        #region "Power"

        /// <summary>
        /// Resolves the VM and runs the given action. A missing VM sets StatusMessage without
        /// raising ErrorMessageEvent, while an exception goes through ReportError with ActionName
        /// as the source. True means only that the action call returned without throwing.
        /// </summary>
        private bool PowerActionByInstanceUUID(string InstanceUUID, string ActionName, Action<VirtualMachine> PowerAction)
        {
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                if (Information.IsNothing(vm))
                {
                    StatusMessage = "Could not find Virtual Machine by InstanceUUID " + InstanceUUID;
                    return false;
                }

                PowerAction(vm);
                StatusMessage = ActionName + " " + vm.Name;
                return true;
            }
            catch (Exception ex)
            {
                ReportError(ActionName, ex);
                return false;
            }
        }

        public bool PowerOnGuestByInstanceUUID(string InstanceUUID, string HostMoRef)
        {
            // An empty HostMoRef starts the virtual machine on its current host
            return PowerActionByInstanceUUID(InstanceUUID, "PowerOn", vm => vm.PowerOnVM(string.IsNullOrEmpty(HostMoRef) ? null : new ManagedObjectReference("HostSystem", HostMoRef)));
        }

        public bool PowerOffGuestByInstanceUUID(string InstanceUUID)
        {
            return PowerActionByInstanceUUID(InstanceUUID, "PowerOff", vm => vm.PowerOffVM());
        }

        public bool RestartGuestByInstanceUUID(string InstanceUUID)
        {
            // RebootGuest acts through VMware Tools in the guest, which is why canRestart also
            // requires tools to be running.
            return PowerActionByInstanceUUID(InstanceUUID, "Restart", vm => vm.RebootGuest());
        }

        public bool ShutdownGuestByInstannceUUID(string InstanceUUID)
        {
            // ShutdownGuest goes through the guest OS as well, matching the canShutdown flag.
            return PowerActionByInstanceUUID(InstanceUUID, "Shutdown", vm => vm.ShutdownGuest());
        }

        public bool SuspendGuestByInstanceUUID(string InstanceUUID)
        {
            return PowerActionByInstanceUUID(InstanceUUID, "Suspend", vm => vm.SuspendVM());
        }

        #endregion

        #region "Guest files and processes"

        private NamePasswordAuthentication getGuestAuthentication(DeviceCredential Cred)
        {
            var np = new NamePasswordAuthentication();
            if (!Information.IsNothing(Cred))
            {
                if (Cred.CredentialType == DeviceCredentialType.WindowsOS && !string.IsNullOrEmpty(Cred.Domain))
                {
                    np.Username = Cred.Domain + @"\" + Cred.Username;
                }
                else
                {
                    np.Username = Cred.Username;
                }

                np.Password = Cred.Password;
            }

            return np;
        }

        private GuestFileManager getGuestFileManager(VirtualMachine vm)
        {
            // The guest operations manager is loaded again on every call, so each guest file
            // action starts with two extra server round trips.
            var gom = new GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager);
            gom.UpdateViewData();
            var fileMgr = new GuestFileManager(vm.Client, gom.FileManager);
            fileMgr.UpdateViewData();
            return fileMgr;
        }

        private GuestProcessManager getGuestProcessManager(VirtualMachine vm)
        {
            // Mirrors getGuestFileManager for the process manager and has the same per-call cost.
            var gom = new GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager);
            gom.UpdateViewData();
            var processMgr = new GuestProcessManager(vm.Client, gom.ProcessManager);
            processMgr.UpdateViewData();
            return processMgr;
        }

        // Runs a guest action on the virtual machine found by InstanceUUID; the action fills the result text
        private PelbeVel.VMActionResult GuestActionByInstanceUUID(string InstanceUUID, string ActionName, Func<VirtualMachine, PelbeVel.VMActionResult, bool> GuestAction)
        {
            var oResult = new PelbeVel.VMActionResult();
            try
            {
                // An empty UUID is rejected before any server call is made.
                if (string.IsNullOrEmpty(InstanceUUID))
                {
                    oResult.Status = false;
                    oResult.StatusText = "Missing InstanceUUID";
                    return oResult;
                }

                var vm = getVMByInstanceUUID(InstanceUUID);
                if (Information.IsNothing(vm))
                {
                    oResult.Status = false;
                    oResult.StatusText = "Could not find Virtual Machine by InstanceUUID " + InstanceUUID;
                    return oResult;
                }

                // The delegate's return value becomes Status; the delegate must write StatusText
                // and any DataString entries into the shared result itself. An exception from it
                // replaces StatusText with "Error in <ActionName> <message>" and does not touch
                // StatusMessage.
                oResult.Status = GuestAction(vm, oResult);
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in " + ActionName + " " + ex.Message;
            }

            return oResult;
        }

        // Looks the entry up in its parent directory; null when there is none
        private GuestFileInfo getFileInfoInGuest(VirtualMachine vm, DeviceCredential Cred, string GuestPath)
        {
            // Splits the path at its last separator, e.g. "C:\Temp\logs\" gives parent "C:\Temp\"
            // and name "logs"; a path with no separator gives parent "" and the whole path as
            // name.
            string trimmed = GuestPath.TrimEnd('\\', '/');
            int split = trimmed.LastIndexOfAny(new[] { '\\', '/' });
            string parent = trimmed.Substring(0, split + 1);
            string name = trimmed.Substring(split + 1);
            try
            {
                // Lists only the parent directory, filtered by an anchored, case-insensitive
                // pattern of the escaped name, e.g. "a.txt" becomes "(?i)^a\.txt$", so at most the
                // exact entry is expected.
                var list = getGuestFileManager(vm).ListFilesInGuest(vm.MoRef, getGuestAuthentication(Cred), parent, null, null, "(?i)^" + Regex.Escape(name) + "$");
                return (list.Files ?? new GuestFileInfo[0]).FirstOrDefault();
            }
            catch (VimException ex) when (ex.Message.Contains("not found"))
            {
                return null;
            }
        }

        /// <summary>
        /// Status is true only when the entry exists and its type is "file", so a directory at that
        /// path counts as not found. Errors are caught here and turned into a false result.
        /// </summary>
        private PelbeVel.VMActionResult CheckFileExistInGuest(VirtualMachine vm, string FilePath, DeviceCredential Cred)
        {
            var oResult = new PelbeVel.VMActionResult();
            try
            {
                var file = getFileInfoInGuest(vm, Cred, FilePath);
                oResult.Status = !Information.IsNothing(file) && file.Type == "file";
                oResult.StatusText = oResult.Status ? "File exists : " + FilePath : "File not found : " + FilePath;
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in CheckFileExistInGuest " + ex.Message;
            }

            return oResult;
        }

        public PelbeVel.VMActionResult CheckFileExistInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string FilePath)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "CheckFileExistInGuestByInstanceUUID", (vm, oResult) =>
            {
                var check = CheckFileExistInGuest(vm, FilePath, Credential);
                oResult.StatusText = check.StatusText;
                return check.Status;
            });
        }

        public PelbeVel.VMActionResult CheckDirectoryExistInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string DirectoryPath)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "CheckDirectoryExistInGuestByInstanceUUID", (vm, oResult) =>
            {
                var dir = getFileInfoInGuest(vm, Credential, DirectoryPath);
                // The entry must have the type "directory"; a file with that name reports not
                // found. Errors other than "not found" reach the wrapper's catch.
                bool exists = !Information.IsNothing(dir) && dir.Type == "directory";
                oResult.StatusText = exists ? "Directory exists : " + DirectoryPath : "Directory not found : " + DirectoryPath;
                return exists;
            });
        }

        public PelbeVel.VMActionResult CreateDirectoryInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string DirectoryPath, bool CreateParentDirectories)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "CreateDirectoryInGuestByInstanceUUID", (vm, oResult) =>
            {
                // Success is reported as soon as the call returns; a failure on the guest side
                // throws and becomes an error result in the wrapper.
                getGuestFileManager(vm).MakeDirectoryInGuest(vm.MoRef, getGuestAuthentication(Credential), DirectoryPath, CreateParentDirectories);
                oResult.StatusText = "Created directory : " + DirectoryPath;
                return true;
            });
        }

        public PelbeVel.VMActionResult DeleteDirectoryInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string DirectoryPath, bool DeleteRecursive)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "DeleteDirectoryInGuestByInstanceUUID", (vm, oResult) =>
            {
                // DeleteRecursive is passed to the guest as given, and a failure on the guest side
                // surfaces through the wrapper's catch.
                getGuestFileManager(vm).DeleteDirectoryInGuest(vm.MoRef, getGuestAuthentication(Credential), DirectoryPath, DeleteRecursive);
                oResult.StatusText = "Deleted directory : " + DirectoryPath;
                return true;
            });
        }

        public PelbeVel.VMActionResult DeleteFileInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string FilePath)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "DeleteFileInGuestByInstanceUUID", (vm, oResult) =>
            {
                getGuestFileManager(vm).DeleteFileInGuest(vm.MoRef, getGuestAuthentication(Credential), FilePath);
                oResult.StatusText = "Deleted file : " + FilePath;
                return true;
            });
        }

        /// <summary>
        /// Returns null both for a missing VM and after an error. Otherwise it collects entry paths
        /// page by page until the server reports no remaining entries.
        /// </summary>
        public List<string> getFileListInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string FilePath)
        {
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                if (Information.IsNothing(vm))
                {
                    return null;
                }

                var fileMgr = getGuestFileManager(vm);
                var np = getGuestAuthentication(Credential);
                var fileList = new List<string>();
                GuestListFileInfo list;
                do
                {
                    // The start index is the number of entries gathered so far, e.g. 250 entries
                    // returned 100 at a time are fetched from indexes 0, 100 and 200.
                    list = fileMgr.ListFilesInGuest(vm.MoRef, np, FilePath, fileList.Count, null, null);
                    fileList.AddRange((list.Files ?? new GuestFileInfo[0]).Select(file => file.Path));
                }
                while (list.Remaining > 0);
                return fileList;
            }
            catch (Exception ex)
            {
                ReportError("getFileListInGuestByInstanceUUID", ex);
                return null;
            }
        }

        public PelbeVel.VMActionResult UploadFilesToGuestByInstanceUUID(string InstanceUUID, List<string> Files, string PathInGuest, DeviceCredential Credential)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "UploadFilesToGuestByInstanceUUID", (vm, oResult) =>
            {
                var fileMgr = getGuestFileManager(vm);
                var np = getGuestAuthentication(Credential);
                // The separator follows the target path, e.g. "/tmp/" with report.txt gives
                // "/tmp/report.txt" and "C:\Temp\" gives "C:\Temp\report.txt".
                string separator = PathInGuest.Contains("/") ? "/" : @"\";
                using (var wc = new WebClient())
                {
                    foreach (var file in Files)
                    {
                        string guestPath = PathInGuest.TrimEnd('\\', '/') + separator + Path.GetFileName(file);
                        // The last argument asks the guest to overwrite an existing file; the call
                        // returns a URL that the local file is then PUT to, with its size taken
                        // from the local file.
                        string url = fileMgr.InitiateFileTransferToGuest(vm.MoRef, np, guestPath, new GuestFileAttributes(), new FileInfo(file).Length, true);
                        wc.UploadFile(url, "PUT", file);
                        // A failure on any file stops the loop. Paths of files already sent stay
                        // in DataString even though the wrapper then sets Status to false.
                        oResult.DataString.Add(guestPath);
                    }
                }

                oResult.StatusText = "Uploaded " + Files.Count + " files to " + PathInGuest;
                return true;
            });
        }

        public PelbeVel.VMActionResult DownloadFilesFromGuestByInstanceUUID(string InstanceUUID, List<string> DownloadFiles, string DownloadPath, DeviceCredential Credential)
        {
            return GuestActionByInstanceUUID(InstanceUUID, "DownloadFilesFromGuestByInstanceUUID", (vm, oResult) =>
            {
                var fileMgr = getGuestFileManager(vm);
                var np = getGuestAuthentication(Credential);
                using (var wc = new WebClient())
                {
                    foreach (var guestFile in DownloadFiles)
                    {
                        // The local name is the part after the last guest separator, e.g.
                        // "/var/log/syslog" with DownloadPath "D:\Logs" gives "D:\Logs\syslog".
                        string localPath = Path.Combine(DownloadPath, guestFile.Substring(guestFile.LastIndexOfAny(new[] { '\\', '/' }) + 1));
                        wc.DownloadFile(fileMgr.InitiateFileTransferFromGuest(vm.MoRef, np, guestFile).Url, localPath);
                        oResult.DataString.Add(localPath);
                    }
                }

                oResult.StatusText = "Downloaded " + DownloadFiles.Count + " files to " + DownloadPath;
                return true;
            });
        }

        private GuestProcessInfo[] getRunningProcessesInGuest(VirtualMachine vm, DeviceCredential Cred, long[] ProcessIDs)
        {
            // Passing null process IDs lists every process in the guest; entries with an EndTime
            // have finished and are dropped, so only running processes remain.
            return getGuestProcessManager(vm).ListProcessesInGuest(vm.MoRef, getGuestAuthentication(Cred), ProcessIDs).Where(process => !process.EndTime.HasValue).ToArray();
        }

        public List<PelbeVel.vmProcessInfo> getAllRunningProcessesInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential)
        {
            try
            {
                var vm = getVMByInstanceUUID(InstanceUUID);
                if (Information.IsNothing(vm))
                {
                    return null;
                }

                var processes = new List<PelbeVel.vmProcessInfo>();
                // Returns null for a missing VM or after an error, and an empty list when the
                // guest reports no running processes.
                foreach (var process in getRunningProcessesInGuest(vm, Credential, null))
                {
                    var vmProcess = new PelbeVel.vmProcessInfo();
                    vmProcess.Name = process.Name;
                    vmProcess.PID = process.Pid;
                    vmProcess.Owner = process.Owner;
                    vmProcess.CmdLine = process.CmdLine;
                    vmProcess.StartTime = process.StartTime;
                    processes.Add(vmProcess);
                }

                return processes;
            }
            catch (Exception ex)
            {
                ReportError("getAllRunningProcessesInGuestByInstanceUUID", ex);
                return null;
            }
        }

        public PelbeVel.VMActionResult checkIfExistRunningProcessInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string ProcessName)
        {
            // Status tells whether the check ran, StatusText holds TRUE or FALSE
            return GuestActionByInstanceUUID(InstanceUUID, "checkIfExistRunningProcessInGuestByInstanceUUID", (vm, oResult) =>
            {
                // The whole name is compared ignoring case, e.g. "notepad.exe" matches
                // "NOTEPAD.EXE" but not "notepad". Status stays true even when nothing matches.
                bool exists = getRunningProcessesInGuest(vm, Credential, null).Any(process => string.Equals(process.Name, ProcessName, StringComparison.OrdinalIgnoreCase));
                oResult.StatusText = exists ? "TRUE" : "FALSE";
                return true;
            });
        }

        public PelbeVel.VMActionResult CheckIfExistRunningProcessIDInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, long ProcessID)
        {
            // Status tells whether the check ran, StatusText holds TRUE or FALSE
            return GuestActionByInstanceUUID(InstanceUUID, "CheckIfExistRunningProcessIDInGuestByInstanceUUID", (vm, oResult) =>
            {
                // Only the given PID is queried; if that process has already ended, the EndTime
                // filter drops it and the answer is FALSE.
                bool exists = getRunningProcessesInGuest(vm, Credential, new[] { ProcessID }).Length > 0;
                oResult.StatusText = exists ? "TRUE" : "FALSE";
                return true;
            });
        }

        #endregion
    }
}
