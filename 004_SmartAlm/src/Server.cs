/*
 * Keeps the loaded licenses in a two-level table that maps product name to MAC string to License,
 * and serves grant, free and check requests against it under one lock. LoadLicenses reads every
 * .lic file in a directory, and a second file for the same product and MAC is merged into the
 * license already stored. The request methods resolve a license through GetLicense and then
 * delegate to it. A static log writer opened by OpenLog receives all entries; before that,
 * WriteEntry does nothing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace SmartAlm
{
	/// <summary>
	/// The license server.
	/// </summary>
	public class Server : MarshalByRefObject, IDisposable
	{
		SortedList<string, SortedList<string, License>> licenses;
		/// <summary>
		/// Guards licenses and the users lists inside them during loading, requests and Dispose.
		/// </summary>
		private object licenseLock = new object();

		public Server()
		{
			licenses =
				new SortedList<string, SortedList<string, License>>();
		}

		/// <summary>
		/// Returning null gives this remoted object a lease that never expires.
		/// </summary>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		public delegate void CloseDelegate();

		private static StreamWriter log;
		private SocketServer socketServer;

		public void StartSocketServer(int port)
		{
			socketServer = new SocketServer(this, port);
		}

		public void LoadLicenses(string dir)
		{
			try
			{
				string[] files = Directory.GetFiles(dir, "*.lic");
				foreach (string file in files)
				{
					WriteEntry("Loading license from \"" + file + "\"",
						EventLogEntryType.Information);
					LoadLicenseFile(file);
				}
			}
			catch (Exception e)
			{
				// A failure to list the directory stops the whole load and is logged as an error;
				// failures in single files are logged by LoadLicenseFile.
				WriteEntry("Please check LicensePath in config file" +
					" (Exception: " + e.Message + ")",
					EventLogEntryType.Error);
			}
		}

		public Error LoadLicenseFile(string path)
		{
			// Stays LicenseInvalid unless the license ends up stored, whatever the failure.
			Error ret = Error.LicenseInvalid;
			try
			{
				FileStream fs = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.Read);
				lock (licenseLock)
				{
					try
					{
						License license, old;
						license = new License(fs);
						if (license.Valid < DateTime.Today)
							throw new ApplicationException("Skipping old license.");
						// A concurrent license must carry a MAC for which Host.HasMac holds.
						if (license.Product.Type == Product.ProductType.Concurrent
							&& !Host.HasMac(license.Mac))
							throw new ApplicationException("Invalid MAC address in concurrent license.");
						// add license
						if (!licenses.ContainsKey(license.Product.Name))
							licenses.Add(license.Product.Name,
								new SortedList<string, License>());
						if (licenses[license.Product.Name].ContainsKey(license.Mac.ToString()))
						{
							old = licenses[license.Product.Name][license.Mac.ToString()];
							// The merged license replaces the old entry; if the merge throws, the
							// old entry stays and the new file is dropped.
							license = new License(old, license);
							licenses[old.Product.Name].Remove(old.Mac.ToString());
						}
						licenses[license.Product.Name].Add(license.Mac.ToString(), license);

						ret = Error.Success;
					}
					catch (Exception e)
					{
						WriteEntry(e.Message, EventLogEntryType.Warning);
					}
				}
				fs.Close();
			}
			catch (Exception e)
			{
				WriteEntry(e.Message, EventLogEntryType.Warning);
			}
			return ret;
		}

		public IDictionary<string, SortedList<string, License>> Licenses { get { return licenses; } }

		public Error GetLicense(string product, string address, out License license)
		{
			if (!licenses.ContainsKey(product))
			{
				license = null;
				return Error.ProductInvalid;
			}
			SortedList<string, License> lic = licenses[product];
			// Looks up the client's own MAC first, then the license stored under Host.Mac.
			if (lic.ContainsKey(address))
				license = lic[address];
			else if (lic.ContainsKey(Host.Mac.ToString()))
				license = lic[Host.Mac.ToString()];
			else {
				license = null;
				return Error.AddressInvalid; }
			return Error.Success;
		}

		public Error GrantLicense(string product, byte[] address, CloseDelegate close)
		{
			Mac mac;
			License license;
			Error err;
			lock (licenseLock)
			{
				// Any exception is turned into Error.Exception instead of reaching the caller.
				try
				{
					mac = new Mac(address);
					err = GetLicense(product, mac.ToString(), out license);
					if (err != Error.Success)
						return err;
					return license.Grant(address, close);
				}
				catch
				{
					return Error.Exception;
				}
			}
		}
		public Error FreeLicense(string product, byte[] address)
		{
			Mac mac;
			License license;
			Error err;
			lock (licenseLock)
			{
				try
				{
					mac = new Mac(address);
					err = GetLicense(product, mac.ToString(), out license);
					if (err != Error.Success)
						return err;
					return license.Free(address);
				}
				catch
				{
					return Error.Exception;
				}
			}
		}
		public Error CheckLicense(string product, byte[] address)
		{
			Mac mac;
			License license;
			Error err;
			lock (licenseLock)
			{
				try
				{
					mac = new Mac(address);
					err = GetLicense(product, mac.ToString(), out license);
					if (err != Error.Success)
						return err;
					return license.Check(address);
				}
				catch
				{
					return Error.Exception;
				}
			}
		}

		public Error ChooseAddress(string product, ICollection<byte[]> addresses, out byte[] address)
		{
			address = null;
			try
			{
				License license = null;
				Error err = Error.AddressInvalid;
				// Stops at the first address that has a license for the product; exceptions from
				// single addresses are swallowed and the search goes on.
				foreach (byte[] addr in addresses)
				{
					Mac mac = new Mac(addr);
					try
					{
						err = GetLicense(product, mac.ToString(), out license);
						if (err == Error.Success)
							break;
					}
					catch
					{
					}
				}
				if (license == null) return err;
				address = license.ChooseAddress(addresses);
				return Error.Success;
			}
			catch
			{
				return Error.Exception;
			}
		}

		protected virtual void Dispose(bool disposing)
		{
			// Stops the socket listener, disposes every license, which runs each user's close
			// delegate, and closes the shared log.
			if (disposing)
			{
				lock (licenseLock)
				{
					if (socketServer != null)
						socketServer.Dispose();
					foreach (SortedList<string,License> products in licenses.Values)
						foreach (License license in products.Values)
							license.Dispose();
					licenses.Clear();
					if (log != null)
						log.Close();
					log = null;
				}
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		public static void WriteEntry(string message, EventLogEntryType type)
		{
			if (log == null)
				return;
			log.WriteLine(DateTime.Now.ToString() + " " + type.ToString() + ": " + message);
		}
		public static void OpenLog(string path)
		{
			log = new StreamWriter(path);
			log.AutoFlush = true;
		}
	}
}
