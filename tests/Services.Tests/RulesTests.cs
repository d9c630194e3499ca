/*
 * Checks the broker's building blocks in-process, without the running services. DHCP packets must
 * round-trip their header and options, and option parsing must handle padding, end markers,
 * truncated values and a missing cookie. The DHCP retry delay is probed by setting its private
 * failure counter through reflection. Further tests check how Settings merges and compares server
 * fields, how notifications, settings and requests convert to the RPC and server models, and how
 * notification JSON serializes, deserializes and rejects broken input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using Xunit;

namespace Broker.Tests
{
    /// <summary>The rules the broker's jobs rest on: DHCP packets and back-off, server settings, conversions, command JSON.</summary>
    public class RulesTests
    {
        [Fact]
        public void DhcpPacketRoundTripsItsHeaderAndOptions()
        {
            // The address passed in becomes ciaddr, as the parsed packet shows.
            var packet = new DHCPPacket(IPAddress.Parse("10.1.2.3"));
            packet.options.Add(new DHCPOption { code = DHCPConstants.WWW_SERVER, length = 8, value = new byte[] { 10, 0, 0, 1, 10, 0, 0, 2 } });
            var bytes = packet.GetBytes();
            // Bytes 236–239 hold the standard DHCP magic cookie; options start at byte 240.
            Assert.Equal(new byte[] { 99, 130, 83, 99 }, bytes.Skip(236).Take(4));

            var parsed = DHCPPacket.Parse(bytes);
            Assert.Equal(packet.xid, parsed.xid);
            Assert.Equal(new byte[] { 10, 1, 2, 3 }, parsed.ciaddr);
            var www = Assert.Single(parsed.options);
            Assert.Equal(new byte[] { 10, 0, 0, 1, 10, 0, 0, 2 }, www.value);
        }

        [Fact]
        public void DhcpOptionsSkipPadStopAtEndAndKeepATruncatedValue()
        {
            // Two pad bytes are skipped, then option 53 has length 1 and value 8, then option 72
            // claims 9 bytes but only 3 remain.
            var options = DHCPOption.Parse(new byte[] { 0, 0, 53, 1, 8, 72, 9, 1, 2, 3 });
            Assert.Equal(new byte[] { 53, 72 }, options.Select(o => o.code));
            Assert.Equal(new byte[] { 1, 2, 3 }, options[1].value);
            // The truncated option keeps the bytes that were present, and its length is corrected
            // to match them.
            Assert.Equal(3, options[1].length);
            // Code 255 ends parsing, so the option after it is ignored.
            Assert.Single(DHCPOption.Parse(new byte[] { 53, 1, 8, 255, 72, 4, 1, 2, 3, 4 }));
            Assert.Empty(DHCPOption.Parse(null));
        }

        [Fact]
        public void DhcpPacketWithoutTheCookieHasNoOptions()
        {
            var bytes = new DHCPPacket().GetBytes();
            // Clearing the first cookie byte means the bytes from 240 onward, including the option
            // code 53 placed there, must not be read as options.
            bytes[236] = 0;
            bytes[240] = 53;
            Assert.Empty(DHCPPacket.Parse(bytes).options);
        }

        [Fact]
        public void DhcpBackOffGrowsWithFailuresAndStartsOverPastTheMaximum()
        {
            // The private static failure counter is set directly so each delay can be read for a
            // given number of failed tries.
            var failed = typeof(DHCP).GetField("FailedTries", BindingFlags.NonPublic | BindingFlags.Static);
            var delays = new List<int>();
            for (int tries = 0; tries <= 6; tries++)
            {
                failed.SetValue(null, tries);
                delays.Add(DHCP.GetTimerDelay());
            }
            // Zero and six failures both give 43200000 ms (12 hours); one to five failures grow
            // from 5 seconds to 10 minutes.
            Assert.Equal(new[] { 43200000, 5000, 10000, 60000, 300000, 600000, 43200000 }, delays);
            // Reading the delay past the highest count also resets the counter to zero.
            Assert.Equal(0, failed.GetValue(null));
        }

        [Fact]
        public void SettingsSetMergesAndDiffersComparesOnlyServerFields()
        {
            var known = new Settings("10.0.0.1") { Id = Guid.NewGuid(), Manual = true, LastRegistration = new DateTime(2026, 1, 2) };
            var provided = new Settings(new DNC.ClientSettings { Id = Guid.Empty, HeartbeatInterval = 30, AccountId = 7 }, "10.0.0.1") { LastRegistration = new DateTime(2026, 1, 1) };
            Assert.True(known.Differs(provided));
            var id = known.Id;
            // Set copies the server fields but keeps this instance's Id, Manual flag and later
            // LastRegistration.
            known.Set(provided);
            Assert.Equal((id, true, new DateTime(2026, 1, 2), 30, 7), (known.Id, known.Manual, known.LastRegistration, known.HeartbeatInterval, known.AccountId));
            Assert.False(known.Differs(provided));
            // Differs ignores Id and Manual; a different IP address counts as a difference.
            Assert.False(known.Differs(new Settings(provided, "10.0.0.1") { Id = Guid.NewGuid(), Manual = false }));
            Assert.True(known.Differs(new Settings(provided, "10.0.0.2")));
        }

        [Fact]
        public void HelpersConvertCommandsSettingsAndRequests()
        {
            var notification = DNC.Notification.Deserialize(@"{""Instance"":""6a4f3c1e-2b5d-4e8f-9a10-1c2d3e4f5a60"",""Priority"":9,""Commands"":[
                {""CommandType"":""Text"",""Title"":""t"",""Body"":""b"",""Prompt"":""p"",""Color"":""c""},
                {""CommandType"":""Image"",""ImageUri"":""u"",""Index"":2},
                {""CommandType"":""StoredMedia"",""Uri"":""s"",""MimeType"":""audio/wav"",""Index"":1},
                {""CommandType"":""Start_Rx_Audio"",""Address"":""239.0.0.1"",""Port"":5000,""IsMulticast"":true},
                {""CommandType"":""Stop_Rx_Audio""},{""CommandType"":""Clear_Display""},{""CommandType"":""Done"",""Notification"":true}],
                ""Inputs"":[{""Id"":3,""Action"":""a"",""Description"":""d""}]}");
            // Each command subtype maps to its own RPC command field, in order.
            var rpc = notification.ToRPCInterface("10.0.0.1", true);
            var c = rpc.Commands;
            Assert.Equal(("t", "c"), (c[0].TextCommand.Title, c[0].TextCommand.Color));
            // MimeType comes back as an empty string when the JSON has none.
            Assert.Equal(("u", "", 2), (c[1].ImageCommand.Uri, c[1].ImageCommand.MimeType, c[1].ImageCommand.Index));
            Assert.Equal(("s", 1), (c[2].StoredAudioCommand.Uri, c[2].StoredAudioCommand.Index));
            Assert.Equal(("239.0.0.1", 5000, true), (c[3].StartAudioCommand.Address, c[3].StartAudioCommand.Port, c[3].StartAudioCommand.IsMulticast));
            Assert.NotNull(c[4].StopAudioCommand);
            Assert.NotNull(c[5].ClearDisplayCommand);
            Assert.True(c[6].DoneCommand.Notification);
            Assert.Equal(("10.0.0.1", true, 9, "d"), (rpc.ServerIp, rpc.IsRemote, rpc.Priority, rpc.Inputs[0].Description));

            var server = new Settings("10.0.0.1") { Id = Guid.Empty }.ToRPCInterface();
            // A Settings built from an IP alone carries the defaults: a 120-second heartbeat
            // interval and a priority threshold of 8.
            Assert.Equal((Guid.Empty.ToString(), 120, 8, Guid.Empty.ToString()), (server.Id, server.HeartbeatInterval, server.PriorityThreshold, server.EmergencyTrigger));
            var request = new ActivateRequest { TriggerID = "6a4f3c1e-2b5d-4e8f-9a10-1c2d3e4f5a60", Title = "t", Body = "b", SecurityCode = "1", Token = "k" };
            Assert.Equal((Guid.Parse(request.TriggerID), "1"), (request.ToDNCModel().TriggerID, request.ToIOTModel().SecurityCode));
            // ToDNCModel parses TriggerID as a GUID, so a non-GUID string throws.
            Assert.Throws<FormatException>(() => new ActivateRequest { TriggerID = "x" }.ToDNCModel());
            Assert.Equal(5, new RespondRequest { InstanceId = request.TriggerID, Id = 5 }.ToIOTModel().Id);
        }

        [Fact]
        public void CommandSubtypesRoundTripThroughNotificationJson()
        {
            var notification = new DNC.Notification
            {
                Commands = new List<DNC.Command> { new DNC.StartAudioCommand { Port = 7 }, new DNC.StoredAudioCommand { Uri = "x" }, new DNC.ClearDisplayCommand() }
            };
            var json = notification.Serialize();
            // CommandType in the JSON is what picks the subtype again when deserializing.
            Assert.Contains(@"""CommandType"":""Start_Rx_Audio""", json);
            var back = DNC.Notification.Deserialize(json).Commands.ToList();
            Assert.Equal(7, Assert.IsType<DNC.StartAudioCommand>(back[0]).Port);
            Assert.Equal("x", Assert.IsType<DNC.StoredAudioCommand>(back[1]).Uri);
            Assert.IsType<DNC.ClearDisplayCommand>(back[2]);
            // Truncated JSON raises a JSON exception rather than returning a partial notification.
            Assert.ThrowsAny<Newtonsoft.Json.JsonException>(() => DNC.Notification.Deserialize("{"));
        }

        [Fact]
        public void ErrorReplyToANotificationReadsBackItsMessage()
        {
            var reply = new DNC.NotificationResponseError("Unreadable notification").Serialize();
            Assert.Equal("Unreadable notification", DNC.NotificationResponseError.Deserialize(reply).Message);
        }
    }
}
