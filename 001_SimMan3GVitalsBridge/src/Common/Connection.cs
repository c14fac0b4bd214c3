/*
 * Abstract base for finding servers and connecting to one. While a search runs, a 500 ms timer
 * calls the subclass's updateResponderList, and the subclass raises serverListUpdatedEvent when it
 * finds responders. Starting a search disconnects first, lets the subclass rebuild its resources
 * through instantiate, polls once at once and then starts the timer. connect and disconnect wrap
 * the subclass hooks and keep isConnected in step with them.
 */
using System;
using System.Timers;

namespace SimMan3GVitalsBridge.Common
{
    public abstract class Connection
    {
        protected Timer timer;
        protected bool isSearching;
        protected bool isConnected;
        protected string serverName;
        protected string serverURI;
        protected ConnectionType connectionType;
        public event EventHandler serverListUpdatedEvent;

        protected abstract void updateResponderList();

        protected abstract void instantiate();

        protected abstract void attemptConnect(string serverStr);

        protected abstract void attemptDisconnect();

        public Connection(bool searchForServers)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread, so updateResponderList
            // runs alongside the caller's code; the timer is stopped at once and only runs during
            // a search.
            timer = new Timer();
            timer.Enabled = true;
            timer.Stop();
            timer.Interval = 500;   // 500 milliseconds
            timer.Elapsed += new ElapsedEventHandler(timerHasElapsed);

            if (searchForServers)
                startSearchForServers();
        }

        protected void fireServerListUpdateEvent()
        {
            // With no subscribers nothing is raised.
            if (serverListUpdatedEvent != null)
                serverListUpdatedEvent(this, EventArgs.Empty);
        }

        protected void timerHasElapsed(object sender, EventArgs e)
        {
            updateResponderList();
        }

        public bool searching
        { get { return isSearching; } }

        /// <summary>
        /// Disconnecting comes before instantiate, which rebuilds the subclass's search state; the
        /// direct call gives results before the first 500 ms tick.
        /// </summary>
        public void startSearchForServers()
        {
            if (isConnected)
            {
                disconnect();
            }
            instantiate();
            timerHasElapsed(null, null);
            timer.Start();
            isSearching = true;
        }

        public virtual void stopSearchForServers()
        {
            timer.Stop();
            isSearching = false;
        }

        public abstract System.Collections.Generic.List<string> getServerNameList();

        public bool connected
        { get { return isConnected; } }

        public string server
        { get { return serverName; } }

        /// <summary>
        /// The name is stored before the attempt, so it stays set even if the attempt fails;
        /// isConnected becomes true only if attemptConnect returns, ConnectionException sets it
        /// false, and other exceptions pass through without touching it.
        /// </summary>
        public void connect(string serverName)
        {
            try
            {
                this.serverName = serverName;
                attemptConnect(this.serverName);
                isConnected = true;
            }
            catch (ConnectionException e)
            {
                isConnected = false;
                throw e;
            }
        }

        /// <summary>
        /// The flag is cleared before the hook runs, so connected reads false even if
        /// attemptDisconnect throws.
        /// </summary>
        public void disconnect()
        {
            try
            {
                isConnected = false;
                attemptDisconnect();
            }
            catch (ConnectionException e)
            {
                throw e;
            }
        }

        public ConnectionType connType
        { get { return connectionType; } }

        protected void LostConnectionHandler()
        {
            Console.WriteLine("Lost connection to " + connectionType.ToString() + " " + serverName + " at " + serverURI);
            isConnected = false;
        }
        
    }
}
