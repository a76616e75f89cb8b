// Stand-in for the VMware vSphere SDK (VMware.Vim): the client, its connection and session, over the in-memory inventory.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Xml.Serialization;
using VMware.Vim.StandIn;

namespace VMware.Vim
{
    public enum CommunicationProtocol { Http, Https }

    public class VimException : Exception
    {
        public VimException(string message) : base(message) { }
    }

    public class ManagedObjectReference
    {
        [XmlAttribute] public string Type { get; set; }
        [XmlAttribute] public string Value { get; set; }
        public ManagedObjectReference() { }
        public ManagedObjectReference(string type, string value) { Type = type; Value = value; }
    }

    public class AboutInfo
    {
        public string Name;
        public string FullName;
        public string Version;
        public string Build;
        public string ApiType;
    }

    public class ServiceContent
    {
        public AboutInfo About;
        public ManagedObjectReference RootFolder = new ManagedObjectReference("Folder", "group-d1");
        public ManagedObjectReference SessionManager = new ManagedObjectReference("SessionManager", "SessionManager");
        public ManagedObjectReference SearchIndex = new ManagedObjectReference("SearchIndex", "SearchIndex");
        public ManagedObjectReference EventManager = new ManagedObjectReference("EventManager", "EventManager");
        public ManagedObjectReference GuestOperationsManager = new ManagedObjectReference("GuestOperationsManager", "guestOperationsManager");
    }

    public class UserSession
    {
        public string Key;
        public string UserName;
        public DateTime LoginTime;
    }

    public interface VimClient
    {
        ServiceContent ServiceContent { get; }
        void Logout();
        void Disconnect();
        List<EntityViewBase> FindEntityViews(Type viewType, ManagedObjectReference beginEntity, NameValueCollection filter, string[] properties);
    }

    public class VimClientImpl : VimClient
    {
        /// <summary>
        /// This stub never reads this value. The SDK client uses it as the timeout for calls to the
        /// server.
        /// </summary>
        public int ServiceTimeout { get; set; }
        public ServiceContent ServiceContent { get; private set; }
        internal Inventory Inventory;
        internal string SessionKey;

        // The server name must resolve; the inventory stands for whatever server it names.
        public ServiceContent Connect(string server, CommunicationProtocol protocol, ushort port)
        {
            // Only the name is resolved here, and protocol and port are ignored. The SDK client
            // opens a connection to the server's web service at that address instead.
            Dns.GetHostAddresses(server);
            Inventory = Inventory.Current;
            ServiceContent = new ServiceContent { About = Inventory.About };
            return ServiceContent;
        }

        public UserSession Login(string username, string password)
        {
            if (Inventory == null) throw new VimException("Not connected.");
            var session = Inventory.Login(username, password);
            SessionKey = session.Key;
            return session;
        }

        public void Logout()
        {
            if (Inventory != null && SessionKey != null) Inventory.Logout(SessionKey);
            SessionKey = null;
        }

        public void Disconnect()
        {
            Logout();
            Inventory = null;
            ServiceContent = null;
        }

        // The stand-in lists every entity of the type; the filter is not supported.
        public List<EntityViewBase> FindEntityViews(Type viewType, ManagedObjectReference beginEntity, NameValueCollection filter, string[] properties)
        {
            if (filter != null) throw new NotSupportedException("filter");
            List<ManagedObjectReference> refs;
            var inv = Inventory.For(this);
            // The stub also ignores beginEntity and properties: it lists entities outside
            // beginEntity and loads every view fully. The SDK searches only beneath beginEntity
            // and fetches only the named properties.
            lock (inv) refs = inv.All().Where(e => e.GetType() == viewType).Select(e => e.MoRef).ToList();
            var views = new List<EntityViewBase>();
            foreach (var moRef in refs)
            {
                var view = (EntityViewBase)Activator.CreateInstance(viewType, this, moRef);
                view.UpdateViewData();
                views.Add(view);
            }
            return views;
        }
    }
}
