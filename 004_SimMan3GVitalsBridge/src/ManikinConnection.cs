/*
 * Connects to a manikin through LaerdalSimulatorAPI. instantiate creates and initializes the
 * IManikin and starts discovery, and updateResponderList rebuilds two parallel lists of discovered
 * manikins and display names, then fires the base's update event. attemptConnect resolves a chosen
 * display name to an address and connects. attemptDisconnect drops the instance so that the next
 * connect creates a new one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LaerdalSimulatorAPI;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public class ManikinConnection : Connection
    {
        private IManikin manikinInstance;
        /// <summary>
        /// availableManikinIPs and availableManikinNames are parallel: the name at index i
        /// describes the manikin at index i.
        /// </summary>
        private List<ManikinInfo> availableManikinIPs;
        private List<String> availableManikinNames;

        public ManikinConnection(Boolean searchForManikinServers)
            : base(searchForManikinServers)
        {
            connectionType = ConnectionType.SimMan3GManikin;
            availableManikinIPs = new List<ManikinInfo>();
            availableManikinNames = new List<String>();
        }

        public void UpdateAvailableManikinList()
        {
            // Locks the info list while both lists are cleared and refilled; each discovered
            // manikin adds one entry to each list.
            lock (availableManikinIPs)
            {
                availableManikinIPs.Clear();
                availableManikinNames.Clear();

                Version versionThis = new Version(manikin.GetVersion());  // takes ~0.5 sec
                // Versions are compared on major.minor only, so 5.2.1 and 5.2.7 match but 5.3.0
                // does not.
                String filterVer = versionThis.Major + "." + versionThis.Minor; // filter by *major.minor* only

                foreach (ManikinInfo mik in manikin.GetDiscoveryList())
                {
                    Version version = new Version(mik.Version);
                    String ver = version.Major + "." + version.Minor;
                    String name = mik.ComputerName;

                    if (filterVer != ver)
                    {
                        // Incompatible manikins stay in both lists but carry this suffix, which
                        // attemptConnect detects by the word "Incompatible".
                        name += String.Format(" (Incompatible ver: {0}. Ver {1} is required.)", ver, filterVer);
                    }
                    else
                    {
                        try
                        {
                            // Appends the first address; when the address list is empty, First
                            // throws, the error is reported and the bare computer name is kept.
                            name += " (" + mik.AddressList.First().Item1 + ")";
                        }
                        catch (Exception e)
                        {
                            manikin.ReportException(e,
                                "VitalsBridge.ManikinConnection.updateAvailableManikins: " + e.Message);
                        }
                    }
                    availableManikinIPs.Add(mik);
                    availableManikinNames.Add(name);
                }
            }
        }

        protected override void updateResponderList()
        {
            try
            {
                // The manikin property throws while no instance exists, so before instantiate this
                // only logs a message and fires no event.
                UpdateAvailableManikinList();
                fireServerListUpdateEvent();
            }
            catch (Exception)
            {
                Console.WriteLine("manikinInstance cannot look for servers and get server list.");
            }
        }

        protected override void instantiate()
        {
            try
            {
                manikinInstance = Tools.CreateManikin();
                manikinInstance.Initialize();
                manikinInstance.StartDiscovery();
            }
            catch
            {
                throw new ConnectionException("ManikinConnection: Unable to initialize the manikin connection infrastructure and start the search for manikin servers");
            }
        }

        public override void stopSearchForServers()
        {
            try
            {
                base.stopSearchForServers();
                manikinInstance.StopDiscovery();
            }
            catch (Exception e)
            {
                throw new ConnectionException("ManikinConnection: Unable to stop search for servers: " + e.Message);
            } 
        }

        protected override void attemptConnect(String selectedManikinName)
        {
            // Rejects names carrying the incompatibility suffix that UpdateAvailableManikinList
            // adds.
            if (selectedManikinName.Contains("Incompatible")) {
                throw new ConnectionException("Cannot Connect to Incompatible Manikin: '" + selectedManikinName);
            }

            // The last entry with a matching name and an address sets serverURI. If none matches,
            // serverURI keeps any earlier value, and the base's server is used only when that is
            // null or empty.
            for (int ii = 0; ii < availableManikinNames.Count; ++ii)
            {
                if (availableManikinNames[ii].Equals(selectedManikinName) && availableManikinIPs[ii].AddressList.Any())
                {
                    serverURI = availableManikinIPs[ii].AddressList.First().Item1.ToString();
                }
            }

            if ((serverURI == null) || serverURI == "")
            {
                serverURI = server;
            }

            if (null != serverURI)
            {
                if (null == manikinInstance)
                    instantiate();
                // ConnectionLost is handed to the API as the callback that clears isConnected when
                // the link drops.
                if (!manikinInstance.Connect(serverURI, ConnectionLost))
                {
                    isConnected = false;
                    throw new ConnectionException("Unable to connect to server '" + selectedManikinName + "' at '" + serverURI + "'");
                }
                isConnected = true;
            }
            else
            {
                isConnected = false;
                throw new ConnectionException("Unable to connect to manikin at '" +selectedManikinName +
                                        "', the manikin's address/URI is unknown (null).");
            }
        }

        private void ConnectionLost(Boolean obj) { isConnected = false; }

        protected override void attemptDisconnect()
        {

            if (null != manikinInstance)
            {
                // Discovery is stopped and the instance cleared, so a later connect calls
                // instantiate again and restarts discovery.
                manikinInstance.StopDiscovery();
                manikinInstance.Disconnect();
                manikinInstance = null;

            }
        }


        /// <summary>
        /// Returns the live name list, which the next discovery update clears and refills.
        /// </summary>
        public override List<String> getServerNameList() { return availableManikinNames; }

        public IManikin manikin
        {
            get
            {
                // Throws instead of returning null, so UpdateAvailableManikinList fails until
                // instantiate has run.
                if (null == manikinInstance)
                {
                    throw new LaerdalSimulatorAPI.ManikinException("Unable to return a manikin object from ManikinConnection, manikin is null");
                }

                return manikinInstance;
            }
        }
    }
}
