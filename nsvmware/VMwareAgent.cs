/*
 * Wraps one VMware vSphere connection and runs Windows commands inside guest virtual machines
 * through the guest operations API. Login stores the server and credential and opens the
 * connection through LoginVMware into the shared vmClient and vmContent fields. It then builds the
 * session manager that isConnected and isESXiConnected later query; those checks call Login again
 * with the stored values when the session has lapsed. The guest methods look a machine up by
 * instance UUID, build guest operations and process managers on vmClient, turn a DeviceCredential
 * into a name and password, and start a program in the guest. Each public method catches
 * exceptions and reports through a return value, StatusMessage or a VMActionResult, with many
 * outcomes also raised on the ErrorMessage event.
 */
using VMware.Vim;
using PelbeVel;
using System;
using System.Net;
using Microsoft.VisualBasic;

namespace nsvmware
{
    public partial class VMwareAgent
    {


        /// <summary>
        /// Client shared by every call: LoginVMware creates it once and reuses it on reconnects,
        /// and the guest methods build their managers on it, so they need a prior successful Login.
        /// </summary>
        public VimClientImpl vmClient;
        /// <summary>
        /// ServiceContent returned by Connect; Login takes the session manager reference from it,
        /// and the non-VirtualCenter branch of isConnected reads its About.ApiType.
        /// </summary>
        public ServiceContent vmContent;
        /// <summary>
        /// Session returned by the last login attempt; it is null after a failed attempt, which is
        /// how Login decides success.
        /// </summary>
        public UserSession vmUserSession;
        /// <summary>
        /// Set only after a successful Login; isConnected and isESXiConnected return false while it
        /// is null, and Disconnect logs out through its client.
        /// </summary>
        public SessionManager vmSessionMgr;
        public GuestAuthManager g;
        /// <summary>
        /// Text of the latest outcome of Login and the connection checks; it is also set on failure
        /// paths that raise no event.
        /// </summary>
        public string StatusMessage;
        /// <summary>
        /// Kept by Login before the connection is attempted, so even after a failed attempt the
        /// connection checks reconnect with this credential and _Server.
        /// </summary>
        private DeviceCredential _vmCredential;
        /// <summary>
        /// Key of the current session, replaced on each successful Login; SessionIsActive checks it
        /// together with the stored user name.
        /// </summary>
        private string _SesstionID;
        private string _Server;
        /// <summary>
        /// Set only in the constructor; isConnected asks the session manager only for VirtualCenter
        /// and otherwise just checks the cached ApiType.
        /// </summary>
        private VMwareSessionType _SessionType;
        /// <summary>
        /// Backing delegate of ErrorMessage; every raise checks it for null first, so nothing is
        /// sent when no handler is attached.
        /// </summary>
        private ErrorMessageEventHandler ErrorMessageEvent;

        /// <summary>
        /// Carries success texts such as the connected and reconnect messages as well as errors, so
        /// a handler cannot treat every call as a failure.
        /// </summary>
        public event ErrorMessageEventHandler ErrorMessage
        {
            add
            {
                ErrorMessageEvent += value;
            }
            remove
            {
                ErrorMessageEvent -= value;
            }
        }

        /// <summary>
        /// The session type defaults to VirtualCenter and stays fixed for the object's lifetime,
        /// since only the constructor writes _SessionType.
        /// </summary>
        public VMwareAgent(VMwareSessionType ConnectionType = VMwareSessionType.VirtualCenter)
        {
            _SessionType = ConnectionType;
        }


