// Runs the access test against an SFTP server and lists one of its folders.
// Usage: RalreNoExample host[:port] user password folder [private-key-file]
using System;
using RalreNo;

if (args.Length < 4)
{
    Console.WriteLine("Usage: RalreNoExample host[:port] user password folder [private-key-file]");
    return 1;
}
var connect = new ZalsaZoConnect(new ZalsaZoSftpContext(args[0], args[1], args[2], args.Length > 4 ? args[4] : null,
    "", args[3], "", null, null, null));
var message = connect.SftpAccessTest();
Console.WriteLine(message);
if (message != "Connection tested successfully!")
    return 1;
foreach (var file in connect.getAllFileList(args[3]).Files)
    Console.WriteLine(file.FullName);
return 0;
