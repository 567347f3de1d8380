// Stand-in for the five Mono.Security.Protocol.Tls types that Mono 6 removed and Debian's xsp4 4.2
// still references. It is not the TLS library: it only lets xsp4 start. HTTPS throws NotSupportedException,
// HTTP is untouched. Built and installed into the GAC by setup.sh, together with Repoint.cs.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Mono.Security.Protocol.Tls
{
	[Flags]
	public enum SecurityProtocolType
	{
		Default = -1073741824,
		Ssl2 = 12,
		Ssl3 = 48,
		Tls = 192,
		Tls11 = 768,
		Tls12 = 3072
	}

	public delegate AsymmetricAlgorithm PrivateKeySelectionCallback(X509Certificate certificate, string targetHost);

	public delegate bool CertificateValidationCallback(X509Certificate certificate, int[] certificateErrors);

	public abstract class SslStreamBase : Stream
	{
		protected static Exception NoHttps() { return new NotSupportedException("HTTPS is not supported by this xsp4"); }
		public int CipherStrength { get { throw NoHttps(); } }
		public int KeyExchangeStrength { get { throw NoHttps(); } }
		public override bool CanRead { get { return false; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return false; } }
		public override long Length { get { throw NoHttps(); } }
		public override long Position { get { throw NoHttps(); } set { throw NoHttps(); } }
		public override void Flush() { throw NoHttps(); }
		public override int Read(byte[] buffer, int offset, int count) { throw NoHttps(); }
		public override long Seek(long offset, SeekOrigin origin) { throw NoHttps(); }
		public override void SetLength(long value) { throw NoHttps(); }
		public override void Write(byte[] buffer, int offset, int count) { throw NoHttps(); }
	}

	public class SslServerStream : SslStreamBase
	{
		public SslServerStream(Stream stream, X509Certificate serverCertificate, bool clientCertificateRequired, bool ownsStream)
		{
			throw NoHttps();
		}
		public PrivateKeySelectionCallback PrivateKeyCertSelectionDelegate { get; set; }
		public CertificateValidationCallback ClientCertValidationDelegate { get; set; }
	}
}
