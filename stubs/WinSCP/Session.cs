// Stand-in for the WinSCP .NET assembly, which no registry serves: the members that ZalsaZoConnect
// calls, doing the SFTP work through SSH.NET. Local paths written the Windows way (".\\test.txt")
// are taken as paths of this machine.
using System;
using System.Collections.Generic;
using System.IO;
using Renci.SshNet;

namespace WinSCP
{
    public enum Protocol { Sftp }
    public enum TransferMode { Binary }
    public enum OverwriteMode { Overwrite }

    public sealed class SessionOptions
    {
        public Protocol Protocol { get; set; }
        public string HostName { get; set; }
        public int PortNumber { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public string SshPrivateKeyPath { get; set; }
        public bool GiveUpSecurityAndAcceptAnySshHostKey { get; set; }
    }

    public sealed class FilePermissions { }

    public sealed class TransferOptions
    {
        public TransferMode TransferMode { get; set; }
        public FilePermissions FilePermissions { get; set; }
        public OverwriteMode OverwriteMode { get; set; }
        public bool PreserveTimestamp { get; set; }
    }

    public class OperationResultBase
    {
        public List<Exception> Failures { get; } = new List<Exception>();
        public bool IsSuccess => Failures.Count == 0;

        /// <summary>
        /// WinSCP's Check throws the first failure itself, while this stub wraps it in an
        /// InvalidOperationException.
        /// </summary>
        public void Check()
        {
            if (!IsSuccess)
                throw new InvalidOperationException(Failures[0].Message, Failures[0]);
        }
    }

    public sealed class TransferOperationResult : OperationResultBase { }

    public sealed class RemovalOperationResult : OperationResultBase { }

    public sealed class RemoteFileInfo
    {
        public string Name { get; set; }
        public string FullName { get; set; }
    }

    public sealed class RemoteDirectoryInfo
    {
        public List<RemoteFileInfo> Files { get; } = new List<RemoteFileInfo>();
    }

    public sealed class Session : IDisposable
    {
        SftpClient client;

        public void Open(SessionOptions options)
        {
            AuthenticationMethod auth = string.IsNullOrEmpty(options.SshPrivateKeyPath)
                ? new PasswordAuthenticationMethod(options.UserName, options.Password ?? "")
                : new PrivateKeyAuthenticationMethod(options.UserName, new PrivateKeyFile(LocalPath(options.SshPrivateKeyPath)));
            client = new SftpClient(new ConnectionInfo(options.HostName, options.PortNumber, options.UserName, auth));
            client.HostKeyReceived += (s, e) => e.CanTrust = options.GiveUpSecurityAndAcceptAnySshHostKey;
            client.Connect();
        }

        /// <summary>
        /// Unlike WinSCP, this moves one file and takes no wildcard mask. It ignores TransferMode,
        /// FilePermissions and OverwriteMode. It keeps the timestamp only when options ask for it,
        /// though WinSCP keeps it by default.
        /// </summary>
        public TransferOperationResult PutFiles(string localPath, string remotePath, bool remove, TransferOptions options)
        {
            var result = new TransferOperationResult();
            try
            {
                localPath = LocalPath(localPath);
                var target = remotePath.EndsWith("/") ? remotePath + FileName(localPath) : remotePath;
                using (var stream = File.OpenRead(localPath))
                    client.UploadFile(stream, target, true);
                if (options != null && options.PreserveTimestamp)
                    client.SetLastWriteTimeUtc(target, File.GetLastWriteTimeUtc(localPath));
                if (remove)
                    File.Delete(localPath);
            }
            catch (Exception e)
            {
                result.Failures.Add(e);
            }
            return result;
        }

        /// <summary>
        /// Unlike WinSCP, this takes no wildcard mask and ignores the options, PreserveTimestamp
        /// included.
        /// </summary>
        public TransferOperationResult GetFiles(string remotePath, string localPath, bool remove, TransferOptions options)
        {
            var result = new TransferOperationResult();
            try
            {
                localPath = LocalPath(localPath);
                if (localPath.EndsWith("/") || Directory.Exists(localPath))
                    localPath = Path.Combine(localPath, FileName(remotePath));
                using (var stream = File.Create(localPath))
                    client.DownloadFile(remotePath, stream);
                if (remove)
                    client.DeleteFile(remotePath);
            }
            catch (Exception e)
            {
                result.Failures.Add(e);
            }
            return result;
        }

        public RemoteDirectoryInfo ListDirectory(string path)
        {
            var info = new RemoteDirectoryInfo();
            foreach (var file in client.ListDirectory(path))
                info.Files.Add(new RemoteFileInfo { Name = file.Name, FullName = file.FullName });
            return info;
        }

        public RemovalOperationResult RemoveFiles(string path)
        {
            var result = new RemovalOperationResult();
            try
            {
                var attributes = client.GetAttributes(path);
                // Through SFTP this removes only an empty directory, where WinSCP's RemoveFiles
                // also deletes what the directory holds.
                if (attributes.IsDirectory)
                    client.DeleteDirectory(path);
                else
                    client.DeleteFile(path);
            }
            catch (Exception e)
            {
                result.Failures.Add(e);
            }
            return result;
        }

        public void MoveFile(string sourcePath, string targetPath)
        {
            client.RenameFile(sourcePath, targetPath.EndsWith("/") ? targetPath + FileName(sourcePath) : targetPath);
        }

        public bool FileExists(string path) => client.Exists(path);

        public void CreateDirectory(string path) => client.CreateDirectory(path);

        public void Dispose() => client?.Dispose();

        static string LocalPath(string path) => File.Exists(path) ? path : path.Replace('\\', '/');

        static string FileName(string path) => path.Substring(path.LastIndexOfAny(new[] { '/', '\\' }) + 1);
    }
}
