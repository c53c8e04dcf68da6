/*
 * Checks two library behaviours that need no running engine. A Config call to a loopback port with
 * nothing listening falls back to version 0 and to "Unable to access service", both in the
 * returned status and in the ref error. A packed buffer differs from its input and unpacks to the
 * same bytes with the same key and instance id. A key computed for another user name either throws
 * CryptographicException or yields other bytes.
 */
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Xunit;

namespace BeldaTo.Tests
{
    public class LibraryTests
    {
        [Fact]
        public void UnreachableNodeGivesVersionZeroAndUnableToAccessService()
        {
            // A loopback port that was free a moment ago: nothing listens there.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // Stopping the listener before the calls leaves the port closed, so connecting is
            // refused instead of answered.
            listener.Stop();
            string node = "127.0.0.1:" + port;

            Config config = new Config();
            Assert.Equal(0, config.GetVersion(node));

            string errorString = "";
            string[] status = config.GetSystemStatus(node, ref errorString);
            Assert.Equal("Unable to access service", errorString);
            Assert.Equal(new[] { "Error", "Unable to access service" }, status);
        }

        [Fact]
        public void ConfigPackRoundTripsAndAnotherKeyCannotUnpack()
        {
            string encryptedPassword = new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER").EncryptData("secret");
            string key = ABFunctions.ComputeABAsString("admin", encryptedPassword);
            string otherKey = ABFunctions.ComputeABAsString("guest", encryptedPassword);
            string instanceId = "instance-1";
            byte[] data = Encoding.UTF8.GetBytes("tag configuration body");

            byte[] packed = ABFunctions.ConfigPack(key, instanceId, data);
            Assert.NotEqual(data, packed);
            Assert.Equal(data, ABFunctions.ConfigUnPack(key, instanceId, packed));

            byte[] wrong = null;
            try { wrong = ABFunctions.ConfigUnPack(otherKey, instanceId, packed); }
            catch (CryptographicException) { }
            Assert.False(wrong != null && wrong.SequenceEqual(data));
        }
    }
}
