/*
 * Holds one product license and hands out seats to client MAC addresses; the license is read from
 * a signed SOAP file, merged from two licenses, or built from its fields. The stream constructor
 * reads three SOAP envelopes in the order Export writes them: the license record, its SHA1 hash
 * and an RSA signature of that hash. It then recomputes the hash over the record with company,
 * contact, var and purpose cleared, and verifies the signature with the embedded public key.
 * Grant, Free and Check keep the users list keyed by MAC string. Disposing a license disposes
 * every user, which runs that user's close delegate.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Soap;

namespace SmartAlm
{
	public class License : MarshalByRefObject, IDisposable
	{
		private Product product;
		/// <summary>
		/// Seat limit for concurrent licenses; Grant refuses every request while this is below 1.
		/// </summary>
		private int quantity;
		/// <summary>
		/// One client address holding a seat; Count is the number of grants from that MAC not yet
		/// freed, and Alive is the time of its last successful Check.
		/// </summary>
		public class User : MarshalByRefObject, IDisposable
		{
			private Mac mac;
			private int count;
			private DateTime alive;
			/// <summary>
			/// Run by Dispose, which Free triggers when the last grant of this address is released.
			/// </summary>
			public Server.CloseDelegate close;

			public User(Mac mac, Server.CloseDelegate close)
			{
				this.mac = mac;
				this.close = close;
				count = 1;
				alive = DateTime.Now;
			}

			protected virtual void Dispose(bool disposing)
			{
				if (disposing && close != null) close();
			}

			public void Dispose()
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}

			public Mac Address { get { return mac; } }
			public int Count { get { return count; } set { count = value; } }
			public DateTime Alive { get { return alive; } set { alive = value; } }
		}
		/// <summary>
		/// Current holders keyed by Mac.ToString(), so there is one entry per address; InUse is its
		/// count.
		/// </summary>
		private SortedList<string, User> users = new SortedList<string, User>();
		private Mac mac;
		private DateTime creation;
		private DateTime valid;
		private string company, contact, var, purpose;

		public License(Product product, int quantity, Mac mac, DateTime creation, DateTime valid, string company, string contact, string var, string purpose)
		{
			this.product = product;
			this.quantity = quantity;
			this.mac = mac;
			this.creation = creation;
			this.valid = valid;
			this.company = company;
			this.contact = contact;
			this.var = var;
			this.purpose = purpose;
		}

		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
				foreach (User user in users.Values)
					user.Dispose();
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Wire form of a license for SoapFormatter; changing its fields changes both the file
		/// contents and the bytes that are hashed and signed.
		/// </summary>
		[Serializable]
		private struct license
		{
			public string productName;
			public Product.ProductType productType;
			public int quantity;
			public byte[] mac;
			public DateTime creation;
			public DateTime valid;
			public string company;
			public string contact;
			public string var;
			public string purpose;
		}

		private static string pubKey =
			"<RSAKeyValue><Modulus>nT5MO8IlJkRSw6gLUx08lvCvt3Cb2SYCa/LcBXJbO7FUn72uYtMUgw/x/Hb9LtsaCxS2Bvdt4p2DXY5fLtMh2jMHCAXNsm/nt2hNGptlr6mEgQbRQusAIPoq1SOToU9C46aOVkH1uq19ZZDmD2K1fGgBIKuuz+ODipSYF+zpX5M=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

		public License(Stream stream)
		{
			SHA1 sha1 = SHA1.Create();
			// Hashes whatever is written to it and discards the bytes; sha1.Hash can be read only
			// after cs.Close().
			CryptoStream cs = new CryptoStream(Stream.Null, sha1, CryptoStreamMode.Write);

			IFormatter formatter = new SoapFormatter();
			IFormatter reader = new SoapFormatter();
			SurrogateSelector dates = new SurrogateSelector();
			dates.AddSurrogate(typeof(DateTime), new StreamingContext(StreamingContextStates.All), new DateSurrogate());
			// The Mono.Runtime type exists only on Mono, so the DateTime surrogate is installed
			// only there.
			if (Type.GetType("Mono.Runtime") != null)
				reader.SurrogateSelector = dates;

			license lic;
			// Each Deserialize call gets its own envelope buffer, taken in the order Export wrote
			// them.
			lic = (license)reader.Deserialize(Envelope(stream));
			byte[] hash = (byte[])reader.Deserialize(Envelope(stream));
			byte[] sign = (byte[])reader.Deserialize(Envelope(stream));

			company = lic.company;
			contact = lic.contact;
			var = lic.var;
			purpose = lic.purpose;
			// These four fields are cleared just as Export clears them before hashing, so the
			// recomputed hash covers only product, quantity, MAC and dates.
			lic.company = null;
			lic.contact = null;
			lic.purpose = null;
			lic.var = null;

			formatter.Serialize(cs, lic);
			cs.Close();

			// The stored hash must equal the recomputed one byte for byte; i reaches hash.Length
			// only when every compared byte matched.
			int i = 0;
			if (hash.Length == sha1.Hash.Length)
				for (; i < hash.Length && hash[i] == sha1.Hash[i]; i++) ;
			if (i != hash.Length)
				throw new ApplicationException("Hash ung\u00fcltig");

			RSACryptoServiceProvider rsaKey = new RSACryptoServiceProvider();
			rsaKey.FromXmlString(pubKey);
			RSAPKCS1SignatureDeformatter rsaDeformatter =
				new RSAPKCS1SignatureDeformatter(rsaKey);
			rsaDeformatter.SetHashAlgorithm("SHA1");

			// The signature is checked over the stored hash, which at this point matches the
			// record, using the public key in pubKey.
			if (!rsaDeformatter.VerifySignature(hash, sign))
				throw new ApplicationException("Signatur ung\u00fcltig");

			product = new Product(lic.productName, lic.productType);
			quantity = lic.quantity;
			mac = new Mac(lic.mac);
			creation = lic.creation;
			valid = lic.valid;
		}
		/// <summary>
		/// Keeps the DateTime that Mono's SoapFormatter has already read, where its own fix-up
		/// would fail for want of serialization info.
		/// </summary>
		private class DateSurrogate : ISerializationSurrogate
		{
			public void GetObjectData(object obj, SerializationInfo info, StreamingContext context) { }
			public object SetObjectData(object obj, SerializationInfo info, StreamingContext context, ISurrogateSelector selector) { return obj; }
		}

		/// <summary>
		/// The next of the SOAP envelopes that Export writes one after the other: Mono's
		/// SoapFormatter reads past the end of an envelope, so each is handed over on its own.
		/// </summary>
		private static Stream Envelope(Stream stream)
		{
			const string end = "</SOAP-ENV:Envelope>";
			MemoryStream envelope = new MemoryStream();
			int b, matched = 0;
			while (matched < end.Length && (b = stream.ReadByte()) >= 0)
			{
				envelope.WriteByte((byte)b);
				// Counts how many bytes of the end tag are matched so far; a mismatching byte
				// resets the count to 0, or to 1 if it is '<', which could start the tag again.
				// For example, in "</S</SOAP-ENV:Envelope>" the count drops to 1 at the second
				// '<'. Reading stops after the full tag or at the end of the stream.
				matched = b == end[matched] ? matched + 1 : (b == end[0] ? 1 : 0);
			}
			envelope.Position = 0;
			return envelope;
		}

		/// <summary>
		/// Combines two licenses stored under the same product and MAC; only concurrent licenses
		/// merge. For example, quantities 5 and 3 give 8, keeping the first creation date and the
		/// earlier of the two expiry dates.
		/// </summary>
		public License(License first, License second)
		{
			if (first.Product.Name != second.Product.Name)
				throw new ApplicationException("Cannot merge licenses with differing products.");
			if (first.Product.Type != second.Product.Type)
				throw new ApplicationException("Cannot merge licenses with differing product types.");
			// Equal creation, MAC and expiry are taken as the same license loaded twice, and the
			// merge is refused rather than doubling the quantity.
			if (first.Creation == second.Creation
				&& first.Mac.Equals(second.Mac) && first.Valid == second.Valid)
				throw new ApplicationException("Refusing to merge identical licenses");

			this.product = first.Product;

			switch (product.Type)
			{
				case Product.ProductType.Concurrent:
					if (!first.mac.Equals(second.mac))
						throw new ApplicationException("Cannot merge concurrent licenses with differing MACs.");
					mac = first.mac;
					quantity = first.quantity + second.quantity;
					creation = first.Creation;
					valid = first.Valid;
					if (second.Valid.CompareTo(valid) < 0)
						valid = second.Valid;
					Server.WriteEntry("Merging floating licenses.",
						System.Diagnostics.EventLogEntryType.Information);
					break;
				case Product.ProductType.Nodelocked:
					throw new ApplicationException("Cannot merge nodelocked licenses yet.");
				default:
					throw new ApplicationException("Invalid product type");
			}
		}

		public Product Product { get { return product; } }

		public int Quantity { get { return quantity; } }

		public int InUse { get { return users.Count; } }

		public Mac Mac { get { return mac; } }

		public DateTime Creation { get { return creation; } }

		public DateTime Valid { get { return valid; } }

		public IDictionary<string, User> Users { get { return users; } }

		public Error Grant(byte[] address, Server.CloseDelegate close)
		{
			Mac mac = new Mac(address);

			// An expired or zero-seat license refuses the request before its type is looked at.
			if (quantity < 1 || Valid < DateTime.Today) return Error.LicenseInvalid;
			switch (Product.Type)
			{
				case Product.ProductType.Concurrent:
					// A repeat request from an address that already holds a seat only raises its
					// Count. For example, with quantity 2 and two holders, a third MAC gets
					// LicenseInUse while either holder can still be granted again.
					if (users.ContainsKey(mac.ToString()))
						users[mac.ToString()].Count++;
					else
					{
						if (users.Count >= quantity)
							return Error.LicenseInUse;
						users.Add(mac.ToString(), new User(mac, close));
					}
					break;
				case Product.ProductType.Nodelocked:
					// A nodelocked license accepts only its own MAC and counts repeat grants, but
					// does not compare holders against quantity.
					if (!mac.Equals(this.mac))
						return Error.AddressInvalid;
					if (users.ContainsKey(mac.ToString()))
						users[mac.ToString()].Count++;
					else users.Add(mac.ToString(), new User(mac, close));
					break;
			}

			return Error.Success;
		}

		public Error Free(byte[] address)
		{
			Mac mac = new Mac(address);

			if (users.ContainsKey(mac.ToString()))
			{
				User user = users[mac.ToString()];
				// Grants are counted per address; the seat is released and its close delegate run
				// only when the last grant is freed.
				if (user.Count > 1)
					user.Count--;
				else
				{
					users.Remove(mac.ToString());
					user.Dispose();
				}
				return Error.Success;
			}

			return Error.AddressInvalid;
		}

		public Error Check(byte[] address)
		{
			Mac mac = new Mac(address);

			// Only addresses holding a seat can check; a successful check refreshes Alive.
			if (users.ContainsKey(mac.ToString()))
			{
				if (Valid < DateTime.Today)
					return Error.LicenseInvalid;
				users[mac.ToString()].Alive = DateTime.Now;
				return Error.Success;
			}

			return Error.AddressInvalid;
		}

		/// <summary>
		/// Returns, from a client's addresses, the first one already holding a seat (concurrent) or
		/// matching the license MAC (nodelocked); otherwise it returns the first address given.
		/// </summary>
		public byte[] ChooseAddress(ICollection<byte[]> addresses)
		{
			foreach (byte[] address in addresses)
			{
				Mac mac = new Mac(address);
				if (product.Type == Product.ProductType.Concurrent
					&& users.ContainsKey(mac.ToString()))
					return address;
				else if (product.Type == Product.ProductType.Nodelocked
					&& mac.Equals(this.mac))
					return address;
			}

			IEnumerator<byte[]> addrEnum = addresses.GetEnumerator();
			addrEnum.MoveNext();
			return addrEnum.Current;
		}

		/// <summary>
		/// Writes three SOAP envelopes: the full record, the SHA1 hash of the record with the four
		/// text fields cleared, and a PKCS#1 signature of that hash made with the private key in
		/// rsaKey's XML.
		/// </summary>
		public void Export(Stream stream, string rsaKey)
		{
			license lic;
			lic.productName = Product.Name;
			lic.productType = Product.Type;
			lic.quantity = Quantity;
			lic.mac = (byte[])mac.ToByte().Clone();
			lic.creation = creation;
			lic.valid = valid;
			lic.company = company;
			lic.contact = contact;
			lic.var = var;
			lic.purpose = purpose;

			SHA1 hash = SHA1.Create();
			CryptoStream cs = new CryptoStream(Stream.Null, hash, CryptoStreamMode.Write);

			IFormatter formatter = new SoapFormatter();

			// The full record goes out first, before the text fields are cleared for hashing.
			formatter.Serialize(stream, lic);
			lic.company = null;
			lic.contact = null;
			lic.purpose = null;
			lic.var = null;
			formatter.Serialize(cs, lic);
			cs.Close();

			RSACryptoServiceProvider rsaKeyProv = new RSACryptoServiceProvider();
			rsaKeyProv.FromXmlString(rsaKey);
			RSAPKCS1SignatureFormatter rsaFormatter =
				new RSAPKCS1SignatureFormatter(rsaKeyProv);
			rsaFormatter.SetHashAlgorithm("SHA1");

			formatter.Serialize(stream, hash.Hash);
			formatter.Serialize(stream, rsaFormatter.CreateSignature(hash.Hash));
		}

		public string Company { get { return company; } }
		public string Contact { get { return contact; } }
		public string Var { get { return var; } }
		public string Purpose { get { return purpose; } }
	}
}
