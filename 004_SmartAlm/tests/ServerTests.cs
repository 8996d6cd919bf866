/*
 * These tests cover the license server's jobs: loading signed license files, the TCP request
 * protocol, and granting, checking, freeing and merging licenses. Each test gets a fresh Server
 * and its own temporary folder holding the log. Licenses reach Server.Licenses either through
 * LoadLicenses or through Install, which inserts them directly. Socket tests start the listener on
 * a free loopback port and talk to it with plain ASCII messages. Parallel test runs are disabled
 * because OpenLog is static, so every test shares whichever log was opened last.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SmartAlm.Tests
{
	/// <summary>
	/// The jobs of the license server, through Server and SocketServer as Program joins them.
	/// Licenses that grant are made with the public constructor and put into Server.Licenses,
	/// where LoadLicenseFile puts them after a passed signature check.
	/// </summary>
	public class ServerTests : IDisposable
	{
		/// <summary>
		/// A new GUID per instance gives each test its own folder, so files from other tests never
		/// show up in LoadLicenses.
		/// </summary>
		readonly string dir = Path.Combine(Path.GetTempPath(), "smartalm-" + Guid.NewGuid().ToString("N"));
		readonly Server server = new Server();

		public ServerTests()
		{
			Directory.CreateDirectory(dir);
			Server.OpenLog(Path.Combine(dir, "server.log"));
		}

		/// <summary>
		/// The server is disposed before the folder is removed, and the recursive delete also
		/// removes the log and any written license files.
		/// </summary>
		public void Dispose()
		{
			server.Dispose();
			Directory.Delete(dir, true);
		}

		static License Concurrent(string product, int quantity, Mac mac, DateTime valid)
		{
			return new License(new Product(product, Product.ProductType.Concurrent), quantity, mac,
				DateTime.Today, valid, "Company", "Contact", "Var", "Purpose");
		}

		/// <summary>
		/// Server.Licenses is keyed by product name, then by the MAC's string form. A second
		/// license with the same product and MAC makes SortedList.Add throw.
		/// </summary>
		void Install(License license)
		{
			if (!server.Licenses.ContainsKey(license.Product.Name))
				server.Licenses.Add(license.Product.Name, new SortedList<string, License>());
			server.Licenses[license.Product.Name].Add(license.Mac.ToString(), license);
		}

		string Log()
		{
			// FileShare.ReadWrite allows reading the log even if it is still open for writing.
			using (var fs = File.Open(Path.Combine(dir, "server.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				return new StreamReader(fs).ReadToEnd();
		}

		/// <summary>
		/// Signs with a freshly generated 1024-bit key pair, so the file is well formed but its
		/// signature cannot match the key the server checks against.
		/// </summary>
		static string ExportWithOwnKey(License license)
		{
			using (var rsa = new RSACryptoServiceProvider(1024))
			using (var ms = new MemoryStream())
			{
				license.Export(ms, rsa.ToXmlString(true));
				return Encoding.UTF8.GetString(ms.ToArray());
			}
		}

		[Fact]
		public void LoadLicenses_RefusesForeignSignatureAndTamperedFiles()
		{
			string exported = ExportWithOwnKey(Concurrent("PMS", 5, Host.Mac, DateTime.Today.AddDays(30)));
			File.WriteAllText(Path.Combine(dir, "foreign.lic"), exported);
			// Editing the quantity in the signed text changes the content after signing, so this
			// copy must be refused as well.
			File.WriteAllText(Path.Combine(dir, "tampered.lic"), exported.Replace("<quantity>5</quantity>", "<quantity>500</quantity>"));
			File.WriteAllText(Path.Combine(dir, "ignored.txt"), exported);

			server.LoadLicenses(dir);

			// The test expects the foreign file to be named, both failure messages to appear, the
			// .txt file to be skipped silently, and nothing to be loaded.
			string log = Log();
			Assert.Contains("foreign.lic", log);
			Assert.Contains("Signatur ung\u00fcltig", log);
			Assert.Contains("Hash ung\u00fcltig", log);
			Assert.DoesNotContain("ignored.txt", log);
			Assert.Empty(server.Licenses);
		}

		[Fact]
		public void LoadLicenses_MissingFolderAsksForLicensePath()
		{
			server.LoadLicenses(Path.Combine(dir, "missing"));
			Assert.Contains("LicensePath", Log());
		}

		static int FreePort()
		{
			// Port 0 lets the OS pick a free port. The listener is stopped so the server under
			// test can bind that port.
			var l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			int port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			return port;
		}

		/// <summary>
		/// Assumes the whole reply arrives in a single read of at most 1024 bytes.
		/// </summary>
		static string Ask(NetworkStream stream, string message)
		{
			byte[] data = Encoding.ASCII.GetBytes(message);
			stream.Write(data, 0, data.Length);
			byte[] buffer = new byte[1024];
			int n = stream.Read(buffer, 0, buffer.Length);
			return Encoding.ASCII.GetString(buffer, 0, n);
		}

		[Fact]
		public void SocketProtocol_GrantsChecksAndFreesOnClose()
		{
			var license = Concurrent("PMS", 1, Host.Mac, DateTime.Today.AddDays(30));
			Install(license);
			int port = FreePort();
			server.StartSocketServer(port);

			using (var first = new TcpClient("localhost", port))
			{
				var stream = first.GetStream();
				// Requests have the form product|MAC|number. The exact reply depends on the
				// number, and the test pins the exact strings.
				Assert.Equal("91", Ask(stream, "PMS|0A-0B-0C-0D-0E-0F|7"));
				Assert.Equal(1, license.InUse);
				// A second request from the same MAC on the same connection must not add a grant,
				// so the user's count stays 1.
				Assert.Equal("130", Ask(stream, "PMS|0A-0B-0C-0D-0E-0F|10"));
				Assert.Equal(1, license.Users["0A-0B-0C-0D-0E-0F"].Count);

				// With quantity 1 already held by the first MAC, a different MAC is refused. An
				// unknown product is refused before any grant is tried.
				using (var second = new TcpClient("localhost", port))
					Assert.Equal("LicenseInUse", Ask(second.GetStream(), "PMS|01-02-03-04-05-06|3"));
				using (var third = new TcpClient("localhost", port))
					Assert.Equal("ProductInvalid", Ask(third.GetStream(), "CAD|01-02-03-04-05-06|3"));
			}

			// Freeing after disconnect happens on the server's side and may lag, so the test polls
			// for up to 50 × 100 ms = 5 s.
			for (int i = 0; i < 50 && license.InUse > 0; i++)
				System.Threading.Thread.Sleep(100);
			Assert.Equal(0, license.InUse);
		}

		[Fact]
		public void SocketProtocol_ChallengeThatIsNoNumberAnswersException()
		{
			Install(Concurrent("PMS", 1, Host.Mac, DateTime.Today.AddDays(30)));
			int port = FreePort();
			server.StartSocketServer(port);
			using (var client = new TcpClient("localhost", port))
				Assert.Equal("Exception", Ask(client.GetStream(), "PMS|0A-0B-0C-0D-0E-0F|abc"));
		}

		[Fact]
		public void Grant_ConcurrentCountsDistinctMacsUpToQuantity()
		{
			// Valid is today, so the license must still grant on its last day. Trace: a, a, b
			// succeed and a's count reaches 2. c fails because two distinct MACs already fill
			// quantity 2.
			var license = Concurrent("PMS", 2, Host.Mac, DateTime.Today);
			Install(license);
			byte[] a = new Mac("00-00-00-00-00-0A").ToByte(), b = new Mac("00-00-00-00-00-0B").ToByte(),
				c = new Mac("00-00-00-00-00-0C").ToByte();

			Assert.Equal(Error.Success, server.GrantLicense("PMS", a, null));
			Assert.Equal(Error.Success, server.GrantLicense("PMS", a, null));
			Assert.Equal(Error.Success, server.GrantLicense("PMS", b, null));
			Assert.Equal(Error.LicenseInUse, server.GrantLicense("PMS", c, null));
			Assert.Equal(2, license.Users["00-00-00-00-00-0A"].Count);

			// The first free lowers a's count from 2 to 1, so Check still succeeds. The second
			// free removes a, after which Check and Free answer AddressInvalid and c fits in the
			// freed slot.
			Assert.Equal(Error.Success, server.FreeLicense("PMS", a));
			Assert.Equal(Error.Success, server.CheckLicense("PMS", a));
			Assert.Equal(Error.Success, server.FreeLicense("PMS", a));
			Assert.Equal(Error.AddressInvalid, server.CheckLicense("PMS", a));
			Assert.Equal(Error.AddressInvalid, server.FreeLicense("PMS", a));
			Assert.Equal(Error.Success, server.GrantLicense("PMS", c, null));
			Assert.Equal(Error.ProductInvalid, server.GrantLicense("CAD", c, null));
		}

		[Fact]
		public void Grant_NodelockedOnlyForItsOwnMac()
		{
			var own = new Mac("00-00-00-00-00-01");
			var license = new License(new Product("PMS", Product.ProductType.Nodelocked), 1, own,
				DateTime.Today, DateTime.Today.AddDays(1), null, null, null, null);
			// A nodelocked license grants only its own MAC, and repeated grants to that MAC raise
			// its count rather than being refused.
			Assert.Equal(Error.AddressInvalid, license.Grant(new Mac("00-00-00-00-00-02").ToByte(), null));
			Assert.Equal(Error.Success, license.Grant(own.ToByte(), null));
			Assert.Equal(Error.Success, license.Grant(own.ToByte(), null));
			Assert.Equal(2, license.Users[own.ToString()].Count);
		}

		[Fact]
		public void Grant_ExpiredOrEmptyLicenseIsInvalid()
		{
			// One license expired yesterday and the other has quantity 0; both must refuse grants.
			var expired = Concurrent("PMS", 1, Host.Mac, DateTime.Today.AddDays(-1));
			var empty = Concurrent("PMS", 0, Host.Mac, DateTime.Today.AddDays(1));
			byte[] a = new Mac("00-00-00-00-00-0A").ToByte();
			Assert.Equal(Error.LicenseInvalid, expired.Grant(a, null));
			Assert.Equal(Error.LicenseInvalid, empty.Grant(a, null));

			// Expiry also fails Check for a MAC that is already a user.
			var granted = Concurrent("PMS", 1, new Mac("00-00-00-00-00-0A"), DateTime.Today.AddDays(-1));
			granted.Users.Add("00-00-00-00-00-0A", new License.User(new Mac(a), null));
			Assert.Equal(Error.LicenseInvalid, granted.Check(a));
		}

		[Fact]
		public void ChooseAddress_PrefersAGrantedOrOwnMacElseTheFirst()
		{
			byte[] a = new Mac("00-00-00-00-00-0A").ToByte(), b = new Mac("00-00-00-00-00-0B").ToByte();
			var concurrent = Concurrent("PMS", 2, Host.Mac, DateTime.Today.AddDays(1));
			Install(concurrent);
			byte[] chosen;
			// With no grants, the first listed address is chosen, since the license's own Host.Mac
			// is not in the list. Assert.Same checks that the very array passed in is returned.
			Assert.Equal(Error.Success, server.ChooseAddress("PMS", new List<byte[]> { a, b }, out chosen));
			Assert.Same(a, chosen);
			// Once b holds a grant, it is preferred over a even though a comes first.
			concurrent.Grant(b, null);
			Assert.Equal(Error.Success, server.ChooseAddress("PMS", new List<byte[]> { a, b }, out chosen));
			Assert.Same(b, chosen);
			Assert.Equal(Error.ProductInvalid, server.ChooseAddress("CAD", new List<byte[]> { a }, out chosen));
			Assert.Null(chosen);

			var nodelocked = new License(new Product("CAD", Product.ProductType.Nodelocked), 1, new Mac(b),
				DateTime.Today, DateTime.Today.AddDays(1), null, null, null, null);
			// A nodelocked license picks its own MAC, b, over a, which is listed earlier.
			Assert.Same(b, nodelocked.ChooseAddress(new List<byte[]> { a, b }));
		}

		[Fact]
		public void Merge_AddsQuantityAndKeepsTheEarlierExpiry()
		{
			var mac = new Mac("00-00-00-00-00-01");
			var first = new License(new Product("PMS", Product.ProductType.Concurrent), 2, mac,
				DateTime.Today.AddDays(-2), DateTime.Today.AddDays(30), null, null, null, null);
			var second = new License(new Product("PMS", Product.ProductType.Concurrent), 3, mac,
				DateTime.Today, DateTime.Today.AddDays(10), null, null, null, null);
			// Quantities add up (2 + 3 = 5), Valid takes the sooner expiry (+10 days rather than
			// +30), and Creation equals first's, which here is the older one.
			var merged = new License(first, second);
			Assert.Equal(5, merged.Quantity);
			Assert.Equal(DateTime.Today.AddDays(10), merged.Valid);
			Assert.Equal(first.Creation, merged.Creation);
		}

		[Fact]
		public void Merge_RefusesWhatCannotBeJoined()
		{
			// The helper builds a license with quantity 1 that is valid for 5 days.
			Func<string, Product.ProductType, string, DateTime, License> make = (name, type, mac, creation) =>
				new License(new Product(name, type), 1, new Mac(mac), creation, DateTime.Today.AddDays(5), null, null, null, null);
			var c = Product.ProductType.Concurrent;
			// Each pair differs from first in only one way, with creation dates a day apart, so
			// exactly the intended check raises its ApplicationException. The identical case
			// shares first's creation date.
			var first = make("PMS", c, "00-00-00-00-00-01", DateTime.Today);
			Assert.Equal("Cannot merge licenses with differing products.", Assert.Throws<ApplicationException>(() =>
				new License(first, make("CAD", c, "00-00-00-00-00-01", DateTime.Today.AddDays(-1)))).Message);
			Assert.Equal("Cannot merge licenses with differing product types.", Assert.Throws<ApplicationException>(() =>
				new License(first, make("PMS", Product.ProductType.Nodelocked, "00-00-00-00-00-01", DateTime.Today.AddDays(-1)))).Message);
			Assert.Equal("Refusing to merge identical licenses", Assert.Throws<ApplicationException>(() =>
				new License(first, make("PMS", c, "00-00-00-00-00-01", DateTime.Today))).Message);
			Assert.Equal("Cannot merge concurrent licenses with differing MACs.", Assert.Throws<ApplicationException>(() =>
				new License(first, make("PMS", c, "00-00-00-00-00-02", DateTime.Today.AddDays(-1)))).Message);
			var n = Product.ProductType.Nodelocked;
			Assert.Equal("Cannot merge nodelocked licenses yet.", Assert.Throws<ApplicationException>(() =>
				new License(make("PMS", n, "00-00-00-00-00-01", DateTime.Today), make("PMS", n, "00-00-00-00-00-01", DateTime.Today.AddDays(-1)))).Message);
		}
	}
}
