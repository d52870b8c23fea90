/*
 * Wraps WinSCP SFTP operations against the one server described by a ZalsaZoSftpContext. The
 * constructor turns the context into SessionOptions, which every operation except the access test
 * reuses. Each operation opens a new Session, performs one action (list, upload, download, move,
 * remove or create a directory) and disposes the session before returning. No connection is kept
 * between calls, so after construction the methods can be called in any order. Most methods let
 * WinSCP exceptions propagate and return result objects without calling Check(), leaving that to
 * the caller; SftpAccessTest and createDir catch exceptions and report them as text or false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using WinSCP;

namespace RalreNo
{
    public class ZalsaZoConnect : IZalsaZoConnect
    {
        ZalsaZoSftpContext sftpContext = null;
        /// <summary>
        /// Built by createSessionOptions and shared by every per-call session; SftpAccessTest
        /// builds its own copy instead.
        /// </summary>
        SessionOptions sessionOptions = null;

        public ZalsaZoConnect(ZalsaZoSftpContext sftpContext)
        {
            this.sftpContext = sftpContext;
            createSessionOptions(sftpContext);
        }

        /// <summary>
        /// Public, so calling it again replaces the options used by all later calls. The password
        /// from the initializer stays set either way; a non-empty SSHFileLocation adds the key path
        /// alongside it.
        /// </summary>
        public void createSessionOptions(ZalsaZoSftpContext sftpContext)
        {
            sessionOptions = new SessionOptions
            {
                Protocol = Protocol.Sftp,                
                HostName = sftpContext.URL,
                UserName = sftpContext.Username,
                Password = sftpContext.Password,
                PortNumber = sftpContext.Port,                
                GiveUpSecurityAndAcceptAnySshHostKey = true
            };

            if (!string.IsNullOrEmpty(sftpContext.SSHFileLocation))                
	            sessionOptions.SshPrivateKeyPath = sftpContext.SSHFileLocation;
            else
                sessionOptions.Password = sftpContext.Password;
        }

        /// <summary>
        /// Tests connectivity and write and delete permission by uploading a small local file into
        /// the remote working directory and removing it again. The options are rebuilt from
        /// sftpContext, so the test reflects the context's current values.
        /// </summary>
        public string SftpAccessTest()
        {
            string _message = string.Empty;
            SessionOptions _sessionOptions = new SessionOptions
            {
                Protocol = Protocol.Sftp,
                HostName = sftpContext.URL,
                UserName = sftpContext.Username,
                Password = sftpContext.Password,
                PortNumber = sftpContext.Port,
                GiveUpSecurityAndAcceptAnySshHostKey = true
            };

            if (!string.IsNullOrEmpty(sftpContext.SSHFileLocation))
                _sessionOptions.SshPrivateKeyPath = sftpContext.SSHFileLocation;
            else
                _sessionOptions.Password = sftpContext.Password;

            try
            {
                using (WinSCP.Session session = new WinSCP.Session())
                {
                    // Connect
                    session.Open(_sessionOptions);


                    var _transferOptions = new TransferOptions
                    {
                        TransferMode = TransferMode.Binary,
                        FilePermissions = null,
                        OverwriteMode = OverwriteMode.Overwrite,
                        PreserveTimestamp = false
                    };

                    // The local test file is created only when missing and stays on disk
                    // afterwards, so later runs reuse it.
                    if (!File.Exists(".\\test.txt"))
                    {
                        //Create or open the sftp test file
                        using (StreamWriter _file = File.CreateText(".\\test.txt"))
                        {
                            _file.WriteLine("SFTP Permission Test");
                        }
                    }

                    //Upload file
                    var _transferResult = session.PutFiles(".\\test.txt", "./", false, _transferOptions);

                    //remove file
                    var _removeFile = session.RemoveFiles("./test.txt");

                    //Test for errors in upload and delete statements
                    _transferResult.Check();
                    // Check throws on a failed transfer or removal; because both checks run after
                    // RemoveFiles, the removal is attempted even when the upload failed.
                    _removeFile.Check();

                }
            }
            catch (Exception _exp)
            {
                // Any exception, from Open through Check, becomes the exception text plus a hint
                // about the host:port format.
                _message = _exp.Message + "\nSample URL: sftp.host.example:22 (Port number must be specified correctly)";
            }

            // An empty message means no exception was raised.
            if (_message == string.Empty)
            {
                return "Connection tested successfully!";
            }
            else
            {
                return _message;
            }

        }

        /// <summary>
        /// Uploads in binary mode with overwrite, leaving permissions and timestamps alone;
        /// remove=false keeps the local source. The result is returned unchecked, so a failed
        /// transfer shows only in its fields.
        /// </summary>
        public TransferOperationResult uploadFile(string sourcePath, string targetPath)
        {
            TransferOperationResult transferResult;

            using (Session session = new Session())
            {

                // Connect
                session.Open(sessionOptions);

                TransferOptions transferOptions = new TransferOptions();
                transferOptions.TransferMode = TransferMode.Binary;
                transferOptions.FilePermissions = null;
                transferOptions.PreserveTimestamp = false;
                transferOptions.OverwriteMode = OverwriteMode.Overwrite;

                transferResult = session.PutFiles(sourcePath, targetPath, false, transferOptions);
            }

            return transferResult;
        }

        /// <summary>
        /// Lists path over a fresh session and returns WinSCP's listing as is.
        /// </summary>
        public RemoteDirectoryInfo getAllFileList(string path)
        {

            using (Session session = new Session())
            {

                // Connect
                session.Open(sessionOptions);

                RemoteDirectoryInfo directory = session.ListDirectory(path);

                return directory;
            }
        }

        /// <summary>
        /// Get all xml file in outgoing folder.
        /// </summary>
        /// <returns>List of path for xml file.</returns>
        public List<string[]> getNewXMLFilePathFromSFTP()
        {
            List<string[]> _xmlFileList = new List<string[]>();
            using (Session _session = new Session())
            {
                _session.Open(sessionOptions);

                RemoteDirectoryInfo _directory = _session.ListDirectory(sftpContext.OutgoingFolder);
                foreach (RemoteFileInfo _fileInfo in _directory.Files)
                {
                    // Lower-casing makes the match case-insensitive: '/out/Order.XML' yields the
                    // pair 'Order.XML' and '/out/Order.XML'.
                    if (_fileInfo.FullName.ToLower().EndsWith(".xml"))
                    {
                        string[] _fileDetail = new string[2];
                        _fileDetail[0] = _fileInfo.Name;
                        _fileDetail[1] = _fileInfo.FullName;
                        _xmlFileList.Add(_fileDetail);
                    }
                }
                return _xmlFileList;
            }
        }

        /// <summary>
        /// The removal result is returned without Check, so the caller must inspect it.
        /// </summary>
        public RemovalOperationResult removeFiles(string path)
        {

            using (Session session = new Session())
            {

                // Connect
                session.Open(sessionOptions);

                RemovalOperationResult rmResult = session.RemoveFiles(path);

                return rmResult;
            }
        }

        public void moveFile(string sourcePath, string targetPath)
        {
            using (Session session = new Session())
            {
                session.Open(sessionOptions);
                session.MoveFile(sourcePath, targetPath);
            }
        }

        /// <summary>
        /// Returns true when the path already existed or was created, and false on any exception,
        /// including a failed connection. The existence check stops CreateDirectory from being
        /// called for a path that is already there.
        /// </summary>
        public bool createDir(string path)
        {
            try
            {
                using (Session session = new Session())
                {
                    session.Open(sessionOptions);
                    if (!session.FileExists(path))
                        session.CreateDirectory(path);

                    return true;
                }
            }
            catch (Exception)
            {
                return false;
            }

        }

        public TransferOperationResult getFile(string remotePath, string localPath)
        {

            using (Session session = new Session())
            {

                // Connect
                session.Open(sessionOptions);

                // Null transfer options mean WinSCP's defaults; remove=false leaves the remote
                // file in place.
                return session.GetFiles(remotePath, localPath, false, null);
            }
        }

        /// <summary>
        /// A missing file is ignored and an IOException is swallowed; other exceptions, such as
        /// access denial, still propagate.
        /// </summary>
        public void removeLocalFile(string path)
        {
            if (File.Exists(path))
            {
                try
                {
                    //Delete the file
                    File.Delete(path);
                }
                catch (IOException)
                {
                }
            }
        }

        /// <summary>
        /// Only drops the references; after this, SftpAccessTest would dereference a null context.
        /// </summary>
        public void Dispose()
        {
            if (sftpContext != null)
            {
                sftpContext = null;
            }
            if (sessionOptions != null)
            {
                sessionOptions = null;
            }
        }
    }
}
