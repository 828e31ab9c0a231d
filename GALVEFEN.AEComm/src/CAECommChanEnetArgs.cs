/*
 * Carries the Ethernet channel's settings: an optional socket, a host name, a port and a client
 * address. ClockEnetCommChan reads the socket through GetSocket and clears it with SetSocket when
 * it disconnects, so the socket held here is the channel's live connection. Each constructor marks
 * the type as Ethernet, and the base constructor still sets both timeouts to 10000.
 */
using System;
using System.Net.Sockets;
using System.Net;

namespace GALVEFEN.AEComm
{
    public class CAECommChanEnetArgs : CAECommChanBaseArgs
    {
        protected IPAddress m_connectedIpAddress;
        protected IPAddress m_clientIPAddress;
        protected Socket m_clientSocket;
        protected string m_hostName;
        protected int m_portNumber;

        public CAECommChanEnetArgs()
        {
            m_commType = CommType.Ethernet;
            m_clientSocket = null;
        }
        /// <summary>
        /// Wraps an existing socket; ClockEnetCommChan's constructor copies the timeouts held here
        /// onto it.
        /// </summary>
        public CAECommChanEnetArgs(Socket s)
        {
            m_commType = CommType.Ethernet;
            m_clientSocket = s;
        }

        public CAECommChanEnetArgs(string hostname)
        {
            m_commType = CommType.Ethernet;
            m_hostName = hostname;
        }

        public Socket GetSocket()
        {
            return m_clientSocket;
        }
        /// <summary>
        /// Returns the remote end point in address:port form. It returns null when there is no
        /// socket, when the socket is not connected, or when the end point cannot be read.
        /// </summary>
        public string ConnectedIPAddress
        {
            get
            {
                if ( m_clientSocket == null )
                {
                    return null;
                }
                if ( m_clientSocket.Connected )
                {
                    try
                    {
                        return m_clientSocket.RemoteEndPoint.ToString();
                    }
                    catch (Exception  )
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
        }

        public string ClientIPAddress
        {
            get
            {
                if ( m_clientIPAddress != null )
                {
                    return m_clientIPAddress.ToString();
                }
                else
                {
                    return null;
                }
            }
            set
            {
                IPAddress ip;
                // Text that does not parse as an IP address, including null, leaves the stored
                // address unchanged.
                if(IPAddress.TryParse(value, out ip))
                {
                    m_clientIPAddress = ip;
                }
            } 
        }

        /// <summary>
        /// Swaps in the new socket and returns the previous one without closing it, so the caller
        /// then owns the returned socket.
        /// </summary>
        public Socket SetSocket(Socket s)
        {
            Socket old = m_clientSocket;
            m_clientSocket = s;
            return old;
        }
        public int PortNumber
        {
            get
            {
                return m_portNumber;
            }
            set
            {
                m_portNumber = value;
            }
        }
        public string HostName
        {
            get
            {
                return m_hostName;
            }
            set
            {
                m_hostName = value;
            }
        }
    }
}
