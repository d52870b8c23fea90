/*
 * Holds the connection settings and folder paths for one SFTP endpoint; ZalsaZoConnect reads the
 * host, port, credentials, key path and outgoing folder from it.
 */
using System;
using System.Runtime.Serialization;

namespace RalreNo
{
    public class ZalsaZoSftpContext
    {
        public ZalsaZoSftpContext(string sFTPUrl, string sFTPUsername, string sFTPPassword, string sSHFileLocation, string sFTPIncomingFolder, string sFTPOutgoingFolder, string sFTPIncomingLeaveFolder, string sFTPProxyUrl, string sFTPProxyUsername, string sFTPProxyPassword)
        {
            // Splits the URL on ':' into host and port, so 'host:2222' gives URL 'host' and Port
            // 2222. Without a colon Port stays 22, and a non-numeric port makes TryParse set it to
            // 0. Parts after a second colon are ignored, and a null URL throws.
            string[] _splitted = sFTPUrl.Split(new char[] { ':' });
            int port = 22;

            if (_splitted.Length > 1)
                int.TryParse(_splitted[1], out port);

            URL = _splitted[0];
            Port = port;
            Username = sFTPUsername;
            Password = sFTPPassword;
            SSHFileLocation = sSHFileLocation;
            IncomingFolder = sFTPIncomingFolder;
            OutgoingFolder = sFTPOutgoingFolder;
            IncomingLeaveFolder = sFTPIncomingLeaveFolder;
        }

        [DataMember]
        public string URL { get; set; }

        [DataMember]
        public int Port { get; set; }

        [DataMember]
        public string Username { get; set; }

        [DataMember]
        public string Password { get; set; }

        /// <summary>
        /// The constructor does not set this, so it stays 0 until assigned.
        /// </summary>
        [DataMember]
        public int PollingFrequency { get; set; }

        [DataMember]
        public string IncomingFolder { get; set; }

        [DataMember]
        public string OutgoingFolder { get; set; }

        [DataMember]
        public string IncomingLeaveFolder { get; set; }

        /// <summary>
        /// The constructor does not copy the proxy arguments, so these three stay null until set
        /// directly.
        /// </summary>
        [DataMember]
        public string SftpProxyUrl { get; set; }

        [DataMember]
        public string SftpUsername { get; set; }

        [DataMember]
        public string SftpPassword { get; set; }

        /// <summary>
        /// Optional and mutually exclusive with Password
        /// </summary>
	    [DataMember]
	    public string SSHFileLocation { get; set; }
    }
}
