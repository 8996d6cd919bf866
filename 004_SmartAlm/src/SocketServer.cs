/*
 * Accepts TCP clients on a port and answers each ASCII request of the form
 * product|address|...|number. The first successful request on a connection grants a seat, and
 * later requests only check it. On success the reply is the trailing number times 13; otherwise it
 * is the name of the Error. When a receive fails or the client closes, a seat held by that
 * connection is freed and its socket shut down.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net;
using System.Net.Sockets;

namespace SmartAlm
{
	public class SocketServer : IDisposable
	{
		private TcpListener listener;
		private Server server;

		/// <summary>
		/// Per-connection state passed through the async callbacks; connected turns true once a
		/// grant succeeds.
		/// </summary>
		private class SocketClientConnection
		{
			public Socket socket;
			public string product;
			public byte[] address;
			public byte[] buffer;
			public bool connected;

			/// <summary>
			/// Handed to GrantLicense as the close delegate, so releasing the seat on the server
			/// side also shuts this socket.
			/// </summary>
			public void OnClose()
			{
				socket.Shutdown(SocketShutdown.Both);
				connected = false;
			}
		}

		public SocketServer(Server server, int port)
		{
			this.server = server;
			this.listener = new TcpListener(IPAddress.Any, port);
			listener.Start();
			listener.BeginAcceptSocket(AcceptSocketCallback, listener);
		}

		protected virtual void Dispose(bool disposing)
		{
			if(disposing)
			{
				listener.Stop();
			}
		}
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		public void AcceptSocketCallback(IAsyncResult ar)
		{
			TcpListener listener = (TcpListener)ar.AsyncState;
			Socket socket = listener.EndAcceptSocket(ar);

			SocketClientConnection scc = new SocketClientConnection();
			scc.connected = false;
			scc.socket = socket;
			scc.buffer = new byte[1024];

			SocketError error;
			socket.BeginReceive(scc.buffer, 0, scc.buffer.Length,
				SocketFlags.None, out error,
				ReceiveCallback, scc);
			// Posting the next accept keeps the listener taking further clients.
			listener.BeginAcceptSocket(AcceptSocketCallback, listener);
		}

		public void ReceiveCallback(IAsyncResult ar)
		{
			SocketClientConnection scc = (SocketClientConnection)ar.AsyncState;
			try
			{
				int bytes = scc.socket.EndReceive(ar);
				// Zero bytes means the client closed the connection; throwing routes it to the
				// cleanup in catch.
				if (bytes == 0)
					throw new Exception();
				Encoding encoding = Encoding.ASCII;
				string s = encoding.GetString(scc.buffer, 0, bytes);

				char[] sep = { '|' };
				String[] tokens = s.Split(sep, StringSplitOptions.RemoveEmptyEntries);
				scc.product = tokens[0];
				List<byte[]> addresses = new List<byte[]>();
				// Tokens between the product and the last token are addresses. For example, "A|7"
				// yields none, so ChooseAddress returns AddressInvalid.
				for (int i = 1; i < tokens.Length - 1; i++)
				{
					byte[] addr = new Mac(tokens[i]).ToByte();
					addresses.Add(addr);
				}
				Error error = server.ChooseAddress(scc.product, addresses, out scc.address);
				if (error == Error.Success && scc.connected)
					error = server.CheckLicense(scc.product, scc.address);
				else if (error == Error.Success)
				{
					error = server.GrantLicense(scc.product, scc.address, scc.OnClose);
					if (error == Error.Success)
						scc.connected = true;
				}
				string sa = "Exception";
				if(error == Error.Success)
				{
					try
					{
						// For example, a trailing "7" is answered with "91"; a last token that is
						// not an integer leaves the reply as "Exception".
						int i = int.Parse(tokens[tokens.Length - 1]);
						i *= 13;
						sa = i.ToString();
					}
					catch { }
				}
				else sa = error.ToString();
				scc.socket.Send(encoding.GetBytes(sa));
				SocketError se;
				scc.socket.BeginReceive(scc.buffer, 0, scc.buffer.Length,
					SocketFlags.None, out se,
					ReceiveCallback, scc);
			}
			catch 
			{
				// Any failure, including a malformed request, frees the seat if this connection
				// held one.
				if (scc.connected)
				{
					server.FreeLicense(scc.product, scc.address);
					scc.socket.Shutdown(SocketShutdown.Both);
					scc.connected = false;
				}
			}
		}
	}
}
