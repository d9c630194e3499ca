// Test helper: the broker's DHCP discovery, run once where the test puts it (inside dnc-cli).
foreach (var server in Broker.DHCP.GetServers())
{
    System.Console.WriteLine(server);
}