        /// <summary>
        /// Checks run in order, server then credential; each failed check sets StatusMessage and
        /// returns false without raising ErrorMessage. Success is decided only by LoginVMware
        /// returning a non-null session.
        /// </summary>
        public bool Login(string Server, PelbeVel.DeviceCredential VMCredential)
        {
            // Returns True if connection is successfull
            // Returns False if no  server or credential entered
            // Returns False if connection fails
            //


            try
            {
                if (!string.IsNullOrEmpty(Server))
                {
                    if (!Information.IsNothing(VMCredential))
                    {
                        // Stored before connecting, so a failed attempt still leaves these values
                        // for the reconnect in isConnected and isESXiConnected.
                        _vmCredential = VMCredential;
                        _Server = Server;
                        // Port 443 relies on LoginVMware's default port parameter; any other value
                        // is passed explicitly.
                        if (VMCredential.Port == 443)
                        {
                            vmUserSession = LoginVMware(Server, VMCredential.Username, VMCredential.Password, VMCredential.Timeout);
                        }
                        else
                        {
                            // Port 0 is rewritten to 443 on the caller's own credential object, so
                            // the caller sees 443 afterwards. A port such as 8443 is passed
                            // through, while a negative port or one above 65535 fails the checked
                            // ushort cast in LoginVMware, which returns null, so Login returns
                            // false.
                            if (VMCredential.Port == 0)
                            {
                                VMCredential.Port = 443;
                            }

                            vmUserSession = LoginVMware(Server, VMCredential.Username, VMCredential.Password, VMCredential.Timeout, VMCredential.Port);
                        }

                        if (!Information.IsNothing(vmUserSession))
                        {

                            // The new key replaces the old one and a new SessionManager is built
                            // each time, so a reconnect from isConnected leaves both pointing at
                            // the fresh session.
                            _SesstionID = vmUserSession.Key;
                            vmSessionMgr = new SessionManager(vmClient, vmContent.SessionManager);
                            // Loads the manager's properties from the server; an exception here
                            // lands in the catch below, and Login returns false even though
                            // vmClient.Login itself succeeded.
                            vmSessionMgr.UpdateViewData();
                            StatusMessage = "Connected to " + _Server;
                            if (ErrorMessageEvent != null)
                            {
                                // Raised only on success here; on connection failure the library's
                                // message was already raised inside LoginVMware.
                                ErrorMessageEvent(StatusMessage);
                            }

                            return true;
                        }
                        else
                        {
                            // This path only sets StatusMessage; any exception text went to
                            // ErrorMessage from LoginVMware.
                            StatusMessage = "Failed to connect to " + _Server;
                            return false;
                        }
                    }
                    else
                    {
                        StatusMessage = "No Credentials submitted, please submit Credentials";
                        return false;
                    }
                }
                else
                {
                    StatusMessage = "No Servername submitted, please submit an IP Address or Hostname";
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Exceptions from building or loading the session manager end here; ErrorMessage
                // is not raised for them.
                StatusMessage = "Failed to connect to " + _Server + " " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Logs out and disconnects through the session manager's client and then through vmClient,
        /// swallowing any exception, and returns false in every case. The fields are not cleared,
        /// so a later isConnected still finds a client and session manager and may log in again
        /// with the stored credential.
        /// </summary>
        public bool Disconnect()
        {

            try
            {
                if (!Information.IsNothing(vmSessionMgr))
                {
                    vmSessionMgr.Client.Logout();
                    vmSessionMgr.Client.Disconnect();
                }

                if (!Information.IsNothing(vmClient))
                {
                    vmClient.Logout();
                    vmClient.Disconnect();
                }
            }
            catch (Exception ex)
            {
            }

            return default;
        }

        /// <summary>
        /// Returns the session from vmClient.Login, or null when Connect gives no content or any
        /// exception occurs; both catch blocks raise the exception message on ErrorMessage the same
        /// way.
        /// </summary>
        private UserSession LoginVMware(string Server, string Username, string Password, int Timeout, int Port = 443)
        {
            try
            {


                // If no client create client
                if (Information.IsNothing(vmClient))
                {
                    // Created once and reused on later calls, so a reconnect keeps the same client
                    // object and only its timeout is overwritten below.
                    vmClient = new VimClientImpl();
                }


                // If Connection Timeout isnt given set it to 10 Seconds(10000 ms)
                if (Timeout > 0)
                {
                    vmClient.ServiceTimeout = Timeout;
                }
                else
                {
                    vmClient.ServiceTimeout = 10000;
                }

                // ServicePointManager is process-wide, so this callback governs certificate checks
                // for later HTTPS connections made through that class anywhere in the process, not
                // only for this client.
                ServicePointManager.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(CheckRemoteserverCertificate);
                // Connect always uses HTTPS; the checked cast throws OverflowException for ports
                // outside 0 to 65535, which the general catch below reports.
                vmContent = vmClient.Connect(Server, CommunicationProtocol.Https, checked((ushort)Port));
                if (!Information.IsNothing(vmContent))
                {
                    // Login is attempted only once Connect has produced service content; the
                    // returned UserSession becomes vmUserSession in Login.
                    return vmClient.Login(Username, Password);
                }
                else
                {
                    return null;
                }
            }
            catch (VimException vmex)
            {
                // Raised before returning null, so a handler sees the library's message while
                // Login only sets its generic failure text.
                if (ErrorMessageEvent != null)
                {
                    ErrorMessageEvent(vmex.Message.ToString());
                }

                return null;
            }
            catch (Exception e)
            {
                if (ErrorMessageEvent != null)
                {
                    ErrorMessageEvent(e.Message.ToString());
                }

                return null;
            }
        }

        /// <summary>
        /// For VirtualCenter sessions, an inactive session or a VimException from the check
        /// triggers a full Login with the stored server and credential, so a true result can mean a
        /// new session was just created. A WebException or any other exception returns false
        /// without retrying.
        /// </summary>
        public bool isConnected()
        {
            // USES the vmSessionMgr to verify if connection to VMWare vcenter server is active
            // If no session manager then returns false
            // If no verification response from server then returns false
            // If connected return true
            try
            {
                if (!Information.IsNothing(vmClient))
                {
                    if (!Information.IsNothing(vmSessionMgr))
                    {
                        try
                        {

                            // Any other session type skips the server query and returns true when
                            // the cached ApiType is non-empty, so it reflects the content from the
                            // last Connect.
                            if (_SessionType == VMwareSessionType.VirtualCenter)
                            {
                                // Checks the stored session key with the user name from the
                                // credential that Login kept.
                                if (vmSessionMgr.SessionIsActive(_SesstionID, _vmCredential.Username))
                                {
                                    StatusMessage = "SessionerManager Connected " + _SesstionID;
                                    if (ErrorMessageEvent != null)
                                    {
                                        ErrorMessageEvent(StatusMessage);
                                    }

                                    return true;
                                }
                                else if (!Login(_Server, _vmCredential))
                                {
                                    StatusMessage = "Reconnect Failed";
                                    if (ErrorMessageEvent != null)
                                    {
                                        ErrorMessageEvent(StatusMessage);
                                    }

                                    return false;
                                }
                                else
                                {
                                    StatusMessage = "Reconnect Success " + _SesstionID;
                                    if (ErrorMessageEvent != null)
                                    {
                                        ErrorMessageEvent(StatusMessage);
                                    }

                                    return true;
                                }
                            }
                            else if (!string.IsNullOrEmpty(vmContent.About.ApiType))
                            {
                                return true;
                            }
                            else
                            {
                                return false;
                            }
                        }
                        catch (VimException ex)
                        {
                            // A VimException from the session check is handled like an inactive
                            // session and answered with a reconnect.
                            if (!Login(_Server, _vmCredential))
                            {
                                StatusMessage = "Reconnect Failed";
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return false;
                            }
                            else
                            {
                                StatusMessage = "Reconnect Success " + _SesstionID;
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return true;
                            }
                        }
                        catch (WebException vex)
                        {
                            // Network failures return false without a reconnect attempt; the
                            // current session key is appended to the message.
                            StatusMessage = vex.Message.ToString() + " " + _SesstionID;
                            if (ErrorMessageEvent != null)
                            {
                                ErrorMessageEvent(StatusMessage);
                            }

                            return false;
                        }
                        catch (Exception ex)
                        {
                            // Any other exception, for example one from the session manager call,
                            // is reported the same way and returns false.
                            StatusMessage = ex.Message.ToString() + " " + _SesstionID;
                            if (ErrorMessageEvent != null)
                            {
                                ErrorMessageEvent(StatusMessage);
                            }

                            return false;
                        }
                    }
                    else
                    {
                        StatusMessage = "No SessionManager";
                        if (ErrorMessageEvent != null)
                        {
                            ErrorMessageEvent(StatusMessage);
                        }

                        return false;
                    }
                }
                else
                {
                    // No client means Login never reached LoginVMware; false is returned with no
                    // message or event.
                    return false;
                }
            }
            catch (Exception ex)
            {
                StatusMessage = ex.Message.ToString();
                if (ErrorMessageEvent != null)
                {
                    ErrorMessageEvent(StatusMessage);
                }

                return false;
            }
        }

        /// <summary>
        /// Runs the same steps as the VirtualCenter branch of isConnected whatever _SessionType is,
        /// so once a client and session manager exist it asks the session manager and reconnects on
        /// an inactive session or a VimException.
        /// </summary>
        public bool isESXiConnected()
        {
            // USES the vmSessionMgr to verify if connection to VMWare vcenter server is active
            // If no session manager then returns false
            // If no verification response from server then returns false
            // If connected return true
            try
            {
                if (!Information.IsNothing(vmClient))
                {
                    if (!Information.IsNothing(vmSessionMgr))
                    {
                        try
                        {
                            if (vmSessionMgr.SessionIsActive(_SesstionID, _vmCredential.Username))
                            {
                                StatusMessage = "SessionerManager Connected " + _SesstionID;
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return true;
                            }
                            else if (!Login(_Server, _vmCredential))
                            {
                                StatusMessage = "Reconnect Failed";
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return false;
                            }
                            else
                            {
                                StatusMessage = "Reconnect Success " + _SesstionID;
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return true;
                            }
                        }
                        catch (VimException ex)
                        {
                            // The reconnect uses the server and credential Login saved, including
                            // a Port already rewritten from 0 to 443.
                            if (!Login(_Server, _vmCredential))
                            {
                                StatusMessage = "Reconnect Failed";
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return false;
                            }
                            else
                            {
                                StatusMessage = "Reconnect Success " + _SesstionID;
                                if (ErrorMessageEvent != null)
                                {
                                    ErrorMessageEvent(StatusMessage);
                                }

                                return true;
                            }
                        }
                        catch (WebException vex)
                        {
                            StatusMessage = vex.Message.ToString() + " " + _SesstionID;
                            if (ErrorMessageEvent != null)
                            {
                                ErrorMessageEvent(StatusMessage);
                            }

                            return false;
                        }
                        catch (Exception ex)
                        {
                            StatusMessage = ex.Message.ToString() + " " + _SesstionID;
                            if (ErrorMessageEvent != null)
                            {
                                ErrorMessageEvent(StatusMessage);
                            }

                            return false;
                        }
                    }
                    else
                    {
                        StatusMessage = "No SessionManager";
                        if (ErrorMessageEvent != null)
                        {
                            ErrorMessageEvent(StatusMessage);
                        }

                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                StatusMessage = ex.Message.ToString();
                if (ErrorMessageEvent != null)
                {
                    ErrorMessageEvent(StatusMessage);
                }

                return false;
            }
        }

        public object ListSessions(SessionManager SessionMgr)
        {
            try
            {
                if (!Information.IsNothing(SessionMgr))
                {
                    UserSession[] Sessions = SessionMgr.SessionList;
                    for (int i = 0, loopTo = Sessions.Length - 1; i <= loopTo; i++)
                    {
                        var Session = Sessions[i];
                    }
                }
            }
            catch (Exception ex)
            {
            }

            return default;
         }

        public object verifyVMGuestConnection(string InstanceUUID, PelbeVel.DeviceCredential Credential)
        {
            return default;
        }

        /// <summary>
        /// Looks the machine up with getVMByInstanceUUID and hands it to
        /// StartWindowsServiceInGuest; an empty InstanceUUID skips every branch and returns null
        /// rather than a result object, so callers must check for null.
        /// </summary>
        public PelbeVel.VMActionResult StartWindowsServiceInGuestByInstanceUUID(string InstanceUUID, PelbeVel.DeviceCredential Cred, string WinDowsServiceName)
        {

            PelbeVel.VMActionResult isError = null;
            VirtualMachine vm;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            try
            {
                if (!string.IsNullOrEmpty(InstanceUUID))
                {

                    // The lookup result is null-checked, so an unknown UUID gives a failure result
                    // naming the UUID instead of an exception.
                    vm = getVMByInstanceUUID(InstanceUUID);
                    if (!Information.IsNothing(vm))
                    {
                        // The inner method's result is returned as is, including its own failure
                        // text.
                        isError = StartWindowsServiceInGuest(vm, Cred, WinDowsServiceName);
                    }
                    else
                    {
                        oResult.Status = false;
                        oResult.StatusText = "No Virtual Machine found with InstanceUUID " + InstanceUUID;
                        isError = oResult;
                    }
                }
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in StartWindowsServiceInGuestByInstanceUUID : " + ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                vm = null;
            }

            return isError;
        }

        // / <summary>
        // / Start a windows services on a running target machine
        // / Requires credential of administrator
        // / </summary>
        // / <param name="vm"></param>
        // / <param name="cred"></param>
        // / <returns></returns>
        private PelbeVel.VMActionResult StartWindowsServiceInGuest(VirtualMachine vm, PelbeVel.DeviceCredential cred, string WindowsServiceName)
        {
            // Builds a guest operations manager on vmClient and a process manager on the machine's
            // client, then runs net.exe start in the guest; the result carries Status and the full
            // command line.
            PelbeVel.VMActionResult isError;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            GuestProcessManager ProcessMgr;
            GuestOperationsManager gom;
            NamePasswordAuthentication np = new NamePasswordAuthentication();
            try
            {
                // UpdateViewData is called on each manager before use so that its properties, such
                // as ProcessManager, are filled in from the server.
                gom = new GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager);
                gom.UpdateViewData();
                ProcessMgr = new GuestProcessManager(vm.Client, gom.ProcessManager);
                ProcessMgr.UpdateViewData();

                // A null credential leaves np with no user name or password, and the guest call is
                // still made with it.
                if (!Information.IsNothing(cred))
                {

                    // A non-empty Domain gives the qualified form: Domain LAB with Username ops
                    // becomes LAB\ops.
                    if (!string.IsNullOrEmpty(cred.Domain))
                    {
                        np.Username = cred.Domain + @"\" + cred.Username;
                    }
                    else
                    {
                        np.Username = cred.Username;
                    }


                    np.Password = cred.Password;
                }

                if (!Information.IsNothing(vm))
                {
                    var progSpec = new GuestProgramSpec();
                    progSpec.ProgramPath = @"C:\windows\system32\net.exe";
                    // Double quotes are stripped from the service name before it is wrapped in
                    // quotes, so it stays one argument: Print"Spooler becomes start
                    // "PrintSpooler", and a null name becomes start "".
                    progSpec.Arguments = "start \"" + (WindowsServiceName ?? "").Replace("\"", "") + "\"";
                    // Only a null return counts as failure; both texts include the program path
                    // and arguments.
                    if (Information.IsNothing(ProcessMgr.StartProgramInGuest(vm.MoRef, np, progSpec)))
                    {
                        oResult.Status = false;
                        oResult.StatusText = "Failed to run : " + progSpec.ProgramPath + " " + progSpec.Arguments;
                    }
                    else
                    {
                        oResult.Status = true;
                        oResult.StatusText = "Sub to run : " + progSpec.ProgramPath + " " + progSpec.Arguments;
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Could Not access Virtual Machine";
                }

                isError = oResult;
            }

            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                ProcessMgr = null;
                gom = null;
                np = null;
            }

            return isError;
        }

        /// <summary>
        /// Works like the start wrapper, except that an empty InstanceUUID returns a failure result
        /// instead of null.
        /// </summary>
        public PelbeVel.VMActionResult StopWindowsServiceInGuestByInstanceUUID(string InstanceUUID, PelbeVel.DeviceCredential Cred, string WinDowsServiceName)
        {
            PelbeVel.VMActionResult isError;
            VirtualMachine vm;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            try
            {
                if (!string.IsNullOrEmpty(InstanceUUID))
                {
                    vm = getVMByInstanceUUID(InstanceUUID);
                    if (!Information.IsNothing(vm))
                    {
                        isError = StopWindowsServiceInGuest(vm, Cred, WinDowsServiceName);
                    }
                    else
                    {
                        oResult.Status = false;
                        oResult.StatusText = "Could not retrieve VM with InstanceUUID : " + InstanceUUID;
                        isError = oResult;
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "No InstanceUUID Applied, could not contact VM";
                    isError = oResult;
                }
            }
            catch (Exception ex)
            {

                oResult.Status = false;
                oResult.StatusText = "Error in StopWindowsServiceInGuestByInstanceUUID : " + ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                vm = null;
            }

            return isError;
        }

        // / <summary>
        // / Stop a windows services on a running target machine
        // / Requires credential of administrator
        // / </summary>
        // / <param name="vm"></param>
        // / <param name="cred"></param>
        // / <returns></returns>
        private PelbeVel.VMActionResult StopWindowsServiceInGuest(VirtualMachine vm, PelbeVel.DeviceCredential cred, string WindowsServiceName)
        {
            // Follows the same steps as StartWindowsServiceInGuest but passes stop to net.exe; the
            // credential and quoting rules are the same.
            PelbeVel.VMActionResult isError;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            GuestProcessManager ProcessMgr;
            GuestOperationsManager gom;
            NamePasswordAuthentication np = new NamePasswordAuthentication();
            try
            {
                gom = new GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager);
                gom.UpdateViewData();
                ProcessMgr = new GuestProcessManager(vm.Client, gom.ProcessManager);
                ProcessMgr.UpdateViewData();

                if (!Information.IsNothing(cred))
                {

                    if (!string.IsNullOrEmpty(cred.Domain))
                    {
                        np.Username = cred.Domain + @"\" + cred.Username;
                    }
                    else
                    {
                        np.Username = cred.Username;
                    }


                    np.Password = cred.Password;
                }

                if (!Information.IsNothing(vm))
                {
                    var progSpec = new GuestProgramSpec();
                    progSpec.ProgramPath = @"C:\windows\system32\net.exe";
                    // Example: a name of W3SVC gives the arguments stop "W3SVC".
                    progSpec.Arguments = "stop \"" + (WindowsServiceName ?? "").Replace("\"", "") + "\"";
                    if (Information.IsNothing(ProcessMgr.StartProgramInGuest(vm.MoRef, np, progSpec)))
                    {
                        oResult.Status = false;
                        oResult.StatusText = "Failed to run : " + progSpec.ProgramPath + " " + progSpec.Arguments;
                    }
                    else
                    {
                        oResult.Status = true;
                        oResult.StatusText = "Sub to run : " + progSpec.ProgramPath + " " + progSpec.Arguments;
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Could Not access Virtual Machine";
                }

                isError = oResult;
            }

            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                ProcessMgr = null;
                gom = null;
                np = null;
            }

            return isError;
        }

        private object VMwareEvents(VimClient vmc)
        {
            try
            {
                EventManager emgr = new EventManager(vmc, vmc.ServiceContent.EventManager);
                emgr.UpdateViewData();
                var ev = emgr.Description;
                var entityspec = new EventFilterSpecByEntity();
                entityspec.Entity = vmc.ServiceContent.RootFolder;
                entityspec.Recursion = EventFilterSpecRecursionOption.all;
                var filter = new EventFilterSpec();
                filter.Entity = entityspec;
                EventHistoryCollector histCollector = new EventHistoryCollector(vmc, emgr.CreateCollectorForEvents(filter));
                histCollector.UpdateViewData();
            }
            catch (Exception ex)
            {
            }

            return default;
        }

        /// <summary>
        /// An empty InstanceUUID or an unknown machine gives a failure result; otherwise
        /// RunProcessInGuest does the work and its result is returned.
        /// </summary>
        public PelbeVel.VMActionResult RunProcessInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string Path, string Arguments, string WorkingDirectory)
        {
            PelbeVel.VMActionResult isError;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            VirtualMachine vm;
            try
            {
                if (!string.IsNullOrEmpty(InstanceUUID))
                {

                    vm = getVMByInstanceUUID(InstanceUUID);
                    if (!Information.IsNothing(vm))
                    {
                        isError = RunProcessInGuest(vm, Path, Arguments, WorkingDirectory, Credential);
                    }
                    else
                    {
                        oResult.Status = false;
                        oResult.StatusText = "Could not find Virtual Machine by InstanceUUID " + InstanceUUID;
                        isError = oResult;
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Missing InstanceUUID";
                    isError = oResult;
                }
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in RunProcessInGuestByInstanceUUID " + ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                vm = null;
            }

            return isError;
        }

        // / <summary>
        // / Runs a process in the guest host. 
        // / VM tools must be installed on the target host.
        // / VM tools deamons/dlls allow impersonation to the guest host
        // / </summary>
        // / <param name="vm"></param>
        // / <param name="Path"></param>
        // / <param name="Arguments"></param>
        // / <param name="WorkingDirectory"></param>
        // / <returns></returns>
        private PelbeVel.VMActionResult RunProcessInGuest(VirtualMachine vm, string Path, string Arguments, string WorkingDirectory, DeviceCredential Cred)
        {

            // Runs Path with Arguments in the guest only after CheckFileExistInGuest reports
            // success with the same credential; if that check reports failure, the text is File
            // not found and nothing is started.
            PelbeVel.VMActionResult isError;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            GuestProcessManager ProcessMgr;
            GuestOperationsManager gom;
            NamePasswordAuthentication np = new NamePasswordAuthentication();
            GuestProgramSpec progSpec = new GuestProgramSpec();

            try
            {
                if (!Information.IsNothing(vm))
                {
                    // The managers are built only when vm is non-null, so the null case goes
                    // straight to the Could Not access text.
                    gom = new GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager);
                    gom.UpdateViewData();
                    ProcessMgr = new GuestProcessManager(vm.Client, gom.ProcessManager);
                    ProcessMgr.UpdateViewData();
                    var FileMgr = new GuestFileManager(vm.Client, gom.FileManager);
                    FileMgr.UpdateViewData();
                    if (!Information.IsNothing(Cred))
                    {
                        // WindowsOS credentials get the domain prefix when Domain is set, GuestOS
                        // credentials use the bare user name, and any other type leaves np empty.
                        switch (Cred.CredentialType)
                        {

                            case DeviceCredentialType.WindowsOS:
                                {
                                    if (!string.IsNullOrEmpty(Cred.Domain))
                                    {
                                        np.Username = Cred.Domain + @"\" + Cred.Username;
                                    }
                                    else
                                    {
                                        np.Username = Cred.Username;
                                    }

                                    np.Password = Cred.Password;
                                    break;
                                }

                            case DeviceCredentialType.GuestOS:
                                {
                                    np.Username = Cred.Username;
                                    np.Password = Cred.Password;
                                    break;
                                }
                        }
                    }

                    // The Status of the check result alone decides whether the program is started.
                    if (CheckFileExistInGuest(vm, Path, Cred).Status)
                    {
                        progSpec.ProgramPath = Path;
                        progSpec.Arguments = Arguments;
                        progSpec.WorkingDirectory = "";
                        // A null return is the only failure case; any other return sets Status
                        // true.
                        if (Information.IsNothing(ProcessMgr.StartProgramInGuest(vm.MoRef, np, progSpec)))
                        {
                            oResult.Status = false;
                            oResult.StatusText = "Failed to run : " + Path + " " + Arguments;
                        }
                        else
                        {
                            oResult.Status = true;
                            oResult.StatusText = "Sub to run : " + Path + " " + Arguments;
                        }
                    }
                    else
                    {
                        oResult.Status = false;
                        oResult.StatusText = "File not found";
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Could Not access Virtual Machine";
                }

                isError = oResult;
            }
            catch (Exception ex)
            {
                // Exceptions from building the managers, the file check or the guest call end here
                // with the raw exception message as StatusText.
                oResult.Status = false;
                oResult.StatusText = ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                ProcessMgr = null;
                gom = null;
                np = null;
                progSpec = null;
            }

            return isError;
        }

        // / <summary>
        // / USED TO STOP AN APPLICATION OR PROCESS
        // / Used for console chat client
        // / </summary>
        // / <returns></returns>
        // / <remarks></remarks>
        public PelbeVel.VMActionResult StopRunningProcessInGuestByInstanceUUID(string InstanceUUID, DeviceCredential Credential, string Path, string Arguments, string WorkingDirectory)
        {
            // Passes its arguments to RunProcessInGuest unchanged, so what runs in the guest, and
            // therefore what gets stopped, depends entirely on the Path and Arguments the caller
            // supplies.
            PelbeVel.VMActionResult isError;
            PelbeVel.VMActionResult oResult = new PelbeVel.VMActionResult();
            VirtualMachine vm;
            try
            {
                if (!string.IsNullOrEmpty(InstanceUUID))
                {
                    vm = getVMByInstanceUUID(InstanceUUID);
                    if (!Information.IsNothing(vm))
                    {
                        isError = RunProcessInGuest(vm, Path, Arguments, WorkingDirectory, Credential);
                    }
                    else
                    {
                        oResult.Status = false;
                        oResult.StatusText = "Could not find Virtual Machine by InstanceUUID " + InstanceUUID;
                        isError = oResult;
                    }
                }
                else
                {
                    oResult.Status = false;
                    oResult.StatusText = "Missing InstanceUUID";
                    isError = oResult;
                }
            }
            catch (Exception ex)
            {
                oResult.Status = false;
                oResult.StatusText = "Error in StopRunningProcessInGuestByInstanceUUID " + ex.Message.ToString();
                isError = oResult;
            }
            finally
            {
                vm = null;
            }

            return isError;
        }



        #region "VMWare VI API Events"

        // / <summary>
        // / Triggers when there is an error to output to the console or remote messaging tool
        // / </summary>
        // / <param name="eMessage"></param>
        // / <remarks></remarks>
        public delegate void ErrorMessageEventHandler(string eMessage);
        #endregion
    }
}
