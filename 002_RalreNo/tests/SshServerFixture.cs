/*
 * Runs a throwaway OpenSSH server for the SFTP tests. The constructor makes sure the test account
 * exists and has the known password, then writes a host key, a client key pair and an sshd_config
 * into a fresh temp directory. It picks a free loopback port, starts sshd in the foreground and
 * returns once a TCP connect succeeds. Run waits for each setup command and returns only its exit
 * code, which the constructor checks just for the account lookup. Dispose kills the server
 * process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

// Starts Debian's OpenSSH server on 127.0.0.1 and a free port, with an account that logs in by password and by key.
public sealed class SshServerFixture : IDisposable
{
    public const string User = "sftpuser";
    public const string Password = "Sftp-Pass-1";
    public string Dir { get; } = Directory.CreateTempSubdirectory("sshd").FullName;
    public int Port { get; }
    public string KeyFile => Path.Combine(Dir, "client_key");
    public string Home => "/home/" + User;
    readonly Process sshd;

    public SshServerFixture()
    {
        // id exits non-zero when the account is missing, so the account and its home directory are
        // only created on the first run.
        if (Run("id", User) != 0)
            Run("useradd", "-m " + User);
        Run("sh", $"-c \"echo {User}:{Password} | chpasswd\"");
        Directory.CreateDirectory("/run/sshd");
        // 0b111_101_101 is octal 755: owner rwx, group and others r-x, so the test account can
        // enter the temp directory.
        File.SetUnixFileMode(Dir, (UnixFileMode)0b111_101_101); // sshd reads authorized_keys as the user
        Run("ssh-keygen", $"-q -t ed25519 -N \"\" -f {Dir}/host_key");
        Run("ssh-keygen", $"-q -t ed25519 -N \"\" -f {KeyFile}");
        File.Copy(KeyFile + ".pub", Path.Combine(Dir, "authorized_keys"));

        // Binding to port 0 lets the OS pick a free port; the listener is stopped at once so sshd
        // can bind that port.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();

        // StrictModes no lets sshd accept key files in a temp directory it does not own. UsePAM no
        // makes sshd check the password itself. internal-sftp serves SFTP inside sshd.
        File.WriteAllText(Path.Combine(Dir, "sshd_config"), string.Join("\n",
            "ListenAddress 127.0.0.1", "Port " + Port, $"HostKey {Dir}/host_key", $"PidFile {Dir}/sshd.pid",
            $"AuthorizedKeysFile {Dir}/authorized_keys", "StrictModes no", "UsePAM no", "PasswordAuthentication yes",
            "KbdInteractiveAuthentication no", "AllowUsers " + User, "Subsystem sftp internal-sftp", ""));
        sshd = Process.Start(new ProcessStartInfo("/usr/sbin/sshd", $"-D -e -f {Dir}/sshd_config") { RedirectStandardError = true });
        // Polls up to 100 times, 100 ms apart (about 10 s). If sshd never accepts a connection,
        // the error carries its stderr.
        for (var i = 0; i < 100; i++)
        {
            try { using (new TcpClient("127.0.0.1", Port)) return; }
            catch (SocketException) { Thread.Sleep(100); }
        }
        throw new InvalidOperationException("sshd did not start: " + sshd.StandardError.ReadToEnd());
    }

    static int Run(string file, string args)
    {
        using var p = Process.Start(new ProcessStartInfo(file, args) { RedirectStandardOutput = true, RedirectStandardError = true });
        p.WaitForExit();
        return p.ExitCode;
    }

    public void Dispose()
    {
        // Waiting after Kill ensures the process has exited before the next fixture is built.
        sshd.Kill();
        sshd.WaitForExit();
    }
}
