/*
 * Tests ZalsaZoConnect against the local sshd from SshServerFixture, which all tests of the class
 * share. xUnit builds the class once per test, so every test gets a new GUID-based folder, created
 * by the constructor in the account's home. Files that tests upload, move or delete therefore
 * never meet. Connect makes a new connection for each call and can take a wrong password, a key
 * file or another port. Remote paths are relative to the home directory, which the tests read
 * straight from the local disk through server.Home.
 */
using System;
using System.IO;
using System.Linq;
using RalreNo;
using Xunit;

public class ZalsaZoConnectTests : IClassFixture<SshServerFixture>
{
    readonly SshServerFixture server;
    /// <summary>
    /// Format "N" gives 32 hex digits without hyphens; the "f" prefix makes the name start with a
    /// letter.
    /// </summary>
    readonly string folder = "f" + Guid.NewGuid().ToString("N");

    public ZalsaZoConnectTests(SshServerFixture server)
    {
        this.server = server;
        Assert.True(Connect().createDir(folder));
    }

    /// <summary>
    /// The first string holds host and port, which the context splits, as the last test shows. The
    /// folder in sixth place is the one getNewXMLFilePathFromSFTP scans, per its test below.
    /// </summary>
    ZalsaZoConnect Connect(string password = SshServerFixture.Password, string keyFile = null, int? port = null) =>
        new ZalsaZoConnect(new ZalsaZoSftpContext("127.0.0.1:" + (port ?? server.Port), SshServerFixture.User, password, keyFile,
            "in", folder, "leave", null, null, null));

    /// <summary>
    /// Writes into the fixture's temp directory, which every test shares. Each test therefore uses
    /// its own file name.
    /// </summary>
    string LocalFile(string name, string text)
    {
        var path = Path.Combine(server.Dir, name);
        File.WriteAllText(path, text);
        return path;
    }

    [Fact]
    public void SftpAccessTest_SucceedsOrGivesTheErrorWithTheSampleUrl()
    {
        Assert.Equal("Connection tested successfully!", Connect().SftpAccessTest());
        // A successful access test must leave no test.txt in the home directory.
        Assert.False(File.Exists(Path.Combine(server.Home, "test.txt")));

        var refused = Connect(password: "wrong").SftpAccessTest();
        Assert.NotEqual("Connection tested successfully!", refused);
        // A refused login returns the error text followed by a newline and a fixed sample-URL
        // hint.
        Assert.EndsWith("\nSample URL: sftp.host.example:22 (Port number must be specified correctly)", refused);
    }

    [Fact]
    public void UploadFile_ThenTheListingShowsIt()
    {
        // The destination is a folder ending in "/", so the upload keeps the local file name.
        // Check throws if the result reports a failure.
        var result = Connect().uploadFile(LocalFile("up.txt", "payload"), folder + "/");
        result.Check();
        Assert.Equal("payload", File.ReadAllText(Path.Combine(server.Home, folder, "up.txt")));
        Assert.Contains("up.txt", Connect().getAllFileList(folder).Files.Select(f => f.Name));
    }

    [Fact]
    public void GetNewXMLFilePathFromSFTP_KeepsTheXmlFilesOfOutgoingFolder()
    {
        var connect = Connect();
        connect.uploadFile(LocalFile("pay.xml", "<x/>"), folder + "/").Check();
        connect.uploadFile(LocalFile("notes.txt", "n"), folder + "/").Check();

        // Only the .xml file counts. Each entry is a pair: the bare name, then the full remote
        // path built from the home directory and the folder.
        var found = Assert.Single(connect.getNewXMLFilePathFromSFTP());
        Assert.Equal("pay.xml", found[0]);
        Assert.Equal(server.Home + "/" + folder + "/pay.xml", found[1]);
    }

    [Fact]
    public void RemoveFiles_DeletesTheRemoteFileAndFailsOnAMissingOne()
    {
        var connect = Connect();
        connect.uploadFile(LocalFile("gone.txt", "x"), folder + "/").Check();
        connect.removeFiles(folder + "/gone.txt").Check();
        Assert.False(File.Exists(Path.Combine(server.Home, folder, "gone.txt")));
        // Removing the same file a second time gives a failed result, and Check turns that into
        // InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => connect.removeFiles(folder + "/gone.txt").Check());
    }

    [Fact]
    public void MoveFile_MovesTheRemoteFile()
    {
        var connect = Connect();
        connect.uploadFile(LocalFile("move.txt", "m"), folder + "/").Check();
        Assert.True(connect.createDir(folder + "/done"));
        // moveFile returns nothing to check, so the test checks both paths on disk.
        connect.moveFile(folder + "/move.txt", folder + "/done/moved.txt");
        Assert.Equal("m", File.ReadAllText(Path.Combine(server.Home, folder, "done", "moved.txt")));
        Assert.False(File.Exists(Path.Combine(server.Home, folder, "move.txt")));
    }

    [Fact]
    public void CreateDir_TrueForNewAndExisting_FalseWithoutConnection()
    {
        Assert.True(Connect().createDir(folder + "/sub"));
        Assert.True(Directory.Exists(Path.Combine(server.Home, folder, "sub")));
        // createDir also returns true when the directory already exists.
        Assert.True(Connect().createDir(folder + "/sub"));
        // Nothing listens on port 1, so the connection fails; createDir must return false rather
        // than throw.
        Assert.False(Connect(port: 1).createDir(folder + "/other"));
    }

    [Fact]
    public void GetFile_DownloadsTheRemoteFile()
    {
        var connect = Connect();
        connect.uploadFile(LocalFile("down.txt", "from server"), folder + "/").Check();
        var target = Path.Combine(server.Dir, "downloaded.txt");
        connect.getFile(folder + "/down.txt", target).Check();
        Assert.Equal("from server", File.ReadAllText(target));
    }

    [Fact]
    public void RemoveLocalFile_DeletesAndIgnoresAMissingFile()
    {
        var path = LocalFile("local.txt", "l");
        Connect().removeLocalFile(path);
        Assert.False(File.Exists(path));
        // A second call on a file that is already gone must not throw.
        Connect().removeLocalFile(path);
    }

    [Fact]
    public void KeyFileOfSSHFileLocation_LogsIn()
    {
        // A null password with a key file forces a key-only login through authorized_keys.
        var byKey = Connect(password: null, keyFile: server.KeyFile);
        Assert.Equal("Connection tested successfully!", byKey.SftpAccessTest());
        // "." lists the home directory, where the constructor created the folder.
        Assert.Contains(folder, byKey.getAllFileList(".").Files.Select(f => f.Name));
    }

    [Fact]
    public void SftpContext_ReadsHostAndPort_Port22ByDefault()
    {
        // "host:port" is split into URL and Port; without a colon, Port defaults to 22.
        var withPort = new ZalsaZoSftpContext("sftp.example:2222", "u", "p", null, "in", "out", "leave", null, null, null);
        Assert.Equal("sftp.example", withPort.URL);
        Assert.Equal(2222, withPort.Port);
        var plain = new ZalsaZoSftpContext("sftp.example", "u", "p", null, "in", "out", "leave", null, null, null);
        Assert.Equal("sftp.example", plain.URL);
        Assert.Equal(22, plain.Port);
    }
}
