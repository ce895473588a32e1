// Stand-in for the SSH compression types of the Routrek SSH code inside the EnterpriseDT.Net.Ftp
// core, which is not shipped as source.
using System;

namespace EnterpriseDT.Net.Ssh.Routrek.SSHC
{
	/// <summary>The compression algorithms a connection offers, as flags.</summary>
	[Flags]
	public enum SSHCompressionAlgorithm
	{
		None = 1,
		Zlib = 2,
		AllPreferZlib = 7
	}

	public enum CompressionAlgorithm
	{
		None,
		Zlib
	}
}
